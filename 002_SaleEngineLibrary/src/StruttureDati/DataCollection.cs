using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace StruttureDati
{
    /// <summary>
    /// Archivio di scontrini in un file XML: il file di lavoro Vendite\dcwork.xml (scontrini dalla
    /// chiusura giornaliera precedente), i file del giorno Vendite\SCggmmaa.xml, le vendite da
    /// inviare al master. Si carica, si aggiungono scontrini a ElencoScontrini e si salva.
    /// </summary>
    public class DataCollection
    {
        static XmlSerializer _xml;

        public DataCollection()
        {
            ElencoScontrini = new List<Scontrino>();
        }

        public List<Scontrino> ElencoScontrini { get; set; }

        /// <summary>
        /// File di lavoro: gli scontrini dalla chiusura giornaliera precedente.
        /// </summary>
        public static string FileLavoro
        {
            get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Vendite", "dcwork.xml"); }
        }

        static XmlSerializer Xml
        {
            get { return _xml ?? (_xml = new XmlSerializer(typeof(DataCollection))); }
        }

        /// <summary>
        /// Carica gli scontrini del file. Un file che non c'è ancora dà 0 e un elenco vuoto;
        /// un file illeggibile dà -1 (motivo in errMsg) e un elenco vuoto.
        /// </summary>
        public int Carica(string path, ref string errMsg)
        {
            ElencoScontrini = new List<Scontrino>();
            if (!File.Exists(path))
                return 0;
            try
            {
                using (StreamReader sr = new StreamReader(path))
                    ElencoScontrini = ((DataCollection)Xml.Deserialize(sr)).ElencoScontrini;
                return 0;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return -1;
            }
        }

        /// <summary>
        /// Scrive l'elenco nel file (creando la cartella). 0 = scritto, -1 = errore registrato nel log.
        /// </summary>
        public int Salva(string path)
        {
            try
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(path)));
                using (StreamWriter sw = new StreamWriter(path))
                    Xml.Serialize(sw, this);
                return 0;
            }
            catch (Exception ex)
            {
                CommonElements.LogErrori("Salva DataCollection " + path + ": " + ex.ToString());
                return -1;
            }
        }
    }
}
