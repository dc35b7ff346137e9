using System;
using System.Collections.Generic;

namespace vrcorelib
{
    /// <summary>
    /// Riga della tabella Articoli, con i record collegati che InterfacciaDB.LeggiArticolo carica.
    /// </summary>
    public class Articoli
    {
        public string CodiceArticolo { get; set; }
        public string AlfaArticolo { get; set; }
        public string CodiceReparto { get; set; }
        public DateTime? TimeRestrictedStart { get; set; }
        public DateTime? TimeRestrictedStop { get; set; }
        public int? AgeResticted { get; set; }
        public DateTime? DataScadenza { get; set; }
        public bool Attivo { get; set; }
        public string UnitaMisura { get; set; }
        /// <summary>Valore di CommonLibrary.TipologieArticoli: decide come si legge il prezzo (barcode a prezzo o peso incorporato).</summary>
        public int Tipologia { get; set; }
        public bool? GestisciQta { get; set; }
        /// <summary>Con varianti la giacenza è tenuta per codice EAN (CodiciEAN.QtaInMagazino).</summary>
        public bool? GestisciVarianti { get; set; }
        public double? QtaInMagazino { get; set; }
        public double? SottoScorta { get; set; }
        public bool? PrezzoDaPercRicarico { get; set; }
        public double? QtaRiordino { get; set; }
        public int? NumeroDecimali { get; set; }

        public Reparti Reparti { get; set; }
        public IEnumerable<PrezziDiVendita> PrezziDiVendita { get; set; } = new List<PrezziDiVendita>();
        public IEnumerable<Vuoti> Vuoti { get; set; } = new List<Vuoti>();
        public IEnumerable<CodiciEAN> CodiciEAN { get; set; } = new List<CodiciEAN>();
    }

    /// <summary>
    /// Prezzo di un articolo in un listino; il predefinito è quello usato in vendita.
    /// </summary>
    public class PrezziDiVendita
    {
        public string CodiceArticolo { get; set; }
        public int Listino { get; set; }
        public decimal PrezzoDiVendita { get; set; }
        public bool PrezzoDiVenditaPredefinito { get; set; }
    }

    /// <summary>
    /// Vuoto (cauzione) venduto insieme all'articolo.
    /// </summary>
    public class Vuoti
    {
        public string CodiceArticolo { get; set; }
        public string CodiceVuoto { get; set; }
        public string AlfaVuoto { get; set; }
        public decimal ValoreDelVuoto { get; set; }
    }

    /// <summary>
    /// Codice a barre di un articolo, con la giacenza propria (articoli a varianti e VeggieCard).
    /// </summary>
    public class CodiciEAN
    {
        public string CodiceEAN { get; set; }
        public string CodiceArticolo { get; set; }
        public string AlfaEAN { get; set; }
        public double? QtaInMagazino { get; set; }
        public double? QtaRiordino { get; set; }
        public double? SottoScorta { get; set; }
    }

    /// <summary>
    /// Variante applicabile a un articolo, con la modifica di prezzo.
    /// </summary>
    public class VariantiArticoli
    {
        public string CodiceVariante { get; set; }
        public string AlfaVariante { get; set; }
        public decimal ModificatorePrezzo { get; set; }
    }
}
