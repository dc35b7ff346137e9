/*
 * Checks the register's printed reports against one known day of sales. A class fixture rings up
 * that day once on a shared Cassa. Each theory case then asks for a report with a code followed by
 * TslMemoria and matches only the journal text that request added. The facts each build a fresh
 * Cassa to test the daily closing, rounding in the fiscal memory, the statistics reset, refused or
 * failing reports and archive errors. The Database collection makes xUnit run these classes one at
 * a time, since they change the shared archive with ArchiviCassa.Sql.
 */
using System.IO;
using System.Linq;
using Xunit;

namespace SaleEngineLibrary.Tests
{
    /// <summary>
    /// Una giornata alla cassa: vendita di 2 PANE e 1 ACQUA pagata 10,00 in contanti (resto 4,20), vendita di
    /// 1 PANE e 1 ACQUA pagata 1,00 in contanti e 2,30 a credito; prelievo di 50,00, versamento di 100,00,
    /// prelievo con causale di 25,00, recupero crediti di 1,00. Venduto 9,10: 7,50 al 10%, 1,60 al 22%.
    /// </summary>
    public class GiornataDiVendite : System.IDisposable
    {
        /// <summary>
        /// Shared by every test in ReportTests through IClassFixture, so the day's sales below are
        /// rung up once and stay in this register's journal for all theory cases.
        /// </summary>
        public readonly Cassa Cassa = new Cassa();

        /// <summary>
        /// The single key string gives a first receipt of 2 × 2.50 + 0.80 = 5.80, so 10.00 leaves
        /// 4.20 change, and a second of 2.50 + 0.80 = 3.30. The report figures in ReportTests are
        /// built on these two totals.
        /// </summary>
        public GiornataDiVendite()
        {
            ArchiviCassa.Carica();
            Cassa.Premi("2 TslQta 100 TslMult SCAN:8000000000011 1000 TslImpPrezzo TslContanti " +
                "100 TslMult SCAN:8000000000011 100 TslImpPrezzo TslContanti 230 TslImpPrezzo 71 TslContanti " +
                "TslPrelievo 5000 TslImpPrezzo TslContanti TslVersamento 10000 TslImpPrezzo TslContanti " +
                "TslPrelievo 2500 TslImpPrezzo 71 TslvMovimentoCassetto TslRecuperoCrediti 100 TslImpPrezzo TslContanti");
        }

        /// <summary>
        /// xUnit calls this once, after the last ReportTests test has run; the archives are cleared
        /// before the register is disposed.
        /// </summary>
        public void Dispose()
        {
            ArchiviCassa.Pulisci();
            Cassa.Dispose();
        }
    }

    /// <summary>
    /// I rapporti per codice e tasto TslMemoria: le loro somme rispetto alle vendite fatte, la chiusura
    /// giornaliera, l'azzeramento delle statistiche, i rapporti rifiutati o falliti.
    /// </summary>
    [Collection("Database")]
    public class ReportTests : IClassFixture<GiornataDiVendite>
    {
        /// <summary>
        /// The fixture's register. Tests that need a fresh state create their own Cassa instead of
        /// touching this one.
        /// </summary>
        readonly Cassa _giornata;

        public ReportTests(GiornataDiVendite giornata)
        {
            _giornata = giornata.Cassa;
        }

        /// <summary>Le righe attese compaiono nel testo, in quest'ordine.</summary>
        static void InOrdine(string testo, string righe)
        {
            // Each search starts where the previous segment was found, not after its end, so every
            // segment must begin at or after the start of the one before. A segment that is
            // missing from that point on fails the test, and the message carries the whole text.
            int pos = 0;
            foreach (string riga in righe.Split('|'))
            {
                pos = testo.IndexOf(riga, pos);
                Assert.True(pos >= 0, "manca «" + riga + "» in:\n" + testo);
            }
        }

        /// <summary>
        /// Every figure comes from the fixture. 3 PANE × 2.50 = 7.50 at 10%, and 2 ACQUA × 0.80 =
        /// 1.60 at 22%. Cash 6.80 = 5.80 + 1.00, and residual credit 1.30 = 2.30 − 1.00 recovered.
        /// The drawer holds 6.80 − 50 + 100 − 25 + 1 = 32.80, and withdrawals total 50 + 25 =
        /// 75.00.
        /// </summary>
        [Theory]
        [InlineData("04", "PANE|PEZZI: 3|VAL.VENDITE: 7.50|ACQUA|PEZZI: 2|VAL.VENDITE: 1.60")]
        [InlineData("05", "ALIMENTARI|PEZZI: 3|VAL.VENDITE: 7.50|BEVANDE|PEZZI: 2|VAL.VENDITE: 1.60")]
        [InlineData("06", "CONTANTI|Utilizzi: 2|Val.Pagamento: 6.80|CREDITO|Utilizzi: 1|Val.Pagamento: 2.30|PAGAMENTI DEI CREDITI|Val.Pagamento: 1.00|CREDITO RESIDUO: 1.30")]
        [InlineData("07", "VAL.ART.FISCALI:  9.10|VALORE INCASSATO: 9.10| - CONTANTI:         50.00| - PAGAMENTO FORNITORE:25.00| + CONTANTI:         100.00|CONTENUTO CASSETTO:32.80")]
        [InlineData("08", "SCONTRINI FISCALI|NUM.SCONTRINI:    2|VAL.SCONTRINI:    9.10")]
        [InlineData("02", "LETTURA GIORNALIERA|IVA 10%                             7,50|IVA 22%                             1,60|TOTALE GIORNALIERO                  9,10|CONTANTI                            6,80|BUONO                               2,30|PRELIEVO CONTANTI                  75,00|VERSAMENTO CONTANTI               100,00")]
        [InlineData("03", "STATISTICHE ARTICOLI|3 x PANE                            7,50|2 x ACQUA                           1,60")]
        public void RapportoSulleVenditeFatte(string codice, string righe)
        {
            // Only the journal text added by this report is matched. The fixture's receipts and
            // earlier cases therefore cannot satisfy the expected lines, and the cases can run in
            // any order.
            int prima = _giornata.Giornale.Length;
            string uscita = _giornata.Premi(codice + " TslMemoria");

            InOrdine(_giornata.Giornale.Substring(prima), righe);
            Assert.Contains("[DPL CASSIERE 1] Operazione terminata", uscita);   // il messaggio di fine rapporto
        }

        [Fact]
        public void ChiusuraGiornalieraConIRapportiSceltiSvuotaLArchivioDiLavoro()
        {
            using (Cassa cassa = new Cassa())
            {
                // Switches on the department, payment and receipt-type reports for the closing;
                // the expected order below puts them before the CHIUSURA GIORNALIERA heading.
                File.WriteAllText(Path.Combine(cassa.Cartella, "TransactionCfg.cfg"),
                    "StampaStatRepartiInChiusura=True\nStampaStatPagamentiInChiusura=True\nStampaStatSuddivisioneIncassiInChiusura=True\n");
                // One PANE and one ACQUA, 2.50 + 0.80 = 3.30, all in cash, which is what the
                // closing totals below repeat.
                cassa.Premi("100 TslMult SCAN:8000000000011 TslContanti");
                cassa.Premi("01 TslMemoria");

                InOrdine(cassa.Giornale, "SCONTRINO N. 0001-0001|ALIMENTARI|PAGAMENTI INCASSATI|INCASSI PER TIPO SCONTRINO|CHIUSURA GIORNALIERA N. 1|" +
                    "IVA 10%                             2,50|IVA 22%                             0,80|TOTALE GIORNALIERO                  3,30|CONTANTI                            3,30");
                // With this configuration, the closing must not print the RIEPILOGO INCASSI
                // report.
                Assert.DoesNotContain("RIEPILOGO INCASSI", cassa.Giornale);
                // After the closing, dcwork.xml no longer exists and the SC*.xml sales file holds
                // the closing marker. GetFiles(...)[0] throws if no such file was written.
                Assert.False(File.Exists(Path.Combine(cassa.Cartella, "Vendite", "dcwork.xml")));
                Assert.Contains("AzzeramentoFPU", File.ReadAllText(Directory.GetFiles(Path.Combine(cassa.Cartella, "Vendite"), "SC*.xml")[0]));
            }
        }

        [Fact]
        public void MemoriaFiscaleSommaGliImportiStampati()
        {
            using (Cassa cassa = new Cassa())
            {
                // 1,234 PANE a 2,50 = 3,085, stampato 3,09
                ArchiviCassa.Sql("UPDATE Articoli SET NumeroDecimali = 3 WHERE CodiceArticolo = '100'");
                // With three decimals set above, 1234 TslQta is read as 1.234 pieces, as the
                // printed line below shows.
                cassa.Premi("1234 TslQta 100 TslMult TslContanti");

                Assert.Contains("1.234 x PANE 10%                    3,09\n----------------------------------------\n" +
                    "TOTALE EURO                         3,09\nCONTANTI                            3,09", cassa.Giornale);
                // The fiscal memory stores the printed, rounded 3.09 rather than 3.085. It is
                // stored as the grand total, as the 10% rate entry and as the cash entry, with one
                // cash use.
                string memoria = File.ReadAllText(Path.Combine(cassa.Cartella, "FPU_memoria.xml"));
                Assert.Contains("<GranTotale>3.09</GranTotale>", memoria);
                Assert.Contains("<Voce Nome=\"10\" Quantita=\"0\" Importo=\"3.09\" />", memoria);
                Assert.Contains("<Voce Nome=\"CONTANTI\" Quantita=\"1\" Importo=\"3.09\" />", memoria);
            }
        }

        [Fact]
        public void AzzeramentoStatisticheConLaSuaTraccia()
        {
            using (Cassa cassa = new Cassa())
            {
                // One PANE at 2.50 gives the statistics something to reset.
                cassa.Premi("100 TslMult TslContanti");
                // In one key string, code 99 resets the statistics and code 03 prints the article
                // statistics again.
                string uscita = cassa.Premi("99 TslMemoria 03 TslMemoria");

                InOrdine(cassa.Giornale, "x PANE|STATISTICHE AZZERATE|STATISTICHE ARTICOLI");
                // Only the text after the last STATISTICHE ARTICOLI heading is checked, so PANE
                // lines printed before the reset do not count.
                Assert.DoesNotContain("PANE", cassa.Giornale.Substring(cassa.Giornale.LastIndexOf("STATISTICHE ARTICOLI")));
                Assert.Contains("[DPL CASSIERE 1] Operazione terminata", uscita);
                // The reset is also recorded in the work archive as an AzzeramentoStatECR entry.
                Assert.Contains("AzzeramentoStatECR", File.ReadAllText(Path.Combine(cassa.Cartella, "Vendite", "dcwork.xml")));
            }
        }

        [Fact]
        public void RapportoRifiutatoSconosciutoOFallito()
        {
            using (Cassa cassa = new Cassa())
            {
                // a scontrino in corso il rapporto è rifiutato; subito dopo lo scontrino un codice sconosciuto
                // non stampa nulla e il rapporto si stampa
                string uscita = cassa.Premi("100 TslMult 04 TslMemoria TslClear TslContanti 42 TslMemoria 04 TslMemoria");
                Assert.Contains("[DPL CASSIERE 1] Scontrino in corso", uscita);
                InOrdine(cassa.Giornale, "TOTALE EURO                         2,50|DOCUMENTO NON FISCALE|PANE|PEZZI: 1");
                // Splitting on the heading gives two pieces only when it occurs exactly once, so
                // the unknown code 42 printed no non-fiscal document of its own.
                Assert.Equal(2, cassa.Giornale.Split(new[] { "DOCUMENTO NON FISCALE" }, System.StringSplitOptions.None).Length);

                // archivio di lavoro illeggibile: lo scontrino non vi si salva e l'errore va nel log; il rapporto
                // in chiusura fallisce e la chiusura non si fa
                File.WriteAllText(Path.Combine(cassa.Cartella, "TransactionCfg.cfg"), "StampaStatRepartiInChiusura=True\n");
                // Text that is not XML in dcwork.xml makes saving the next receipt fail and makes
                // the closing report fail too.
                File.WriteAllText(Path.Combine(cassa.Cartella, "Vendite", "dcwork.xml"), "rotto");
                uscita = cassa.Premi("100 TslMult TslContanti 01 TslMemoria");
                Assert.Contains("Scontrino non salvato in dcwork.xml", Log(cassa));
                Assert.Contains("[DPL CASSIERE 1] Errore della periferica", uscita);
                // The failed report stops the closing, so dcwork.xml is kept rather than removed
                // as in the closing test.
                Assert.DoesNotContain("CHIUSURA GIORNALIERA", cassa.Giornale);
                Assert.True(File.Exists(Path.Combine(cassa.Cartella, "Vendite", "dcwork.xml")));
            }
        }

        /// <summary>Il log degli errori della cassa (ERR_aaaammgg.log).</summary>
        static string Log(Cassa cassa)
        {
            // Joins every ERR_*.log in the register's folder in the order GetFiles returns them.
            // With no log file the result is empty, and any Contains check on it fails.
            return string.Concat(Directory.GetFiles(cassa.Cartella, "ERR_*.log").Select(File.ReadAllText));
        }

        [Fact]
        public void RecuperoCreditiNonRegistratoMostraLErrore()
        {
            using (Cassa cassa = new Cassa())
            {
                // l'archivio non accetta il movimento di credito: la ricevuta è stampata e l'errore mostrato
                ArchiviCassa.Sql("ALTER TABLE MovimentiCredito RENAME TO MovimentiCreditoAltrove");
                try
                {
                    string uscita = cassa.Premi("TslRecuperoCrediti 100 TslImpPrezzo TslContanti");
                    Assert.Contains("RICEVUTA DI AVVENUTO PAGAMENTO", cassa.Giornale);
                    Assert.Contains("[DPL CASSIERE 1] Impossibile scrivere nel database", uscita);
                }
                finally
                {
                    // Runs in finally so the shared archive gets MovimentiCredito back even when
                    // an assertion above fails.
                    ArchiviCassa.Sql("ALTER TABLE MovimentiCreditoAltrove RENAME TO MovimentiCredito");
                }
            }
        }

        [Fact]
        public void ArchivioDeiTavoliNonCreatoLaCassaVendeLoStesso()
        {
            using (Cassa cassa = new Cassa())
            {
                // al posto del file appoWork.db c'è una cartella: la cassa lo scrive nel log e vende
                File.Copy(vrdbInterface.InterfacciaDB.PathDb(), Path.Combine(cassa.Cartella, "archivi.db"));
                Directory.CreateDirectory(Path.Combine(cassa.Cartella, "appoWork.db"));
                File.WriteAllText(Path.Combine(cassa.Cartella, "Esempio.exe.config"),
                    "<configuration><appSettings><add key=\"PercorsoDB\" value=\"archivi.db\" /></appSettings></configuration>");
                cassa.Premi("100 TslMult TslContanti");

                // A single PANE; the printed total of 2,50 shows the sale went through even though
                // creating appoWork.db failed and was logged.
                Assert.Contains("TOTALE EURO                         2,50", cassa.Giornale);
                Assert.Contains("appoWorkDB.CreaDB", Log(cassa));
            }
        }
    }
}
