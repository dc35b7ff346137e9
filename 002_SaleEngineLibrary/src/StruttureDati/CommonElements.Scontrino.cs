using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using vrcorelib.StruttureDati.Rete_MASTER_SLAVE;

namespace StruttureDati
{
    /// <summary>
    /// Aiuti sulle righe degli scontrini e sull'archivio di lavoro.
    /// </summary>
    public static partial class CommonElements
    {
        #region Archivio

        /// <summary>
        /// Carica gli scontrini del file di lavoro (Vendite\dcwork.xml). 0 = caricati.
        /// </summary>
        public static int CaricaScontriniDCWORK(ref DataCollection dc, ref string msgErr)
        {
            dc = new DataCollection();
            return dc.Carica(DataCollection.FileLavoro, ref msgErr);
        }

        /// <summary>
        /// Timbra sulla testata il numero di questa cassa e l'operatore (la testata resta lo
        /// stesso oggetto dello scontrino). Senza testata non fa nulla.
        /// </summary>
        public static void CertificaHeader(ref HeaderSct header, ConfigurazioneRETE rete, string codiceOperatore)
        {
            if (header == null)
                return;
            header.Cassa = numCassa(rete).ToString();
            header.CodiceOperatore = codiceOperatore;
        }

        #endregion

        #region Righe

        /// <summary>
        /// Vero se un'aliquota indica un articolo esente (o non soggetto): aliquota zero.
        /// </summary>
        public static bool EsenzioneIVA(decimal aliquotaIva)
        {
            return aliquotaIva == 0;
        }

        /// <summary>
        /// Divisione: ad esempio le cifre "01250" di un codice a barre diviso 100 danno 12,50.
        /// </summary>
        public static decimal DividiDecimal(decimal dividendo, decimal divisore)
        {
            return dividendo / divisore;
        }

        /// <summary>
        /// Varianti dello scontrino legate all'articolo (tramite LinkedItem).
        /// </summary>
        private static IEnumerable<VarianteArtSct> VariantiArticolo(ArticoloSct art, Scontrino sct)
        {
            return sct.ElementiScontrino.OfType<VarianteArtSct>().Where(v => art.LinkedItem.Contains(v.ProgressivoNelloScontrino));
        }

        /// <summary>
        /// Vero se l'articolo ha già una variante con questo codice.
        /// </summary>
        public static bool VarianteGiaApplicata(string codiceVariante, Scontrino sct, ArticoloSct art)
        {
            return VariantiArticolo(art, sct).Any(v => v.CodiceVariante == codiceVariante);
        }

        /// <summary>
        /// Vero se l'articolo ha già una variante libera con questo testo.
        /// </summary>
        public static bool VarianteLiberaGiaApplicata(string descrizioneVariante, Scontrino sct, ArticoloSct art)
        {
            return VariantiArticolo(art, sct).Any(v => v.DescrizioneVariante == descrizioneVariante);
        }

        /// <summary>
        /// Testo delle varianti dell'articolo, separate da virgola; con conPrezzo ogni variante
        /// che cambia il prezzo riporta anche il suo importo.
        /// </summary>
        public static string CaricaDescrizioneVarianti(ArticoloSct art, Scontrino sct, bool conPrezzo = false)
        {
            return string.Join(", ", VariantiArticolo(art, sct).Select(v =>
                conPrezzo && v.ModificatorePrezzo != 0 ? v.DescrizioneVariante + " " + v.ModificatorePrezzo.ToString("+0.00;-0.00") : v.DescrizioneVariante));
        }

        /// <summary>
        /// Spezza il testo in righe di al massimo colonne caratteri, andando a capo tra le parole
        /// (una parola più lunga viene tagliata). Testo vuoto: nessuna riga.
        /// </summary>
        public static IEnumerable<string> RigheCommentoVariazione(int colonne, string testo)
        {
            List<string> righe = new List<string>();
            StringBuilder riga = new StringBuilder();
            foreach (string parola in (testo ?? string.Empty).Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string p = parola;
                if (riga.Length > 0 && riga.Length + 1 + p.Length > colonne)
                {
                    righe.Add(riga.ToString());
                    riga.Clear();
                }
                while (p.Length > colonne)
                {
                    righe.Add(p.Substring(0, colonne));
                    p = p.Substring(colonne);
                }
                riga.Append(riga.Length > 0 ? " " + p : p);
            }
            if (riga.Length > 0)
                righe.Add(riga.ToString());
            return righe;
        }

        #endregion
    }
}
