using System.IO;
using System.Xml.Serialization;

namespace vrcorelib.StruttureDati.Rete.MSG
{
    /// <summary>
    /// Tavolo di una richiesta tra casse (messaggi 5 e 8); per unione e migrazione (9, 10) anche il tavolo di destinazione.
    /// </summary>
    public class MsgTavolo
    {
        public string Sala = string.Empty;
        public string Numero = string.Empty;
        public string SalaDestinazione = string.Empty;
        public string NumeroDestinazione = string.Empty;
    }

    /// <summary>
    /// Un file inviato dal master alla slave (messaggio 2): nome e contenuto.
    /// </summary>
    public class MsgFile
    {
        public string Nome = string.Empty;
        public byte[] Dati = new byte[0];
    }

    /// <summary>
    /// Serializzazione XML (UTF-8) dei messaggi tra casse.
    /// </summary>
    public static class MsgXml
    {
        public static byte[] ToBytes<T>(T msg)
        {
            using (MemoryStream ms = new MemoryStream())
            {
                new XmlSerializer(typeof(T)).Serialize(ms, msg);
                return ms.ToArray();
            }
        }

        public static T FromBytes<T>(byte[] dati)
        {
            using (MemoryStream ms = new MemoryStream(dati))
                return (T)new XmlSerializer(typeof(T)).Deserialize(ms);
        }
    }
}
