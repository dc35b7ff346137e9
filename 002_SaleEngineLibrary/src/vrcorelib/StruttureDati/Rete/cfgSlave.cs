using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace vrcorelib.StruttureDati.Rete
{
    /// <summary>
    /// Dati di una cassa slave presso il master: seriale, nome, indirizzo del master, indirizzo su cui
    /// riceve i dati, numero di cassa assegnato dal master. Viaggia in XML nella registrazione (messaggio 1).
    /// </summary>
    public class cfgSlave
    {
        public string SN { get; set; } = string.Empty;
        public string HostName { get; set; } = string.Empty;
        public string IPServer { get; set; } = "127.0.0.1";
        public string PreferredIPForDataRecive { get; set; } = "127.0.0.1";
        public int LastECRNumber { get; set; }

        private static readonly XmlSerializer _xml = new XmlSerializer(typeof(cfgSlave));

        /// <summary>
        /// Legge una cfgSlave dai byte XML ricevuti. 0 se letta.
        /// </summary>
        public static int fromXml(byte[] dati, out cfgSlave c, out string errMsg)
        {
            c = null;
            errMsg = string.Empty;
            try
            {
                using (MemoryStream ms = new MemoryStream(dati))
                    c = (cfgSlave)_xml.Deserialize(ms);
                return 0;
            }
            catch (Exception ex)
            {
                errMsg = "ERRORE LETTURA DATI CASSA: " + (ex.InnerException ?? ex).Message;
                return -1;
            }
        }

        /// <summary>
        /// Scrive questa cfgSlave in XML. 0 se scritta.
        /// </summary>
        public int ToXmlStream(out List<byte> dati, out string errMsg)
        {
            dati = new List<byte>();
            errMsg = string.Empty;
            try
            {
                using (MemoryStream ms = new MemoryStream())
                {
                    _xml.Serialize(ms, this);
                    dati.AddRange(ms.ToArray());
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
