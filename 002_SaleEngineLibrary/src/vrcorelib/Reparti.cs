using System;

namespace vrcorelib
{
    /// <summary>
    /// Riga della tabella Reparti, con l'aliquota IVA e il centro di produzione collegati.
    /// </summary>
    public class Reparti
    {
        public string CodiceReparto { get; set; }
        public string DescrizioneReparto { get; set; }
        public double AliquotaIva { get; set; }
        /// <summary>Prezzo massimo impostabile a mano (null: nessun limite).</summary>
        public decimal? MaxImpostazionePrezzo { get; set; }
        /// <summary>Centro di produzione (cucina, bar) a cui vanno le comande; null se nessuno.</summary>
        public string CodiceCProd { get; set; }
        public bool PreFincaSuCentroDiProduzione { get; set; }

        public AliquoteIva AliquoteIva { get; set; }
        public CentriDiProduzione CentriDiProduzione { get; set; }
    }

    /// <summary>
    /// Aliquota IVA; AliquotaPrezzoLibero indica quella delle vendite a prezzo libero.
    /// </summary>
    public class AliquoteIva
    {
        public double Aliquota { get; set; }
        public string Descrizione { get; set; }
        public bool AliquotaPrezzoLibero { get; set; }
    }

    /// <summary>
    /// Stampante di rete di un centro di produzione.
    /// </summary>
    public class CentriDiProduzione
    {
        public string Codice { get; set; }
        public string Descrizione { get; set; }
        public string IndirizzoIP { get; set; }
        public int PortaTCP { get; set; }
        public int NumCopie { get; set; }
    }
}
