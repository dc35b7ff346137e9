using System;
using System.Collections.Generic;
using System.Linq;
using StruttureDati;

namespace vrcorelib.ConsolidamentoDati
{
    /// <summary>
    /// Riepiloghi costruiti da più scontrini.
    /// </summary>
    public static class Consolidatore
    {
        /// <summary>
        /// Righe della fattura di fine mese: gli articoli validi degli scontrini, una riga per tipo di riga (vendita o reso),
        /// articolo, prezzo unitario e aliquota, con quantità e prezzo finale sommati. 0 se riuscito, -1 con errMsg.
        /// </summary>
        public static int ConsolidaArticoliPerFatturaFinemese(Scontrino[] scontrini, ref List<ArticoloSct> articoli, ref string errMsg)
        {
            try
            {
                var gruppi = scontrini
                    .SelectMany(s => s.Articoli ?? new ArticoloSct[0])
                    .Where(a => a.Validita == FlagValidita.Valido)
                    .GroupBy(a => new { Tipo = a.GetType(), a.CodiceArticolo, a.PrezzoLordoUnitario, a.AliquotaIva });
                foreach (var g in gruppi)
                {
                    // la prima riga del gruppo diventa la riga della fattura, da mostrare e stampare
                    // (negli scontrini salvati è già stampata)
                    ArticoloSct riga = g.First();
                    riga.QuantitaVenduta = g.Sum(a => a.QuantitaVenduta == 0 ? 1 : a.QuantitaVenduta);
                    riga.PrezzoFinale = g.Sum(a => a.PrezzoFinale);
                    riga.LinkedItem = new List<int>();
                    riga.Visualizzato = riga.Stampato = false;
                    articoli.Add(riga);
                }
                return 0;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return -1;
            }
        }
    }
}
