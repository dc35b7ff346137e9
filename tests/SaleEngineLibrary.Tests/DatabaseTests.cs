/*
 * Tests InterfacciaDB directly against the shared database, without a Cassa. Every row a test
 * creates uses a code starting with T9, so Pulisci can delete them by pattern before and after
 * each test without touching other rows. Sql first calls ListaReparti so the tables exist before
 * raw SQL runs. CaricaArticolo creates department T9 and one article with one EAN through the bulk
 * import methods, which the tests then read back through LeggiArticolo, the stock unload method
 * and the prepaid card methods.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CommonLibrary;
using Mono.Data.Sqlite;
using StruttureDati;
using vrcorelib;
using vrdbInterface;
using Xunit;

namespace SaleEngineLibrary.Tests
{
    /// <summary>
    /// Regole del database che la cassa usa tramite InterfacciaDB: barcode a prezzo incorporato, giacenza per EAN, saldo prepagato.
    /// </summary>
    [Collection("Database")]
    public class DatabaseTests : IDisposable
    {
        /// <summary>
        /// One InterfacciaDB per test instance, whose connection is closed in Dispose.
        /// </summary>
        readonly InterfacciaDB _db = new InterfacciaDB();

        public DatabaseTests()
        {
            // Cleans before the test as well, for rows left by a run that stopped before Dispose.
            Pulisci();
        }

        public void Dispose()
        {
            Pulisci();
            _db.ChiudiConnessione();
        }

        void Sql(string sql)
        {
            List<Reparti> crea = new List<Reparti>();
            IDMsg err = 0;
            _db.ListaReparti(ref crea, ref err);   // apre il database e ne crea le tabelle
            using (SqliteConnection conn = new SqliteConnection("Data Source=" + InterfacciaDB.PathDb()))
            {
                conn.Open();
                new SqliteCommand(sql, conn).ExecuteNonQuery();
            }
        }

        void Pulisci()
        {
            // Articles, prices and EANs match by the T9 prefix. The department and the prepaid
            // card match by their exact code.
            Sql("DELETE FROM Articoli WHERE CodiceArticolo LIKE 'T9%'; DELETE FROM PrezziDiVendita WHERE CodiceArticolo LIKE 'T9%';" +
                "DELETE FROM CodiciEAN WHERE CodiceArticolo LIKE 'T9%'; DELETE FROM Reparti WHERE CodiceReparto = 'T9';" +
                "DELETE FROM CartePrepagate WHERE Barcode = 'T9CARTA'");
        }

        void CaricaArticolo(string codice, TipologieArticoli tipo, bool varianti, string ean, double qtaEan)
        {
            string msg = string.Empty;
            // VAT rate 22 is what later reads back as "IVA 22%". The msg result is not checked.
            _db.MemorizzaReparto(new Reparti { CodiceReparto = "T9", DescrizioneReparto = "PROVA", AliquotaIva = 22 }, ref msg);
            // The article's own stock starts at 0 and its price is 4. The EAN carries its own
            // quantity, qtaEan.
            Assert.Equal(InterfacciaDB.RisultatiDB.OK, _db.BulkImportArticoli(new List<BulkInsertArt> { new BulkInsertArt {
                CodiceArticolo = codice, AlfaArticolo = "ART " + codice, CodiceReparto = "T9", Attivo = true, Tipologia = (int)tipo,
                GestisciQta = true, GestisciVarianti = varianti, QtaInMagazino = 0, SottoScorta = 0, PrezzoDiVendita = 4m } }, ref msg));
            Assert.Equal(InterfacciaDB.RisultatiDB.OK, _db.BulkImportEAN(new List<BulkInsertEAN> { new BulkInsertEAN {
                CodiceEAN = ean, CodiceArticolo = codice, QtaInMagazino = qtaEan } }, ref msg));
        }

        [Fact]
        public void BarcodeAPrezzoIncorporatoTrovatoDallaParteFissa()
        {
            // Only the fixed part "212345" is stored as the EAN of an EAN13Pr article.
            CaricaArticolo("T901", TipologieArticoli.EAN13Pr, false, "212345", 0);

            Articoli art = new Articoli();
            IDMsg err = IDMsg.ErroreGenerico;
            // The scanned code starts with the stored fixed part and ends with CR LF, yet it is
            // still identified as an article.
            Assert.Equal(typeof(Articoli), _db.IdentificaBarcode("2123450125005\r\n", false));
            Assert.Equal(InterfacciaDB.RisultatiDB.OK, _db.LeggiArticolo("2123450125005", ref art, ref err));
            Assert.Equal(IDMsg.OK, err);
            Assert.Equal("T901", art.CodiceArticolo);
            Assert.Equal("IVA 22%", art.Reparti.AliquoteIva.Descrizione);
            // The predefined price is the 4 given at import, not a value taken from the scanned
            // code.
            Assert.Equal(4m, art.PrezziDiVendita.Single(p => p.PrezzoDiVenditaPredefinito).PrezzoDiVendita);

            // un codice con la stessa parte fissa ma di un articolo a prezzo normale non è un barcode a prezzo
            Assert.Equal(InterfacciaDB.RisultatiDB.Errore, _db.LeggiArticolo("9123450125005", ref art, ref err));
            Assert.Equal(IDMsg.MSG_CODICE_PLU_ERRATO, err);
        }

        [Fact]
        public void ScaricoGiacenzaPerEAN()
        {
            // Article with variants whose EAN holds 10 pieces.
            CaricaArticolo("T902", TipologieArticoli.PLU, true, "8009990000017", 10);
            string msg = string.Empty;

            // Unloading 3 from the EAN leaves 10 - 3 = 7 on that EAN.
            Assert.Equal(InterfacciaDB.RisultatiDB.OK, _db.ScaricaQtaVariantiMagazino(new Dictionary<string, decimal> { { "8009990000017", 3m } }, ref msg));

            Articoli art = new Articoli();
            IDMsg err = 0;
            _db.LeggiArticolo("8009990000017", ref art, ref err);
            Assert.Equal(7, art.CodiciEAN.Single(e => e.CodiceEAN == "8009990000017").QtaInMagazino);
            Assert.Equal(0, art.QtaInMagazino);   // la giacenza dell'articolo non cambia
        }

        [Fact]
        public void SaldoPrepagatoRidottoDalPagamento()
        {
            // The card starts with a balance of 50.
            Sql("INSERT INTO CartePrepagate (Barcode, Cognome_Ragsoc, Saldo) VALUES ('T9CARTA', 'ROSSI', 50)");
            string msg = string.Empty;

            // Paying 30.5 leaves 50 - 30.5 = 19.5.
            Assert.Equal(InterfacciaDB.RisultatiDB.OK, _db.ScaricaSaldoPrepagata("T9CARTA", 30.5m, ref msg));

            CartePrepagate carta = new CartePrepagate();
            IDMsg err = IDMsg.ErroreGenerico;
            _db.LeggiCartaPrepagata("T9CARTA", ref carta, ref err);
            Assert.Equal(IDMsg.OK, err);
            Assert.Equal(19.5m, carta.Saldo);
            // A barcode with no card gives a result other than OK.
            Assert.NotEqual(InterfacciaDB.RisultatiDB.OK, _db.ScaricaSaldoPrepagata("T9ALTRA", 1m, ref msg));
        }
    }
}
