using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml.Serialization;

namespace Palmare.FromAndroid
{
    /// <summary>
    /// Comanda per un centro di produzione (cucina, bar): stampante (Ip, Porta), copie, righe di
    /// intestazione e articoli per reparto. Un file XML per copia in comanda.SendPath, finché non è stampato.
    /// Due box sono uguali se sono dello stesso centro (Codice).
    /// </summary>
    public class CPBox
    {
        public string Codice { get; set; } = string.Empty;
        public string Alfa { get; set; } = string.Empty;
        public string Ip { get; set; } = string.Empty;
        public int Porta { get; set; }
        public int NumeroCopie { get; set; }
        public List<string> Intestazione { get; set; } = new List<string>();
        public List<CPBoxRep> elencoReparti { get; set; } = new List<CPBoxRep>();

        public override bool Equals(object obj)
        {
            CPBox b = obj as CPBox;
            return b != null && b.Codice == Codice;
        }

        public override int GetHashCode()
        {
            return (Codice ?? string.Empty).GetHashCode();
        }

        private static readonly XmlSerializer _xml = new XmlSerializer(typeof(CPBox));

        /// <summary>
        /// Scrive il box in XML nel file indicato (la cartella viene creata). 0 se scritto.
        /// </summary>
        public static int ToXmlFile(CPBox box, string path, out string errMsg)
        {
            errMsg = string.Empty;
            try
            {
                Directory.CreateDirectory(Path.GetDirectoryName(path));
                using (StreamWriter sw = new StreamWriter(path, false, Encoding.UTF8))
                    _xml.Serialize(sw, box);
                return 0;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return -1;
            }
        }

        /// <summary>
        /// Legge un box dal file XML. 0 se letto.
        /// </summary>
        public static int FromXmlFile(ref CPBox box, string path, out string errMsg)
        {
            errMsg = string.Empty;
            try
            {
                using (StreamReader sr = new StreamReader(path, Encoding.UTF8))
                    box = (CPBox)_xml.Deserialize(sr);
                return 0;
            }
            catch (Exception ex)
            {
                errMsg = (ex.InnerException ?? ex).Message;
                return -1;
            }
        }
    }

    /// <summary>
    /// Reparto di un box: gli articoli da preparare. Codice "-VOID-&lt;reparto&gt;" per gli articoli annullati;
    /// Fincatura: il reparto ha una sua comanda separata. Uguali se hanno lo stesso Codice.
    /// </summary>
    public class CPBoxRep
    {
        public string Codice { get; set; } = string.Empty;
        public string Alfa { get; set; } = string.Empty;
        public bool? Fincatura { get; set; }
        public List<Articolo> ElencoArt { get; set; } = new List<Articolo>();

        public override bool Equals(object obj)
        {
            CPBoxRep r = obj as CPBoxRep;
            return r != null && r.Codice == Codice;
        }

        public override int GetHashCode()
        {
            return (Codice ?? string.Empty).GetHashCode();
        }
    }
}
