using System;
using System.IO;

namespace Palmare.FromAndroid
{
    /// <summary>
    /// Richiesta del conto di un tavolo da un palmare (messaggio 96; il messaggio 94 usa sala e tavolo
    /// per chiedere le comande già sul tavolo). XML: &lt;richiestaconto&gt;&lt;sala/&gt;&lt;tavolo/&gt;.
    /// </summary>
    public class richiestaconto : XmlPalmare
    {
        public string sala { get; set; } = string.Empty;
        public string tavolo { get; set; } = string.Empty;

        /// <summary>
        /// Cartella delle richieste di conto in attesa del preconto (una per tavolo).
        /// </summary>
        public static string WorkPath { get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "richiesta_conto"); } }

        /// <summary>
        /// File della richiesta di conto di un tavolo, cancellato dopo la stampa del preconto.
        /// </summary>
        public static string FileRichiestaConto(int sala, int numero)
        {
            return Path.Combine(WorkPath, "RC_S" + sala.ToString() + "_T" + numero.ToString() + ".xml");
        }

        public static int fromXml(byte[] xml, out richiestaconto r, out string errMsg)
        {
            return DaXml(xml, out r, out errMsg);
        }

        /// <summary>
        /// Salva la richiesta nel file del suo tavolo in <see cref="WorkPath"/>. 0 se salvata.
        /// </summary>
        public static int SaveXml(richiestaconto r, out string errMsg)
        {
            errMsg = string.Empty;
            try
            {
                r.ScriviFile(FileRichiestaConto(Convert.ToInt32(r.sala), Convert.ToInt32(r.tavolo)));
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
