using System;
using System.Collections.Generic;

namespace vrcorelib
{
    /// <summary>
    /// Anagrafica di un cliente da fatturare.
    /// </summary>
    public class Clienti
    {
        public int idCliente { get; set; }
        public string CognomeRagSoc { get; set; }
        public string Nome { get; set; }
        public string PartitaIva { get; set; }
        public string CodiceFiscale { get; set; }
        public string Indirizzo { get; set; }
        public string Civico { get; set; }
        public string CAP { get; set; }
        public string Citta { get; set; }
        public string Provincia { get; set; }
        public string Nazionalita { get; set; }
    }

    /// <summary>
    /// Carta prepagata: a saldo (Saldo) o legata ad articoli (LinkCartePrepagate_Articoli, residuo per articolo).
    /// </summary>
    public class CartePrepagate
    {
        public enum TipoLinkResiduo
        {
            Valore = 0,
            Quantita = 1
        }

        public string Barcode { get; set; }
        public string Cognome_Ragsoc { get; set; }
        public string Nome { get; set; }
        public decimal Saldo { get; set; }
        public IEnumerable<LinkCartePrepagate_Articoli> LinkCartePrepagate_Articoli { get; set; } = new List<LinkCartePrepagate_Articoli>();
    }

    /// <summary>
    /// Articolo coperto da una carta prepagata: Residuo è una quantità o un valore secondo TipoLegame (CartePrepagate.TipoLinkResiduo).
    /// </summary>
    public class LinkCartePrepagate_Articoli
    {
        public string Barcode { get; set; }
        public string CodiceArticolo { get; set; }
        public int TipoLegame { get; set; }
        public double Residuo { get; set; }
    }
}
