using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace Palmare.FromAndroid
{
    /// <summary>
    /// Comanda di un palmare (messaggio 97): testata e articoli, in XML (elementi con i nomi dei membri).
    /// Lo stesso formato è salvato in <see cref="WorkPath"/> per i centri di produzione.
    /// </summary>
    public class comanda : XmlPalmare
    {
        public InfoComanda info { get; set; } = new InfoComanda();
        public ElencoArticoliComanda ElencoArticoli { get; set; } = new ElencoArticoliComanda();

        #region Cartelle e nomi dei file

        /// <summary>
        /// Cartella delle comande ricevute e non ancora passate ai centri di produzione.
        /// </summary>
        public static string WorkPath { get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "comanda_PC"); } }

        /// <summary>
        /// Cartella dei box pronti per le stampanti dei centri di produzione (percorso assoluto).
        /// </summary>
        public static string SendPath { get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "comanda_CP"); } }

        /// <summary>
        /// Nome del file di una comanda: C_S&lt;sala&gt;_T&lt;tavolo&gt;_&lt;ticks&gt;.xml, uno per comanda.
        /// </summary>
        public static string NomeFile(string sala, string tavolo)
        {
            return "C_S" + sala + "_T" + tavolo + "_" + DateTime.Now.Ticks.ToString() + ".xml";
        }

        #endregion

        #region XML

        public static int fromXml(byte[] xml, out comanda c, out string errMsg)
        {
            return DaXml(xml, out c, out errMsg);
        }

        /// <summary>
        /// Scrive la comanda in XML nel file indicato. 0 se scritta.
        /// </summary>
        public int ToXmlFile(string path, ref string errMsg)
        {
            try
            {
                ScriviFile(path);
                return 0;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return -1;
            }
        }

        /// <summary>
        /// Riempie questa comanda dal file XML indicato. 0 se letta.
        /// </summary>
        public int FromXmlFile(string path, ref string errMsg)
        {
            comanda c;
            int esito = fromXml(File.ReadAllBytes(path), out c, out errMsg);
            if (esito == 0)
            {
                info = c.info;
                ElencoArticoli = c.ElencoArticoli;
            }
            return esito;
        }

        #endregion
    }

    /// <summary>
    /// Testata della comanda: terminale, sala, tavolo, coperti (numeri in testo) e cameriere.
    /// </summary>
    public class InfoComanda
    {
        public string idTerminale { get; set; } = string.Empty;
        public string sala { get; set; } = string.Empty;
        public string tavolo { get; set; } = string.Empty;
        public string coperti { get; set; } = "0";
        public OperatoreComanda operatore { get; set; } = new OperatoreComanda();
    }

    public class OperatoreComanda
    {
        public string AlfaOperatore { get; set; } = string.Empty;
    }

    /// <summary>
    /// Articoli della comanda: ListaArticoli (serializzata, elementi &lt;Articolo&gt;) e ArrayArticoli, la stessa lista.
    /// </summary>
    public class ElencoArticoliComanda
    {
        [XmlElement("Articolo")]
        public List<Articolo> ListaArticoli { get; set; } = new List<Articolo>();

        [XmlIgnore]
        public Articolo[] ArrayArticoli { get { return ListaArticoli.ToArray(); } }
    }
}
