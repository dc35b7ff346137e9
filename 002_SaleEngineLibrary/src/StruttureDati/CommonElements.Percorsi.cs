using System;
using System.IO;
using vrcorelib.StruttureDati.Rete_MASTER_SLAVE;

namespace StruttureDati
{
    /// <summary>
    /// File di lavoro della cassa (accanto al programma), log e piccoli aiuti comuni.
    /// </summary>
    public static partial class CommonElements
    {
        private static string CartellaProgramma
        {
            get { return AppDomain.CurrentDomain.BaseDirectory; }
        }

        #region File di lavoro

        /// <summary>
        /// Porzione di un conto diviso da pagare ora (scontrino in XML).
        /// </summary>
        public static string FilePorzioneConto
        {
            get { return Path.Combine(CartellaProgramma, "PorzioneConto.xml"); }
        }

        /// <summary>
        /// Rimanenza di un conto diviso, richiamata dopo il pagamento della porzione (scontrino in XML).
        /// </summary>
        public static string FileDeltaSctConto
        {
            get { return Path.Combine(CartellaProgramma, "DeltaSctConto.xml"); }
        }

        /// <summary>
        /// Cassa slave: vendite (DataCollection) in attesa di invio al master.
        /// </summary>
        public static string FileScontriniDaInviare
        {
            get { return Path.Combine(CartellaProgramma, "VenditeDaInviare.xml"); }
        }

        #endregion

        #region Log

        /// <summary>
        /// Log del giorno delle comande ripulite.
        /// </summary>
        public static string NOME_LOG_INFO_COMANDE
        {
            get { return Path.Combine(CartellaProgramma, "INFO_Comande_" + DateTime.Today.ToString("yyyyMMdd") + ".log"); }
        }

        /// <summary>
        /// Accoda il messaggio al log degli errori del giorno (ERR_aaaammgg.log). Non solleva eccezioni.
        /// </summary>
        public static void LogErrori(string msg)
        {
            LogErrori(Path.Combine(CartellaProgramma, "ERR_" + DateTime.Today.ToString("yyyyMMdd") + ".log"), msg);
        }

        /// <summary>
        /// Cancella i log (ERR_*.log, INFO_*.log) accanto al programma più vecchi di giorni giorni.
        /// </summary>
        public static void CencellaLogVecchi(int giorni)
        {
            try
            {
                DateTime limite = DateTime.Today.AddDays(-giorni);
                foreach (string modello in new[] { "ERR_*.log", "INFO_*.log" })
                    foreach (string file in Directory.GetFiles(CartellaProgramma, modello))
                        if (File.GetLastWriteTime(file) < limite)
                            File.Delete(file);
            }
            catch (Exception ex)
            {
                LogErrori("CencellaLogVecchi: " + ex.ToString());
            }
        }

        #endregion

        #region Aiuti

        /// <summary>
        /// Vero se il testo è un numero (Double.TryParse).
        /// </summary>
        public static bool isNumeric(string val)
        {
            double d;
            return double.TryParse(val, out d);
        }

        /// <summary>
        /// Centra il testo, così com'è (spazi compresi), su colonne caratteri; tagliato se più lungo.
        /// </summary>
        public static string Centratura(string testo, int colonne)
        {
            testo = testo ?? string.Empty;
            if (testo.Length >= colonne)
                return testo.Substring(0, colonne);
            return testo.PadLeft((colonne + testo.Length) / 2).PadRight(colonne);
        }

        /// <summary>
        /// Nome della sala stampato sulle comande: il suo numero.
        /// </summary>
        public static string NomeSala(string sala)
        {
            return (sala ?? string.Empty).Trim();
        }

        public static string NomeSalaDelTavolo(Tavolo t)
        {
            return NomeSala(t.Sala.ToString());
        }

        /// <summary>
        /// Numero di questa cassa: per una slave quello assegnato dal master, altrimenti 1.
        /// </summary>
        public static int numCassa(ConfigurazioneRETE rete)
        {
            return rete.CfgRete == TipoRete.SLAVE ? rete.DatiSlave[0].LastECRNumber : 1;
        }

        /// <summary>
        /// Vero per i modificatori in percentuale: sul subtotale (Sconto_a_percentuale) o sull'ultimo articolo (2).
        /// </summary>
        public static bool TipoScontoInPercentuale(TipologiaSconto tipo)
        {
            return tipo == TipologiaSconto.Sconto_a_percentuale || (int)tipo == 2;
        }

        #endregion
    }
}
