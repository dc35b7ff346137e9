using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using FrameworkConfigurazione;
using StruttureDati;
using vrcorelib.StruttureDati.Rete.MSG;
using vrdbInterface;

namespace vrcorelib.StruttureDati.Rete_MASTER_SLAVE
{
    /// <summary>
    /// File (database, configurazione, copie in cache degli archivi, immagini *.png) inviati dal master alla slave
    /// (messaggio 2). V: List&lt;MsgFile&gt; in XML. La slave li applica quando non ha scontrini aperti
    /// (TransactionActivity.ApplicaAggiornamentiRicevuti).
    /// </summary>
    public static class InvioDBSlave
    {
        /// <summary>
        /// Cartella dei file ricevuti dal master.
        /// </summary>
        public static string PathDatiRicevuti { get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DatiRicevuti"); } }

        /// <summary>
        /// Percorsi di destinazione dei file che un aggiornamento può sostituire (il file ricevuto ha lo stesso nome).
        /// </summary>
        public static IEnumerable<string> elencoFiles
        {
            get
            {
                return new string[] {
                    InterfacciaDB.PathDb(),
                    new TransactionCfg(false).PathFileCfg,
                    UtilityFileListini.FileListiniXML,
                    UtilityFilePagamenti.FileTenderXML,
                    UtilityFileReparti.FileRepartiXML,
                    UtilityFileVarianti.FileVariantiXML,
                    UtilityFileModificatori.FileModificatoriXML };
            }
        }

        /// <summary>
        /// Vero quando nella cartella dei ricevuti c'è un file da applicare (uno di elencoFiles o un'immagine).
        /// </summary>
        public static bool AggiornamentiDaProcessare
        {
            get
            {
                if (!Directory.Exists(PathDatiRicevuti))
                    return false;
                HashSet<string> nomi = new HashSet<string>(elencoFiles.Select(f => Path.GetFileName(f)));
                return Directory.GetFiles(PathDatiRicevuti).Any(f => nomi.Contains(Path.GetFileName(f)) || f.EndsWith(".png"));
            }
        }

        /// <summary>
        /// Lato slave: salva i file ricevuti in PathDatiRicevuti (ognuno scritto prima come .part, così
        /// l'applicazione non trova mai un file a metà).
        /// </summary>
        public static int Ricevi(byte[] v, out string errMsg)
        {
            errMsg = string.Empty;
            try
            {
                Directory.CreateDirectory(PathDatiRicevuti);
                foreach (MsgFile f in MsgXml.FromBytes<List<MsgFile>>(v))
                {
                    string dest = Path.Combine(PathDatiRicevuti, Path.GetFileName(f.Nome));
                    File.WriteAllBytes(dest + ".part", f.Dati);
                    File.Delete(dest);
                    File.Move(dest + ".part", dest);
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
