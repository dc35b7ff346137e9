/*
 * Rebuilds, for the handheld, the articles already on a table from its parked receipt file. Only
 * valid article rows are kept, each with the variants linked to it. If the file is missing or
 * cannot be read, the comanda carries only sala and tavolo.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using Palmare.FromAndroid;
using StruttureDati;

namespace Palmare.ToAndroid
{
    /// <summary>
    /// Articoli già sul tavolo (messaggio 94): <see cref="ROT"/> è una comanda con sala, tavolo e gli articoli validi
    /// del conto parcheggiato (Qta come quantità venduta, Prezzo e prezzi delle varianti in centesimi).
    /// </summary>
    public class RichiestaVecchieComande
    {
        public comanda ROT = new comanda();

        public RichiestaVecchieComande(string sala, string tavolo)
        {
            ROT.info.sala = sala;
            ROT.info.tavolo = tavolo;
            // sala and tavolo must be integers: Convert.ToInt32 throws out of the constructor
            // otherwise.
            string file = elementiGestioneTavoli.NomeFileSemaforo(Convert.ToInt32(sala), Convert.ToInt32(tavolo));
            Scontrino sct = new Scontrino();
            string errMsg = string.Empty;
            if (!File.Exists(file) || Scontrino.LeggiFileScontrin(file, ref sct, ref errMsg) != 0)
                return;
            foreach (ArticoloSct a in sct.ElementiScontrino.OfType<ArticoloSct>().Where(a => a.Validita == FlagValidita.VALIDO))
            {
                // Qta is the sold quantity in invariant culture, not scaled. Iva and Prezzo are
                // times 100: a price of 2.50 gives "250".
                Articolo art = new Articolo
                {
                    Codice = a.CodiceArticolo,
                    Alfa = a.DescrizioneArticolo,
                    Qta = a.QuantitaVenduta.ToString(CultureInfo.InvariantCulture),
                    Iva = Convert.ToInt64(a.AliquotaIva * 100).ToString(),
                    Prezzo = Convert.ToInt64(a.PrezzoLordoUnitario * 100).ToString()
                };
                // A variant belongs to the article when its progressive number is in the article's
                // LinkedItem.
                foreach (VarianteArtSct v in sct.ElementiScontrino.OfType<VarianteArtSct>().Where(v => a.LinkedItem.Contains(v.ProgressivoNelloScontrino)))
                    art.varianti.ListaVarianti.Add(new Variante { Codice = v.CodiceVariante, AlfaVariante = v.DescrizioneVariante, Prezzo = Convert.ToInt64(v.ModificatorePrezzo * 100).ToString() });
                ROT.ElencoArticoli.ListaArticoli.Add(art);
            }
        }
    }
}
