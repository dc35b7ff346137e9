using System;

namespace VRCaricaArchivi.Excell
{
    /// <summary>
    /// Articolo letto dal file di importazione; due articoli sono lo stesso articolo se hanno lo stesso codice.
    /// </summary>
    public class Articolo
    {
        public string Codice { get; set; }
        public string Descrizione { get; set; }
        public string CodiceReparto { get; set; }
        public int TipoArticolo { get; set; }
        public string CodiceEAN { get; set; }
        public decimal PrezzoVendita { get; set; }
        public string UnitaDiMisura { get; set; }
        public int numDecimali { get; set; }

        public override bool Equals(object obj)
        {
            Articolo altro = obj as Articolo;
            return altro != null && string.Equals(Codice, altro.Codice);
        }

        public override int GetHashCode()
        {
            return Codice == null ? 0 : Codice.GetHashCode();
        }
    }
}
