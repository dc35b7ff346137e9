/*
 * Drives whole sales through Cassa.Esegui using key names, scans and text entries. Each test then
 * checks the cashier display and buzzer lines that Esegui returns, the receipt text in Giornale,
 * the XML sale file under Vendite and rows in the database. Each test opens a Cassa through Apri,
 * which first writes the rows in DatiAmministratore, and disposes it when its using block ends.
 * Tasti turns typed numbers into digit keys, and Cassiere keeps only the cashier display and
 * buzzer lines. The login tests instead run the example program in a separate AppDomain, whose
 * console reader uses reflection on its first read to switch off automatic login and force a
 * logout.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Mono.Data.Sqlite;
using StruttureDati;
using VisualRetail.DriverPeriferiche;
using vrdbInterface;
using Xunit;

namespace SaleEngineLibrary.Tests
{
    /// <summary>
    /// Le vendite fatte alla cassa come le fa un cassiere, attraverso l'esempio, sul database del
    /// caricatore archivi più i dati che inserisce l'amministratore (operatori, forme di pagamento,
    /// vuoti, varianti, modificatori, carte prepagate, giacenze, articoli a peso e a prezzo).
    /// </summary>
    [Collection("Database")]
    public class VenditaTests
    {
        /// <summary>
        /// Several statements in one string, run by a single ExecuteNonQuery. Operators, tender,
        /// empties, variants, modifiers and the prepaid card use INSERT OR REPLACE, so a row with
        /// the same key is overwritten; articles, prices and EAN codes use plain INSERT. Article
        /// 100 gets stock 50, which the tests expect to become 48 after two units or to stay 50
        /// after a cancelled receipt. EAN 8000000001040 starts at 5 and the scanner test expects 4.
        /// </summary>
        const string DatiAmministratore =
            "INSERT OR REPLACE INTO Operatori (Codice, Descrizione, PWD, Livello, Attivo) VALUES ('7', 'MARIO', '1234', 1, 1), ('1', 'CASSIERE', '1', 99, 1);" +
            "INSERT OR REPLACE INTO Tender (CodiceTender, AlfaTender, Tipologia) VALUES ('2', 'BANCOMAT', 8);" +
            "INSERT OR REPLACE INTO Vuoti VALUES ('101', 'V1', 'VUOTO BOTTIGLIA', 0.10);" +
            "INSERT OR REPLACE INTO VariantiArticoli VALUES ('51', 'SENZA SALE', 0), ('52', 'INTEGRALE', 0.30);" +
            "INSERT OR REPLACE INTO Modificatori VALUES ('1', 'SCONTO SOCI', 1, '-', 10), ('2', 'SERVIZIO', 3, '+', 1.00);" +
            "INSERT OR REPLACE INTO CartePrepagate VALUES ('9990001', 'ROSSI', 'ANNA', 20.00);" +
            "UPDATE Articoli SET GestisciQta = 1, QtaInMagazino = 50, SottoScorta = 5 WHERE CodiceArticolo = '100';" +
            "INSERT INTO Articoli (CodiceArticolo, AlfaArticolo, CodiceReparto, UnitaMisura, Tipologia, GestisciQta, GestisciVarianti, QtaInMagazino, SottoScorta) VALUES " +
            "('103', 'PROSCIUTTO', '1', 'Kg', 2, 0, 0, 0, 0), ('104', 'MAGLIA', '1', 'Pz', 0, 1, 1, 0, 0), ('1050000', 'OLIO SFUSO', '1', 'Pz', 5, 0, 0, 0, 0);" +
            "INSERT INTO PrezziDiVendita VALUES ('103', 1, 20.00, 1), ('104', 1, 15.00, 1), ('1050000', 1, 1.00, 1);" +
            "INSERT INTO CodiciEAN (CodiceEAN, CodiceArticolo, AlfaEAN, QtaInMagazino) VALUES ('210200', '102', 'FORMAGGIO PESO', 0), " +
            "('210300', '103', 'PROSCIUTTO', 0), ('8000000001040', '104', 'MAGLIA ROSSA', 5), ('8000000001057', '104', 'MAGLIA BLU', 3);";

        /// <summary>
        /// Builds the register first and only then writes the administrator rows, through a
        /// separate connection to the file named by InterfacciaDB.PathDb, so the rows are present
        /// before the first key. That connection is closed before returning; the caller owns the
        /// Cassa and disposes it.
        /// </summary>
        static Cassa Apri()
        {
            Cassa cassa = new Cassa();
            using (SqliteConnection conn = new SqliteConnection("Data Source=" + InterfacciaDB.PathDb()))
            {
                conn.Open();
                new SqliteCommand(DatiAmministratore, conn).ExecuteNonQuery();
            }
            return cassa;
        }

        /// <summary>Le righe dei display del cassiere e del cicalino.</summary>
        static string Cassiere(string uscita)
        {
            // Splits on newline, keeps the lines with the cashier display or buzzer prefix, trims
            // trailing spaces and rejoins with newline, so StartsWith and EndsWith compare exact
            // sequences of messages.
            return string.Join("\n", uscita.Split('\n').Where(r => r.StartsWith("[DPL CASSIERE") || r.StartsWith("[CICALINO]")).Select(r => r.TrimEnd()));
        }

        /// <summary>Tasti come li batte il cassiere: un numero diventa i tasti delle sue cifre.</summary>
        static string[] Tasti(params string[] t)
        {
            // An argument made only of digits expands to one TslCifra_ key per digit, for example
            // "350" becomes TslCifra_3, TslCifra_5, TslCifra_0; anything else, such as TslMult or
            // SCAN: and TXT: entries, passes unchanged. An empty string counts as all digits and
            // yields no keys.
            return t.SelectMany(x => x.All(char.IsDigit) ? x.Select(c => "TslCifra_" + c) : new[] { x }).ToArray();
        }

        /// <summary>
        /// 350 then TslImpPrezzo sells the LIBERO line at 3,50, and 1000 before TslContanti tenders
        /// 10,00. The receipt adds 2,50 + 2,50 + 3,50 + 0,80 + 0,10 = 9,40, so the change is 10,00
        /// − 9,40 = 0,60. The two PANE lines take article 100 from 50 to 48.
        /// </summary>
        [Fact]
        public void AvvioVenditaPerCodiceEContantiConResto()
        {
            using (Cassa cassa = Apri())
            {
                string uscita = cassa.Esegui(Tasti("100", "TslMult", "TslMult", "350", "TslImpPrezzo", "0", "TslMult",
                    "99", "TslMult", "TslQta", "TslClear", "101", "TslMult", "1000", "TslImpPrezzo", "TslContanti"));

                Assert.Contains("[DPL CASSIERE 1] Attivo in cassa", uscita);          // login automatico
                Assert.Contains("[DPL CASSIERE 1] Codice PLU errato", uscita);
                Assert.Contains("[DPL CASSIERE 1] Dato non valido", uscita);          // quantità vuota: Clear ne esce
                Assert.Contains("[DPL CASSIERE 2]          Resto: 0.60", uscita);
                Assert.Contains("PANE 10%                            2,50\nPANE 10%                            2,50\n" +
                    "LIBERO 22%                          3,50\nACQUA 22%                           0,80\nVUOTO BOTTIGLIA 22%                 0,10\n" +
                    "----------------------------------------\nTOTALE EURO                         9,40\n" +
                    "CONTANTI                           10,00\nRESTO                               0,60", cassa.Giornale);
                // Exactly one SC*.xml file is expected in Vendite; Single throws when there are
                // none or several.
                Assert.Contains("<DescrizioneArticolo>LIBERO</DescrizioneArticolo>", File.ReadAllText(Directory.GetFiles(Path.Combine(cassa.Cartella, "Vendite"), "SC*.xml").Single()));
                Assert.Equal(new[] { "48" }, CaricaArchiviTests.Righe("SELECT QtaInMagazino FROM Articoli WHERE CodiceArticolo = '100'"));
            }
        }

        /// <summary>
        /// Keys are passed as they stand here, so the digit 2 is written as TslCifra_2. A quantity
        /// of 2 before the same scanned code is refused twice, once in sale mode and once in return
        /// mode, and leaves no receipt line. The final TslCifra_2 then TslContanti pays with tender
        /// 2, the BANCOMAT row from DatiAmministratore, as CodicePagamento confirms. Scanning EAN
        /// 8000000001040 takes one unit from that EAN's own stock, 5 to 4.
        /// </summary>
        [Fact]
        public void VenditaDaScannerPagataColBancomat()
        {
            using (Cassa cassa = Apri())
            {
                string uscita = cassa.Esegui("TslCifra_2", "TslQta", "SCAN:2102000125009", "TslClear",
                    "SCAN:8001234567890", "SCAN:2102000125009", "SCAN:2103000015009", "SCAN:105000000250",
                    "SCAN:8000000001040", "SCAN:8000000000011", "SCAN:123", "TslClear",
                    "TslReso", "TslCifra_2", "TslQta", "SCAN:2102000125009", "TslClear", "TslCifra_2", "TslContanti");

                Assert.Contains("[DPL CASSIERE 1] VUOTO BOTTIGLIA", uscita);
                // articolo a prezzo con quantità: vendita e reso rifiutati, nessuna riga nello scontrino
                Assert.Equal(2, uscita.Split('\n').Count(r => r.StartsWith("[DPL CASSIERE 1] Ammessa una sola unit")));
                Assert.Contains("SCONTRINO FISCALE\nPANE 10%                            2,50\nFORMAGGIO PESO 10%                 12,50\n" +
                    "1.5 x PROSCIUTTO 10%               30,00\nOLIO SFUSO 10%                      2,50\nMAGLIA 10%                         15,00\n" +
                    "ACQUA 22%                           0,80\nVUOTO BOTTIGLIA 22%                 0,10\n" +
                    "----------------------------------------\nTOTALE EURO                        63,40\nBANCOMAT                           63,40", cassa.Giornale);
                Assert.Contains("<CodicePagamento>2</CodicePagamento>", File.ReadAllText(Directory.GetFiles(Path.Combine(cassa.Cartella, "Vendite"), "SC*.xml").Single()));
                Assert.Equal(new[] { "4" }, CaricaArchiviTests.Righe("SELECT QtaInMagazino FROM CodiciEAN WHERE CodiceEAN = '8000000001040'"));
            }
        }

        /// <summary>
        /// 10 with TslImpSconto takes 10% off PANE, 2,50 to 2,25. The 4,80 BEVANDE line equals the
        /// keyed 4,50 plus the 0,30 of variant 52, while variant 51 adds nothing. The lines sum to
        /// 7,50 + 1,99 + 0,10 + 2,25 + 2,50 + 4,80 = 19,14, which the prepaid card pays, so its
        /// 20,00 becomes 0,86 on the receipt and in CartePrepagate.
        /// </summary>
        [Fact]
        public void RepartoTastiPrimaDellaVenditaVariantiECartaPrepagata()
        {
            using (Cassa cassa = Apri())
            {
                string uscita = cassa.Esegui(Tasti("3", "TslQta", "100", "TslMult", "199", "TslImpPrezzo", "101", "TslMult",
                    "10", "TslImpSconto", "100", "TslMult", "TslvScansionePLU", "100", "TslMult", "450", "TslImpPrezzo", "2", "TslPayMax",
                    "51", "TslPlu", "52", "TslPlu", "TXT:vliberaBEN COTTO", "TslCorrezione", "51", "TslPlu", "TslClear", "SCAN:PREPAY9990001"));

                Assert.Contains("[DPL CASSIERE 1] 3 X", uscita);
                Assert.Contains("[DPL CASSIERE 2]                10.0%", uscita);
                Assert.Contains("[DPL CASSIERE 1] Operazione non abilitata", uscita);     // la correzione di una variante non si fa
                Assert.Contains("  3 x PANE 10%                      7,50\nACQUA 22%                           1,99\nVUOTO BOTTIGLIA 22%                 0,10\n" +
                    "PANE 10%                            2,25\nPANE 10%                            2,50\n*BEVANDE 22%                        4,80\n" +
                    "SENZA SALE, INTEGRALE, BEN COTTO\n" +
                    "****************************************\n        CARTA PREPAGATA: 9990001        \n          VALORE RESIDUO: 0.86          \n", cassa.Giornale);
                Assert.Contains("CARTA PREPAGATA                    19,14", cassa.Giornale);
                Assert.Equal(new[] { "0.86" }, CaricaArchiviTests.Righe("SELECT round(Saldo, 2) FROM CartePrepagate WHERE Barcode = '9990001'"));
            }
        }

        /// <summary>
        /// 100 with Tsl_sconto_A is a 1,00 discount on a 0,90 subtotal and is refused. After that,
        /// 10% off gives −0,09, 50 with Tsl_maggiorazione_A adds 0,50, 5% adds 0,06 and modifiers 1
        /// and 2 add −0,13 and 1,00. That makes 0,90 − 0,09 + 0,50 + 0,06 − 0,13 + 1,00 = 2,24.
        /// 5,00 on tender 2 is refused, 1,00 on tender 2 is accepted, and TslContanti pays the
        /// remaining 1,24.
        /// </summary>
        [Fact]
        public void CorrezioneResoSubtotaleScontiMaggiorazioniEModificatori()
        {
            using (Cassa cassa = Apri())
            {
                string uscita = cassa.Esegui(Tasti("100", "TslMult", "101", "TslMult", "100", "TslMult", "TslCorrezione", "100", "TslMult",
                    "TslReso", "100", "TslMult", "TslVisObiettivo", "100", "Tsl_sconto_A", "10", "Tsl_sconto_B", "50", "Tsl_maggiorazione_A",
                    "5", "Tsl_maggiorazione_B", "1", "TslvImpostaModificatore", "2", "TslvImpostaModificatore", "TslVisObiettivo",
                    "500", "TslImpPrezzo", "2", "TslContanti", "100", "TslImpPrezzo", "2", "TslContanti", "TslContanti"));

                Assert.Contains("[DPL CASSIERE 1] [CORR]PANE", uscita);
                Assert.Contains("[DPL CASSIERE 1] SUBTOT.:\n[DPL CASSIERE 2]               € 0.90", uscita);
                Assert.Contains("[DPL CASSIERE 1] Sconto oltre il subtotale", uscita);    // sconto A di 1,00 su 0,90
                Assert.Contains("[DPL CASSIERE 1] Importo superiore al dovuto", uscita);  // il bancomat non dà resto
                Assert.Contains("PANE 10%                            2,50\nACQUA 22%                           0,80\nVUOTO BOTTIGLIA 22%                 0,10\n" +
                    "RESO PANE 10%                      -2,50\nSconto: 10.0%                      -0,09\nMaggiorazione                       0,50\n" +
                    "Maggiorazione: 5.00%                0,06\nSCONTO SOCI                        -0,13\nSERVIZIO                            1,00\n" +
                    "----------------------------------------\nTOTALE EURO                         2,24\nBANCOMAT                            1,00\n" +
                    "CONTANTI                            1,24\n", cassa.Giornale);
            }
        }

        /// <summary>
        /// Two waters with their empties, one returned, paid cash; then a second receipt with PANE
        /// alone in the same journal.
        /// </summary>
        [Fact]
        public void ResoDiUnArticoloColVuotoPoiVenditaNuova()
        {
            using (Cassa cassa = Apri())
            {
                cassa.Esegui(Tasti("101", "TslMult", "101", "TslMult", "TslReso", "101", "TslMult", "TslContanti", "100", "TslMult", "TslContanti"));

                // il vuoto del reso all'aliquota del suo articolo
                Assert.Contains("RESO ACQUA 22%                     -0,80\nVUOTO BOTTIGLIA 22%", cassa.Giornale);
                // il totale è la somma delle righe stampate e la cassa incassa quello, in una sola riga
                string[] righe = cassa.Giornale.Split('\n');
                // totale indexes the total line; the dashed line sits right above it.
                int totale = Array.FindIndex(righe, r => r.StartsWith("TOTALE EURO"));
                // Skips the first two journal lines and takes indices 2 to totale − 2, stopping
                // before the dashed line. Each amount is the text after the last space, parsed
                // with Italian culture so 0,80 reads as 0.80 and a leading minus counts.
                decimal somma = righe.Skip(2).Take(totale - 3).Sum(r => decimal.Parse(r.Substring(r.LastIndexOf(' ') + 1), new System.Globalization.CultureInfo("it-IT")));
                Assert.Equal(1.10m, somma);
                // The printed lines, the total and the single CONTANTI line must all agree on
                // 1,10.
                Assert.Equal("TOTALE EURO                         1,10", righe[totale]);
                Assert.Equal("CONTANTI                            1,10", righe[totale + 1]);
                // The line right after the one payment line is the receipt number, so no second
                // payment line comes between them.
                Assert.Contains("SCONTRINO N.", righe[totale + 2]);
                Assert.Contains("SCONTRINO FISCALE\nPANE 10%                            2,50\n----------------------------------------\n" +
                    "TOTALE EURO                         2,50", cassa.Giornale);
            }
        }

        /// <summary>
        /// The sale is cancelled and nothing later completes another, so the journal stays empty
        /// and article 100 stays at 50. The scan after the unknown prepaid card is discarded
        /// because the scanner reports itself blocked.
        /// </summary>
        [Fact]
        public void AnnulloScaricoLiberoECartaSconosciuta()
        {
            using (Cassa cassa = Apri())
            {
                string uscita = cassa.Esegui(Tasti("100", "TslMult", "TslAnnullaScontrino", "100", "TslMult", "TslvScaricoLibero",
                    "SCAN:PREPAY12345", "SCAN:8001234567890"));

                Assert.Contains("[DPL CASSIERE 1] Scontrino annullato", uscita);
                Assert.Contains("[DPL CASSIERE 1] Dato non valido", uscita);
                Assert.Contains("[SCANNER] bloccato, lettura scartata: 8001234567890", uscita);
                Assert.Equal(string.Empty, cassa.Giornale);
                Assert.Equal(new[] { "50" }, CaricaArchiviTests.Righe("SELECT QtaInMagazino FROM Articoli WHERE CodiceArticolo = '100'"));
            }
        }

        /// <summary>
        /// SCAN:7 while the automatic operator is logged in is refused with a beep, and SCAN:1,
        /// that operator's own badge, ends the shift. PANE is then refused with Errore generico.
        /// SCAN:7 logs in MARIO, the sale is paid cash, and SCAN:7 again ends his shift.
        /// TslForzaLogout with nobody logged in is refused with a beep.
        /// </summary>
        [Fact]
        public void LoginELogoutColBadgeDellOperatore()
        {
            using (Cassa cassa = Apri())
            {
                string uscita = cassa.Esegui(Tasti("SCAN:7", "TslClear", "SCAN:1", "100", "TslMult", "TslClear", "SCAN:7", "100", "TslMult",
                    "TslContanti", "SCAN:7", "TslForzaLogout"));

                string cassiere = Cassiere(uscita);
                Assert.StartsWith("[DPL CASSIERE 1] Attivo in cassa\n[DPL CASSIERE 1] Inserire articolo\n" +
                    "[DPL CASSIERE 1] Operazione non consentita\n[CICALINO] beep di errore\n[DPL CASSIERE 1] Inserire articolo\n" +
                    "[DPL CASSIERE 1] Turno terminato\n", cassiere);                       // badge di un altro operatore, poi logout
                Assert.Contains("[DPL CASSIERE 1] Errore generico", cassiere);             // vendita senza operatore
                Assert.Contains("[DPL CASSIERE 1] Attivo in cassa:\n[DPL CASSIERE 2] MARIO", cassiere);
                Assert.Contains("PANE 10%                            2,50", cassa.Giornale);
                Assert.EndsWith("[DPL CASSIERE 1] Turno terminato\n[DPL CASSIERE 1] Operazione non consentita\n[CICALINO] beep di errore", cassiere);
            }
        }

        /// <summary>
        /// Senza licenza GestioneOperatori il login automatico è forzato: login e logout con codice e
        /// password si provano da dietro quel controllo. L'esempio gira in un dominio con la cartella
        /// della cassa; prima del primo tasto si spegne LoginAutomatico e si chiama ForzaLogOut.
        /// </summary>
        [Fact]
        public void LoginELogoutConCodiceEPasswordDaDietroIlControllo()
        {
            // Code 7 and password 1234 log in MARIO, and a cash PANE sale follows. 9999 at logout
            // is refused, TslClear leaves it, 1234 logs out, and the last PANE is refused. The
            // first Turno terminato comes from the forced logout before any key.
            using (Cassa cassa = Apri())
            {
                string cassiere = Cassiere(DietroIlControllo(cassa, "7", "TslOperatore", "1234", "TslOperatore", "100", "TslMult", "TslContanti",
                    "TslOperatore", "9999", "TslOperatore", "TslClear", "TslOperatore", "1234", "TslOperatore", "100", "TslMult"));
                Assert.StartsWith("[DPL CASSIERE 1] Attivo in cassa\n[DPL CASSIERE 1] Inserire articolo\n[DPL CASSIERE 1] Turno terminato\n", cassiere);   // logout forzato
                Assert.Contains("[DPL CASSIERE 1] Attivo in cassa:\n[DPL CASSIERE 2] MARIO", cassiere);
                Assert.Contains("[DPL CASSIERE 1] Dato non valido", cassiere);                                // password errata al logout
                // logout con la password giusta dopo quella errata, poi la vendita senza operatore è rifiutata
                Assert.True(cassiere.IndexOf("Dato non valido") < cassiere.LastIndexOf("Turno terminato")
                    && cassiere.LastIndexOf("Turno terminato") < cassiere.LastIndexOf("Errore generico"), cassiere);
                Assert.Contains("PANE 10%                            2,50", cassa.Giornale);
            }
        }

        /// <summary>
        /// Una password errata al logout non cambia quella dell'operatore attivo: il suo badge chiude poi il turno.
        /// </summary>
        [Fact]
        public void LogoutColBadgeDopoUnaPasswordErrata()
        {
            // Login with 7 and 1234, a refused 9999 at logout, TslClear, then the badge ends the
            // shift.
            using (Cassa cassa = Apri())
            {
                string uscita = Cassiere(DietroIlControllo(cassa, "7", "TslOperatore", "1234", "TslOperatore", "TslOperatore", "9999", "TslOperatore", "TslClear", "SCAN:7"));
                Assert.True(uscita.IndexOf("Dato non valido") >= 0 && uscita.IndexOf("Dato non valido") < uscita.LastIndexOf("Turno terminato"), uscita);
            }
        }

        /// <summary>
        /// Esegue l'esempio in un dominio con la cartella della cassa, coi tasti da dietro il controllo
        /// della licenza, e restituisce quanto ha mostrato.
        /// </summary>
        static string DietroIlControllo(Cassa cassa, params string[] tasti)
        {
            // ApplicationBase and the configuration file point at the register's folder, so
            // Esempio.exe resolves its assemblies and settings there.
            AppDomain dominio = AppDomain.CreateDomain("cassa", null, new AppDomainSetup
            {
                ApplicationBase = cassa.Cartella,
                ConfigurationFile = Path.Combine(cassa.Cartella, "Esempio.exe.config")
            });
            try
            {
                // The keys must be stored before DoCallBack, because the reader's field
                // initializer reads them from this domain slot.
                dominio.SetData("tasti", Tasti(tasti));
                // Runs Collega inside the new domain, so Console.In and Console.Out are replaced
                // there and not in the test's domain.
                dominio.DoCallBack(TastiDietroIlControllo.Collega);
                // The example stops only when the reader throws after the last key; a normal
                // return or any other exception fails the assertion.
                Assert.Throws<EndOfStreamException>(() => dominio.ExecuteAssembly(Path.Combine(cassa.Cartella, "Esempio.exe")));
                // Reads back the output that the reader stored in the domain just before throwing.
                return (string)dominio.GetData("uscita");
            }
            finally
            {
                // Unloading discards the domain and its console redirection even when an assertion
                // fails.
                AppDomain.Unload(dominio);
            }
        }

        /// <summary>
        /// Input della console dell'esempio: al primo tasto porta il motore dietro il controllo della
        /// licenza, a fine tasti lascia l'output nel dominio e termina con EndOfStreamException
        /// (l'esempio a fine input chiuderebbe il processo).
        /// </summary>
        class TastiDietroIlControllo : TextReader
        {
            /// <summary>
            /// Built inside the new domain by Collega, so GetData sees the keys stored there; an
            /// empty slot would make the Queue constructor throw.
            /// </summary>
            readonly Queue<string> _tasti = new Queue<string>((string[])AppDomain.CurrentDomain.GetData("tasti"));
            /// <summary>
            /// Collects everything the example writes once Collega installs it as Console.Out.
            /// </summary>
            readonly StringWriter _uscita = new StringWriter();
            /// <summary>
            /// Ensures the reflection step runs on the first ReadLine only.
            /// </summary>
            bool _primo = true;

            public static void Collega()
            {
                TastiDietroIlControllo t = new TastiDietroIlControllo();
                Console.SetOut(t._uscita);
                Console.SetIn(t);
            }

            /// <summary>
            /// Each call hands the example one key line.
            /// </summary>
            public override string ReadLine()
            {
                if (_primo)
                {
                    _primo = false;
                    BindingFlags privato = BindingFlags.NonPublic | BindingFlags.Instance;
                    // Reaches the running register through the static _attivo of StratoFisico, its
                    // touchscreen input, and the Target of that panel's private ReceiveData
                    // delegate, used as the TransactionActivity whose _tcfg and ForzaLogOut
                    // follow.
                    object sf = typeof(StratoFisico).GetField("_attivo", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
                    object cassa = ((Delegate)typeof(VisualRetail.DriverPeriferiche.TOUCH.PannelloTouch).GetField("ReceiveData", privato)
                        .GetValue(((StratoFisico)sf).Input.Touchscreen)).Target;
                    ((TransactionCfg)typeof(TransactionActivity).GetField("_tcfg", privato).GetValue(cassa)).LoginAutomatico = false;
                    // LoginAutomatico is switched off before ForzaLogOut is invoked, and the tests
                    // expect Turno terminato as the third cashier line.
                    typeof(TransactionActivity).GetMethod("ForzaLogOut", privato).Invoke(cassa, null);
                }
                if (_tasti.Count > 0)
                    return _tasti.Dequeue();
                // The output is stored before throwing, because the exception ends ExecuteAssembly
                // and no later call reaches the reader.
                AppDomain.CurrentDomain.SetData("uscita", _uscita.ToString());
                throw new EndOfStreamException();
            }
        }

        /// <summary>
        /// Points Mono's emulated registry at a new temporary folder holding a string value named
        /// Key, under LocalMachine software vovex config, which the register cannot decrypt. The
        /// expected result is the periodic verification message on touch bar 6, while selling PANE
        /// still works.
        /// </summary>
        [Fact]
        public void VerificaPeriodicaScadutaSeLaChiaveDiRegistroNonSiDecifra()
        {
            string registro = Path.Combine(Path.GetTempPath(), "registro_" + Guid.NewGuid().ToString("N"));
            string valori = Path.Combine(registro, "LocalMachine", "software", "vovex", "config");
            Directory.CreateDirectory(valori);
            File.WriteAllText(Path.Combine(valori, "values.xml"), "<values><value name=\"Key\" type=\"string\">x</value></values>");
            // The variable applies to the whole process, so the finally block clears it and
            // deletes the folder even if an assertion fails.
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", registro);
            try
            {
                using (Cassa cassa = Apri())
                {
                    string uscita = cassa.Esegui(Tasti("100", "TslMult"));

                    Assert.Contains("[TOUCH] BAR 6: Verificazione periodica|0|Verificazione periodica!!!", uscita);
                    Assert.Contains("[DPL CASSIERE 1] PANE", uscita);
                }
            }
            finally
            {
                Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", null);
                Directory.Delete(registro, true);
            }
        }

        /// <summary>
        /// Each correction is TslCorrezione followed by the same quantity, price and code that made
        /// the line. Both lines vanish with no error beep, and only MAGLIA at 15,00 reaches the
        /// receipt. Article 104 has stock 0 with stock tracking on, yet selling it by its main code
        /// is accepted.
        /// </summary>
        [Fact]
        public void CorrezioneDiArticoliAPrezzoImpostatoEVenditaSulCodiceDiUnArticoloConVarianti()
        {
            using (Cassa cassa = Apri())
            {
                string uscita = cassa.Esegui(Tasti("3", "TslQta", "199", "TslImpPrezzo", "100", "TslMult", "350", "TslImpPrezzo", "0", "TslMult",
                    "TslCorrezione", "3", "TslQta", "199", "TslImpPrezzo", "100", "TslMult", "TslCorrezione", "350", "TslImpPrezzo", "0", "TslMult",
                    "104", "TslMult", "TslContanti"));

                // le correzioni tolgono le due righe senza errori; la maglia senza giacenza sul codice principale si vende
                Assert.DoesNotContain("beep di errore", uscita);
                Assert.Contains("SCONTRINO FISCALE\nMAGLIA 10%                         15,00\n----------------------------------------\n" +
                    "TOTALE EURO                        15,00", cassa.Giornale);
            }
        }

        [Fact]
        public void CartaPrepagataAdArticoliDopoUnPagamentoRifiutato()
        {
            using (Cassa cassa = Apri())
            {
                // Card 9990002 has balance 0 and a link row to article 100, written after Apri
                // through ArchiviCassa.Sql.
                ArchiviCassa.Sql("INSERT INTO CartePrepagate VALUES ('9990002', 'BIANCHI', 'LUCA', 0);" +
                    "INSERT INTO LinkCartePrepagate_Articoli VALUES ('9990002', '100', 1, 3)");
                // Three PANE with 15 and TslImpSconto come to 7,50 − 15% = 6,375, printed as 6,38.
                // The return of 4 PANE is refused with Subtotale negativo, and the card payment
                // that succeeds at the end covers the whole 6,38, with no return line on the
                // receipt.
                string uscita = cassa.Esegui(Tasti("3", "TslQta", "15", "TslImpSconto", "100", "TslMult", "TslReso", "4", "TslQta", "100", "TslMult",
                    "SCAN:PREPAY9990002", "TslClear", "4", "TslQta", "100", "TslMult", "SCAN:PREPAY9990002"));

                Assert.Contains("[DPL CASSIERE 1] Subtotale negativo", uscita);
                // la carta copre per intero la riga di 3 pezzi scontata: il suo prezzo, non 3 x 2,13
                Assert.Contains("  3 x PANE 10%                      6,38\n", cassa.Giornale);
                Assert.Contains("TOTALE EURO                         6,38\nCARTA PREPAGATA                     6,38\n", cassa.Giornale);
            }
        }
    }
}
