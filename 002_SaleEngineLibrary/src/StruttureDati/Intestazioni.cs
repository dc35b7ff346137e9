using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;

namespace StruttureDati
{
    /// <summary>
    /// Riga di intestazione o di piede stampata sui documenti.
    /// </summary>
    public class RigaIntestazione
    {
        public bool Centrato { get; set; } = true;
        public string Testo { get; set; } = string.Empty;

        private static readonly XmlSerializer _xml = new XmlSerializer(typeof(List<RigaIntestazione>));

        /// <summary>
        /// Righe del file XML accanto al programma (&lt;ArrayOfRigaIntestazione&gt;&lt;RigaIntestazione&gt;
        /// &lt;Centrato&gt;true&lt;/Centrato&gt;&lt;Testo&gt;...&lt;/Testo&gt;...); nessuna riga senza file.
        /// </summary>
        internal static List<RigaIntestazione> Carica(string nomeFile)
        {
            string file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, nomeFile);
            try
            {
                if (File.Exists(file))
                    using (StreamReader sr = new StreamReader(file))
                        return (List<RigaIntestazione>)_xml.Deserialize(sr);
            }
            catch (Exception ex)
            {
                CommonElements.LogErrori("Lettura " + nomeFile + ": " + ex.ToString());
            }
            return new List<RigaIntestazione>();
        }
    }

    /// <summary>
    /// Intestazione del negozio (ragione sociale, indirizzo, partita IVA) dal file Intestazione.xml.
    /// </summary>
    public class RagSocCfg
    {
        public List<RigaIntestazione> RigheIntestazione { get; private set; } = new List<RigaIntestazione>();

        /// <summary>
        /// Le righe come le programma la stampante fiscale.
        /// </summary>
        public string[] ArrayRigheIntestazione
        {
            get { return RigheIntestazione.Select(r => r.Testo).ToArray(); }
        }

        /// <summary>
        /// Con true carica le righe salvate.
        /// </summary>
        public RagSocCfg(bool carica)
        {
            if (carica)
                RigheIntestazione = RigaIntestazione.Carica("Intestazione.xml");
        }
    }

    /// <summary>
    /// Righe fisse in fondo al preconto, dal file RigheFissePreconto.xml.
    /// </summary>
    public class RigheFissePreconto
    {
        public List<RigaIntestazione> Righe { get; private set; } = new List<RigaIntestazione>();

        public RigheFissePreconto(bool carica)
        {
            if (carica)
                Righe = RigaIntestazione.Carica("RigheFissePreconto.xml");
        }
    }
}
