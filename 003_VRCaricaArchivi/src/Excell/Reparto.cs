using System;

namespace VRCaricaArchivi.Excell
{
    /// <summary>
    /// Reparto letto dal file di importazione; due reparti sono lo stesso reparto se hanno lo stesso codice.
    /// </summary>
    public class Reparto
    {
        public string Codice { get; set; }
        public string Descrizione { get; set; }
        public decimal AliquotaIva { get; set; }

        public override bool Equals(object obj)
        {
            Reparto altro = obj as Reparto;
            return altro != null && string.Equals(Codice, altro.Codice);
        }

        public override int GetHashCode()
        {
            return Codice == null ? 0 : Codice.GetHashCode();
        }
    }
}
