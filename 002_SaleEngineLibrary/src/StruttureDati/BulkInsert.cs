/*
 * Two row shapes for bulk writes: one article per BulkInsertArt, and one barcode per BulkInsertEAN
 * tied to its article through CodiceArticolo. Nullable members may stay unset, while Attivo,
 * Tipologia and PrezzoDiVendita always carry a value, false or zero by default.
 */
using System;

namespace StruttureDati
{
    /// <summary>
    /// Riga di un articolo da scrivere in blocco (InterfacciaDB.BulkImportArticoli).
    /// </summary>
    public class BulkInsertArt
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
        public int Tipologia { get; set; }
        public bool? GestisciQta { get; set; }
        public bool? GestisciVarianti { get; set; }
        public double? QtaInMagazino { get; set; }
        public double? SottoScorta { get; set; }
        public bool? PrezzoDaPercRicarico { get; set; }
        public double? QtaRiordino { get; set; }
        /// <summary>
        /// One sale price per article row, where the articles read back in CaricamentoDB carry a
        /// list of prices.
        /// </summary>
        public decimal PrezzoDiVendita { get; set; }
        public int? NumeroDecimali { get; set; }
        public string Note { get; set; }
    }

    /// <summary>
    /// Riga di un codice a barre da scrivere in blocco (InterfacciaDB.BulkImportEAN).
    /// </summary>
    public class BulkInsertEAN
    {
        public string CodiceEAN { get; set; }
        /// <summary>
        /// Ties the barcode to the article row with the same CodiceArticolo.
        /// </summary>
        public string CodiceArticolo { get; set; }
        public string AlfaEAN { get; set; }
        public double? QtaInMagazino { get; set; }
        public double? QtaRiordino { get; set; }
        public double? SottoScorta { get; set; }
    }
}
