using System.Collections.Generic;
using System.Xml.Serialization;

namespace Palmare.FromAndroid
{
    /// <summary>
    /// Riga di una comanda o di un box dei centri di produzione. Valori in testo come li manda il palmare:
    /// Qta intera senza punto decimale ("0" = un pezzo; con NumeroDecimali d vale qta×10^d),
    /// Prezzo in centesimi, Iva aliquota×100 (Prezzo e Iva servono solo per gli articoli liberi).
    /// </summary>
    public class Articolo
    {
        public string Codice { get; set; } = string.Empty;
        public string Alfa { get; set; } = string.Empty;
        public string Qta { get; set; } = "0";
        public string Iva { get; set; } = "0";
        public string Prezzo { get; set; } = "0";
        public ElencoVarianti varianti { get; set; } = new ElencoVarianti();
    }

    public class ElencoVarianti
    {
        [XmlElement("Variante")]
        public List<Variante> ListaVarianti { get; set; } = new List<Variante>();
    }

    /// <summary>
    /// Variante di un articolo; Prezzo in centesimi.
    /// </summary>
    public class Variante
    {
        public string Codice { get; set; } = string.Empty;
        public string AlfaVariante { get; set; } = string.Empty;
        public string Prezzo { get; set; } = "0";
    }
}
