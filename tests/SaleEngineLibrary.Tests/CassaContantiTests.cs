/*
 * Sets up the extra archive rows the cash tests need with raw SQL, then drives a Cassa through
 * shorthand key sequences and checks its journal, its console output, its sales files and the
 * credit table. ArchiviCassa.Carica first removes any rows left from an earlier run and then
 * inserts them again. Each test class loads them in its constructor and removes them in Dispose,
 * so every test starts from the same rows. Premi expands numbers into digit keys through Tasti
 * before calling Esegui. Credito sums MovimentiCredito, which Pulisci empties completely.
 */
using System.Collections.Generic;
using System.Linq;
using Mono.Data.Sqlite;
using vrdbInterface;
using Xunit;

namespace SaleEngineLibrary.Tests
{
    /// <summary>
    /// Quello che il caricatore non carica (forma di pagamento a credito, causale del cassetto,
    /// operatori, clienti), inserito con SQL come farebbe l'amministratore; e i tasti scritti in breve.
    /// </summary>
    static class ArchiviCassa
    {
        /// <summary>
        /// Opens a new connection to the file given by InterfacciaDB.PathDb on every call, so it
        /// can run while other code holds its own connection.
        /// </summary>
        internal static void Sql(string sql)
        {
            using (SqliteConnection conn = new SqliteConnection("Data Source=" + InterfacciaDB.PathDb()))
            {
                conn.Open();
                // The whole string runs as one command, so several statements separated by
                // semicolons execute in order.
                new SqliteCommand(sql, conn).ExecuteNonQuery();
            }
        }

        internal static void Carica()
        {
            // Deletes first, so rows left by an interrupted run do not clash with the inserts of
            // the same codes.
            Pulisci();
            // Tender 71 becomes CREDITO and drawer reason 71 becomes PAGAMENTO FORNITORE. Operator
            // '1' may open the drawer and operator '72' may not (AutorizzaAperturaCassetto 0).
            // Customer 71 has the same value for P.IVA and C.F.
            Sql("INSERT INTO Tender VALUES ('71', 'CREDITO', 11);" +
                "INSERT INTO CausaliCassetto VALUES (71, 'PAGAMENTO FORNITORE', '1', 1);" +
                "INSERT INTO Operatori (Codice, Descrizione, PWD, Livello, Attivo, AutorizzaAperturaCassetto) VALUES ('1', 'MARIO', '1', 99, 1, 1), ('72', 'LUCA', '72', 1, 1, 0);" +
                "INSERT INTO Clienti VALUES (71, 'ROSSI SRL', NULL, '01234567897', '01234567897', 'VIA ROMA', '10', '00100', 'ROMA', 'RM', 'IT')");
        }

        internal static void Pulisci()
        {
            // MovimentiCredito is emptied without a filter, so Credito returns 0 at the start of
            // every test.
            Sql("DELETE FROM Tender WHERE CodiceTender = '71'; DELETE FROM CausaliCassetto WHERE id = 71;" +
                "DELETE FROM Operatori WHERE Codice IN ('1', '72'); DELETE FROM Clienti WHERE idCliente = 71; DELETE FROM MovimentiCredito");
        }

        /// <summary>
        /// "100 TslMult SCAN:…" → TslCifra_1, TslCifra_0, TslCifra_0, TslMult, SCAN:…: un numero diventa i tasti delle sue cifre.
        /// </summary>
        internal static string[] Tasti(string sequenza)
        {
            // A token counts as a number only if every character is a digit, so
            // "SCAN:8000000000011" stays whole. "06" becomes TslCifra_0, TslCifra_6, keeping the
            // leading zero. An empty token from a double space passes All, selects no characters
            // and disappears.
            return sequenza.Split(' ').SelectMany(t => t.All(char.IsDigit) ? t.Select(c => "TslCifra_" + c) : new[] { t }).ToArray();
        }

        internal static string Premi(this Cassa cassa, string sequenza)
        {
            // Returns the console text that Esegui produced for these keys, which the tests search
            // for display and printer lines.
            return cassa.Esegui(Tasti(sequenza));
        }

        internal static decimal Credito()
        {
            // IFNULL turns an empty table into 0 instead of NULL. The text is parsed with the
            // invariant culture because SQLite writes '.' as the decimal mark. Single expects
            // exactly one row.
            return CaricaArchiviTests.Righe("SELECT IFNULL(SUM(Importo), 0) FROM MovimentiCredito").Select(v => decimal.Parse(v, System.Globalization.CultureInfo.InvariantCulture)).Single();
        }
    }

    /// <summary>
    /// Prelievi, versamenti, movimenti con causale, credito dei clienti e cassetto, come li fa il cassiere.
    /// </summary>
    [Collection("Database")]
    public class CassaContantiTests : System.IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for every test, so each test gets its own Cassa, disposed in
        /// Dispose.
        /// </summary>
        readonly Cassa _cassa = new Cassa();

        public CassaContantiTests()
        {
            ArchiviCassa.Carica();
        }

        public void Dispose()
        {
            // Removes the archive rows before the Cassa is disposed.
            ArchiviCassa.Pulisci();
            _cassa.Dispose();
        }

        /// <summary>
        /// With cents active, 5000 is 50,00. After TslCentesimiDisattivi the digits are whole
        /// euros, so 50 also gives 50,00 and 25 gives 25,00. The reason code 71 comes from
        /// CausaliCassetto.
        /// </summary>
        [Theory]
        [InlineData("TslPrelievo 5000 TslImpPrezzo TslContanti", "PRELIEVO", "CONTANTI                           50,00")]
        [InlineData("TslVersamento 10000 TslImpPrezzo TslContanti", "VERSAMENTO", "CONTANTI                          100,00")]
        [InlineData("TslPrelievo 2500 TslImpPrezzo 71 TslvMovimentoCassetto", "PAGAMENTO FORNITORE", "CONTANTI                           25,00")]
        [InlineData("TslCentesimiDisattivi TslPrelievo 50 TslImpPrezzo TslContanti", "PRELIEVO", "CONTANTI                           50,00")]           // senza centesimi: 0,50 vale 50,00
        [InlineData("TslCentesimiDisattivi TslPrelievo 25 TslImpPrezzo 71 TslvMovimentoCassetto", "PAGAMENTO FORNITORE", "CONTANTI                           25,00")]
        public void MovimentoDiCassaConLaSuaRicevuta(string tasti, string titolo, string riga)
        {
            string uscita = _cassa.Premi(tasti);

            Assert.Contains(titolo, _cassa.Giornale);
            Assert.Contains(riga, _cassa.Giornale);
            // The movement must be accepted without the error signal, not merely printed.
            Assert.DoesNotContain("beep di errore", uscita);
        }

        [Fact]
        public void VersamentoRegistratoComeVersamento()
        {
            _cassa.Premi("TslVersamento 10000 TslImpPrezzo TslContanti");

            // Takes the first SC*.xml in the Vendite folder and throws if the deposit wrote none.
            string vendite = System.IO.File.ReadAllText(System.IO.Directory.GetFiles(System.IO.Path.Combine(_cassa.Cartella, "Vendite"), "SC*.xml")[0]);
            Assert.Contains("<TipoMCC>MCCVersamento</TipoMCC>", vendite);
        }

        [Theory]
        [InlineData("TslPrelievo 71 TslvMovimentoCassetto", "Impostare l'importo")]             // importo mancante
        [InlineData("TslPrelievo 100 TslMult", "Operazione non consentita")]                  // vendita dentro il prelievo
        [InlineData("TslVersamento 3000 TslImpPrezzo 71 TslvMovimentoCassetto", "Operazione non abilitata")]   // versamento con causale: CashIn non lo prevede
        public void ErroreDiCassaPoiClearEVendita(string tasti, string messaggio)
        {
            // Each error is followed by Clear and a normal sale. The 2,50 total proves the cash
            // register still sells, and the absence of PRELIEVO and VERSAMENTO proves nothing of
            // the refused movement was printed.
            string uscita = _cassa.Premi(tasti + " TslClear 100 TslMult TslContanti");

            Assert.Contains("[DPL CASSIERE 1] " + messaggio, uscita);
            Assert.DoesNotContain("PRELIEVO", _cassa.Giornale);
            Assert.DoesNotContain("VERSAMENTO", _cassa.Giornale);
            Assert.Contains("TOTALE EURO                         2,50", _cassa.Giornale);
        }

        [Fact]
        public void CreditoDiUnaVenditaNelReportRecuperatoEAzzerato()
        {
            // The sale totals 3,30. It is paid 1,00 in cash and 2,30 with tender 71 (CREDITO), and
            // 1,00 + 2,30 = 3,30, so 2,30 is recorded as customer credit.
            _cassa.Premi("100 TslMult SCAN:8000000000011 100 TslImpPrezzo TslContanti 230 TslImpPrezzo 71 TslContanti");
            Assert.Contains("CREDITO                             2,30", _cassa.Giornale);
            Assert.Equal(2.3m, ArchiviCassa.Credito());

            // A recovery of 1,00 in cash lowers the credit from 2,30 to 1,30. The count of payment
            // receipts covers the whole journal.
            _cassa.Premi("TslRecuperoCrediti 100 TslImpPrezzo TslContanti");
            Assert.Equal(2, _cassa.Giornale.Split('\n').Count(r => r.Contains("RICEVUTA DI AVVENUTO PAGAMENTO")));
            Assert.Equal(1.3m, ArchiviCassa.Credito());

            // After the report the credit table holds nothing.
            string uscita = _cassa.Premi("06 TslMemoria TslRestitutoSenzaVendita");
            // Cuts the journal at the report so the assertions do not match earlier receipts.
            // IndexOf returns -1 and Substring throws if the report is missing.
            string report = _cassa.Giornale.Substring(_cassa.Giornale.IndexOf("PAGAMENTI INCASSATI"));
            // Removing \r makes the multi-line match independent of line endings.
            Assert.Contains("CREDITO                                 \nUtilizzi: 1\nVal.Pagamento: 2.30", report.Replace("\r", ""));
            Assert.Contains("CREDITO RESIDUO: 1.30", report);
            Assert.Contains("Operazione terminata", uscita);
            Assert.Equal(0m, ArchiviCassa.Credito());
        }

        [Fact]
        public void AperturaCassettoSoloConIlPermessoDellOperatore()
        {
            // "1" chiude il turno del cassiere automatico, "72" (senza permesso) e "1" (con) entrano per badge
            string uscita = _cassa.Esegui("SCAN:1", "SCAN:72", "TslApreCassetto", "TslClear", "SCAN:72", "SCAN:1", "TslApreCassetto");

            Assert.Contains("[DPL CASSIERE 1] Apertura cassetto non permessa", uscita);
            // Only operator '1', who has the permission, reaches the printer's drawer command, and
            // it does so once.
            Assert.Single(uscita.Split('\n').Where(r => r.StartsWith("[FPU] apertura cassetto")));
        }
    }
}
