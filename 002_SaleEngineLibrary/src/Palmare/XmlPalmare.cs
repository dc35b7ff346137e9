using System;
using System.IO;
using System.Text;
using System.Xml.Serialization;

namespace Palmare
{
    /// <summary>
    /// Base dei messaggi XML scambiati con i palmari (elementi con i nomi dei membri, UTF-8).
    /// </summary>
    public abstract class XmlPalmare
    {
        /// <summary>
        /// Il messaggio in XML dichiarato UTF-8 (come viene spedito).
        /// </summary>
        public string ToXmlString()
        {
            using (MemoryStream ms = new MemoryStream())
            {
                using (StreamWriter sw = new StreamWriter(ms, new UTF8Encoding(false)))
                    new XmlSerializer(GetType()).Serialize(sw, this);
                return Encoding.UTF8.GetString(ms.ToArray());
            }
        }

        /// <summary>
        /// Scrive il messaggio nel file indicato, creandone la cartella.
        /// </summary>
        protected void ScriviFile(string path)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            using (StreamWriter sw = new StreamWriter(path, false, Encoding.UTF8))
                new XmlSerializer(GetType()).Serialize(sw, this);
        }

        /// <summary>
        /// Legge un messaggio dai byte XML. 0 se letto, -1 con il motivo in errMsg.
        /// </summary>
        protected static int DaXml<T>(byte[] xml, out T msg, out string errMsg) where T : XmlPalmare
        {
            msg = null;
            errMsg = string.Empty;
            try
            {
                using (MemoryStream ms = new MemoryStream(xml))
                    msg = (T)new XmlSerializer(typeof(T)).Deserialize(ms);
                return 0;
            }
            catch (Exception ex)
            {
                errMsg = "ERRORE LETTURA " + typeof(T).Name.ToUpper() + ": " + (ex.InnerException ?? ex).Message;
                return -1;
            }
        }
    }
}
