/*
 * Runs restaurant flows at the till through key sequences: parking and recalling tables and beach
 * umbrellas, preliminary bills, bill splits, moving and merging tables, and production-centre
 * orders. Tests that create their own Cassa keep their table and umbrella files in that register's
 * folder. The tests on the shared CassaMaster.Avviata use tables 21 to 28 and leave none of them
 * parked at the end. Righe and Numero build the key arrays, and files named
 * S<sala>_T<number>.<state>.xml show what is parked.
 */
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

namespace SaleEngineLibrary.Tests
{
    /// <summary>
    /// Tavoli, preconto, divisione del conto e ombrelloni alla cassa, attraverso l'esempio.
    /// </summary>
    [Collection("Database")]
    public class RistoranteTests
    {
        /// <summary>
        /// 100 TslMult for PANE at 2.50, then the ACQUA barcode at 0.80: a 3.30 bill.
        /// </summary>
        private static readonly string[] PaneEAcqua = { "TslCifra_1", "TslCifra_0", "TslCifra_0", "TslMult", "SCAN:8000000000011" };

        /// <summary>
        /// Joins several key arrays into one, keeping their order.
        /// </summary>
        private static string[] Righe(params string[][] gruppi)
        {
            return gruppi.SelectMany(g => g).ToArray();
        }

        /// <summary>
        /// Turns each character of n into a digit key and ends with the given key. Example:
        /// Numero("12", "TslvPostazioneOmbrellone") gives TslCifra_1, TslCifra_2,
        /// TslvPostazioneOmbrellone.
        /// </summary>
        private static string[] Numero(string n, string tasto)
        {
            return n.Select(c => "TslCifra_" + c).Concat(new[] { tasto }).ToArray();
        }

        [Fact]
        public void TavoloParcheggiatoRichiamatoEPagato()
        {
            using (Cassa cassa = new Cassa())
            {
                // PANE and ACQUA are parked on table 5, and the output names sala 0 and table 5.
                string uscita = cassa.Esegui(Righe(PaneEAcqua, Numero("5", "TslGestTavolo")));
                Assert.Contains("SALA: 0 TAVOLO:5", uscita);
                string tavolo5 = Path.Combine(cassa.Cartella, "Tavoli", "S0_T5.occupato.xml");
                Assert.True(File.Exists(tavolo5));

                // richiamato, un'altra acqua e di nuovo sul tavolo; poi il tavolo 6 mentre il 5 è attivo
                uscita = cassa.Esegui(Righe(Numero("5", "TslGestTavolo"), new[] { "SCAN:8000000000011" }, Numero("5", "TslGestTavolo"), Numero("5", "TslGestTavolo"), Numero("6", "TslGestTavolo")));
                // Table 6 is refused while table 5 is active, and no file is written for it.
                Assert.Contains("[DPL CASSIERE 1] Tavolo già attivo", uscita);
                Assert.False(File.Exists(Path.Combine(cassa.Cartella, "Tavoli", "S0_T6.occupato.xml")));

                // Paid after recall: 2.50 + 0.80 + 0.80 = 4.10, the second ACQUA having been added
                // during the earlier recall. Paying removes the table file.
                cassa.Esegui(Righe(Numero("5", "TslGestTavolo"), new[] { "TslContanti" }));
                Assert.Contains("ACQUA 22%                           0,80\nACQUA 22%                           0,80\n", cassa.Giornale.Replace("\r", ""));
                Assert.Contains("TOTALE EURO                         4,10", cassa.Giornale);
                Assert.False(File.Exists(tavolo5));
            }
        }

        [Fact]
        public void PrecontoSulDocumentoNonFiscaleETavoloParcheggiato()
        {
            using (Cassa cassa = new Cassa())
            {
                // After parking, TslvSospendiScontrinoDopoPrecontoAttiva is pressed before table 5
                // is recalled, and TslStrum then prints the preliminary bill.
                cassa.Esegui(Righe(PaneEAcqua, Numero("5", "TslGestTavolo"), new[] { "TslvSospendiScontrinoDopoPrecontoAttiva" }, Numero("5", "TslGestTavolo"), new[] { "TslStrum" }));

                Assert.Contains("DOCUMENTO NON FISCALE", cassa.Giornale);
                Assert.Contains("Da pagare:                          3.30", cassa.Giornale);
                Assert.DoesNotContain("SCONTRINO FISCALE", cassa.Giornale);
                // The preliminary bill leaves table 5 stored as a preconto file.
                Assert.True(File.Exists(Path.Combine(cassa.Cartella, "Tavoli", "S0_T5.preconto.xml")));

                // Recall and cash print the fiscal receipt for 3.30 and remove the preconto file.
                cassa.Esegui(Righe(Numero("5", "TslGestTavolo"), new[] { "TslContanti" }));
                Assert.Contains("TOTALE EURO                         3,30", cassa.Giornale);
                Assert.False(File.Exists(Path.Combine(cassa.Cartella, "Tavoli", "S0_T5.preconto.xml")));
            }
        }

        [Fact]
        public void ContoAllaRomanaColDivisore()
        {
            using (Cassa cassa = new Cassa())
            {
                // 3 TslConto splits the 3.30 bill by three, giving 3.30 / 3 = 1.10 each; the
                // receipt total stays 3.30.
                string uscita = cassa.Esegui(Righe(PaneEAcqua, Numero("3", "TslConto"), new[] { "TslContanti" }));
                Assert.Contains("DIVISONE PER 3", uscita);
                Assert.Contains("DIVISIONE CONTO: 3 x 1.10", cassa.Giornale);
                Assert.Contains("TOTALE EURO                         3,30", cassa.Giornale);

                // una seconda divisione dello stesso conto è rifiutata
                uscita = cassa.Esegui(Righe(PaneEAcqua, Numero("3", "TslConto"), Numero("2", "TslConto")));
                // The second split is refused, and its divisor never reaches the display.
                Assert.Contains("[DPL CASSIERE 1] Operazione non consentita", uscita);
                Assert.DoesNotContain("DIVISONE PER 2", uscita);
            }
        }

        [Fact]
        public void OmbrelloneParcheggiatoERichiamato()
        {
            using (Cassa cassa = new Cassa())
            {
                // 12 + TslvPostazioneOmbrellone parks the bill on umbrella 12 of row 0, stored in
                // the Ombrelloni folder.
                string uscita = cassa.Esegui(Righe(PaneEAcqua, Numero("12", "TslvPostazioneOmbrellone")));
                Assert.Contains("FILA: 0 OMBRELLONE:12", uscita);
                Assert.True(File.Exists(Path.Combine(cassa.Cartella, "Ombrelloni", "F0_O12.occupato.xml")));

                // Recall and cash pay 3.30 and delete the umbrella file.
                cassa.Esegui(Righe(Numero("12", "TslvPostazioneOmbrellone"), new[] { "TslContanti" }));
                Assert.Contains("TOTALE EURO                         3,30", cassa.Giornale);
                Assert.False(File.Exists(Path.Combine(cassa.Cartella, "Ombrelloni", "F0_O12.occupato.xml")));
            }
        }

        [Fact]
        public void OmbrelloneConScontrinoIlleggibileNonRichiamato()
        {
            using (Cassa cassa = new Cassa())
            {
                cassa.Esegui(Righe(PaneEAcqua, Numero("12", "TslvPostazioneOmbrellone")));
                string parcheggiato = Path.Combine(cassa.Cartella, "Ombrelloni", "F0_O12.occupato.xml");
                // Overwrites the parked umbrella with text that cannot be read back.
                File.WriteAllText(parcheggiato, "rotto");

                // il richiamo segnala l'errore e l'ombrellone non diventa attivo: la vendita che segue non lo libera
                string uscita = cassa.Esegui(Righe(Numero("12", "TslvPostazioneOmbrellone"), new[] { "TslClear", "SCAN:8000000000011", "TslContanti" }));
                Assert.Contains("[DPL CASSIERE 1] Errore lettura scontrino", uscita);
                Assert.True(File.Exists(parcheggiato));
            }
        }
    
        /// <summary>
        /// Path of table n in sala 0 in the shared master's folder; stato chooses the file kind,
        /// occupato by default or preconto.
        /// </summary>
        private static string Tavolo(CassaMaster m, int n, string stato = "occupato")
        {
            return Path.Combine(m.Cassa.Cartella, "Tavoli", "S0_T" + n + "." + stato + ".xml");
        }

        [Fact]
        public void TavoliSpostatiUnitiELiberati()
        {
            CassaMaster m = CassaMaster.Avviata;
            // Table 21 gets PANE and ACQUA (3.30), and table 22 gets one ACQUA (0.80).
            m.Tasti(Righe(PaneEAcqua, Numero("21", "TslGestTavolo"), new[] { "SCAN:8000000000011" }, Numero("22", "TslGestTavolo")));
            Assert.True(File.Exists(Tavolo(m, 21)) && File.Exists(Tavolo(m, 22)));

            // spostamento col metodo pubblico e chiesto da una slave (messaggio 10); su un tavolo occupato è rifiutato
            Assert.Equal("OK", m.MigrazioneTavolo(21, 23));
            Assert.True(File.Exists(Tavolo(m, 23)) && !File.Exists(Tavolo(m, 21)));
            // StartsWith allows any text after the refusal sentence, both from the public method
            // and from message 10.
            Assert.StartsWith("Il tavolo di destinazione è occupato.", m.MigrazioneTavolo(23, 22));
            Assert.StartsWith("Il tavolo di destinazione è occupato.", CassaMaster.Invia(10, "<MsgTavolo><Sala>0</Sala><Numero>23</Numero><SalaDestinazione>0</SalaDestinazione><NumeroDestinazione>22</NumeroDestinazione></MsgTavolo>"));
            // A free destination, table 24, is accepted through message 10.
            Assert.Equal("OK", CassaMaster.Invia(10, "<MsgTavolo><Sala>0</Sala><Numero>23</Numero><SalaDestinazione>0</SalaDestinazione><NumeroDestinazione>24</NumeroDestinazione></MsgTavolo>"));
            Assert.True(File.Exists(Tavolo(m, 24)) && !File.Exists(Tavolo(m, 23)));

            // unione (messaggio 9): il 24 va sul 22, poi il conto del 22 ha tutto
            Assert.Equal("OK", CassaMaster.Invia(9, "<MsgTavolo><Sala>0</Sala><Numero>24</Numero><SalaDestinazione>0</SalaDestinazione><NumeroDestinazione>22</NumeroDestinazione></MsgTavolo>"));
            Assert.False(File.Exists(Tavolo(m, 24)));
            // una slave chiede il conto del tavolo (messaggio 5) e la giacenza di un articolo (messaggio 6)
            var conto = CassaMaster.Risposta(5, "<MsgTavolo><Sala>0</Sala><Numero>22</Numero></MsgTavolo>");
            Assert.Equal("OK", System.Text.Encoding.UTF8.GetString(conto[0]));
            Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(System.Text.Encoding.UTF8.GetString(conto[1]), "ACQUA").Count);
            // Article 102 is given stock handling with 5 pieces so that message 6 has a quantity
            // to report.
            m.Sql("UPDATE Articoli SET GestisciQta = 1, QtaInMagazino = 5 WHERE CodiceArticolo = '102'");
            var giacenza = CassaMaster.Risposta(6, "102");
            // Part 1 is read back as a decimal. The expected text needs it to come back as 5 with
            // no decimal places, since decimal.ToString keeps the scale.
            Assert.Equal("OK 5", System.Text.Encoding.UTF8.GetString(giacenza[0]) + " " + new BinaryReader(new MemoryStream(giacenza[1])).ReadDecimal());
            // The merged bill is paid: 3.30 + 0.80 = 4.10.
            m.Tasti(Righe(Numero("22", "TslGestTavolo"), new[] { "TslContanti" }));
            Assert.Contains("TOTALE EURO                         4,10", m.Cassa.Giornale);
            Assert.False(File.Exists(Tavolo(m, 22)));

            // una slave libera un tavolo (messaggio 8)
            m.Tasti(Righe(PaneEAcqua, Numero("25", "TslGestTavolo")));
            // Message 8 frees table 25 without payment, deleting its file.
            Assert.Equal("OK", CassaMaster.Invia(8, "<MsgTavolo><Sala>0</Sala><Numero>25</Numero></MsgTavolo>"));
            Assert.False(File.Exists(Tavolo(m, 25)));
        }

        [Fact]
        public void DivisionePerConsumazionePorzioneChiusaERimanenzaRicaricata()
        {
            CassaMaster m = CassaMaster.Avviata;
            // Parks table 26 and recalls it, so table 26 is active on the till when the split
            // starts.
            m.Tasti(Righe(PaneEAcqua, Numero("26", "TslGestTavolo"), Numero("26", "TslGestTavolo")));
            // il touch scrive la porzione scelta (il pane) e la rimanenza (l'acqua)
            XDocument conto = XDocument.Load(Tavolo(m, 26));
            // Each pair is a file name and the description to remove from it: PorzioneConto.xml
            // keeps only PANE, and DeltaSctConto.xml keeps only ACQUA.
            foreach (string[] f in new[] { new[] { "PorzioneConto.xml", "ACQUA" }, new[] { "DeltaSctConto.xml", "PANE" } })
            {
                // Copies the loaded bill so that removing items for one file leaves the other
                // untouched.
                XDocument d = new XDocument(conto);
                d.Descendants("ItemSct").Where(i => (string)i.Element("DescrizioneArticolo") == f[1]).Remove();
                d.Save(Path.Combine(m.Cassa.Cartella, f[0]));
            }
            // Only journal text printed after this point is checked, so PANE and ACQUA lines from
            // earlier tests do not count.
            int inizio = m.Cassa.Giornale.Length;
            m.Tasti("TslDividiConto", "TslContanti");
            string giornale = m.Cassa.Giornale.Substring(inizio);
            Assert.Contains("PANE 10%                            2,50", giornale);
            Assert.DoesNotContain("ACQUA", giornale);
            // The remainder is recalled, and the table file stays until it is paid.
            Assert.Contains("RICHIAMO SCONTRINO RIMANEZA", m.Uscita);
            Assert.True(File.Exists(Tavolo(m, 26)));

            // Paying the remainder prints only ACQUA for 0.80 and frees table 26.
            m.Tasti("TslContanti");
            Assert.Contains("ACQUA 22%                           0,80\n----------------------------------------\nTOTALE EURO                         0,80", m.Cassa.Giornale.Replace("\r", ""));
            Assert.False(File.Exists(Tavolo(m, 26)));
        }

        [Fact]
        public void PrecontoSullaStampanteSlip()
        {
            CassaMaster m = CassaMaster.Avviata;
            // Switched back off in finally so later tests on the shared master do not print on the
            // slip.
            m.SlipPrinter(true);
            try
            {
                m.Tasti(Righe(PaneEAcqua, Numero("27", "TslGestTavolo"), new[] { "TslvSospendiScontrinoDopoPrecontoAttiva" }, Numero("27", "TslGestTavolo"), new[] { "TslStrum" }));
            }
            finally
            {
                m.SlipPrinter(false);
            }
            // The preliminary bill went to the slip printer, and table 27 is stored as a preconto
            // file.
            Assert.Contains("[SLIP] ----- fine documento -----", m.Uscita);
            Assert.True(File.Exists(Tavolo(m, 27, "preconto")));
            // Recalls and pays table 27 so that none of the master's tables stays parked.
            m.Tasti(Righe(Numero("27", "TslGestTavolo"), new[] { "TslContanti" }));
        }

        [Fact]
        public void PrecontoSullaStampanteSlipColContoAllaRomana()
        {
            CassaMaster m = CassaMaster.Avviata;
            m.SlipPrinter(true);
            try
            {
                m.Tasti(Righe(PaneEAcqua, Numero("3", "TslConto"), new[] { "TslStrum" }));
            }
            finally
            {
                m.SlipPrinter(false);
            }
            // la riga della divisione va sulla slip, dentro il documento
            Assert.Contains("[SLIP] *DIVISIONE CONTO: 3 x 1.10\n[SLIP] ----- fine documento -----", m.Uscita.Replace("\r", ""));
            // Pays the 3.30 bill still open after the slip print.
            m.Tasti("TslContanti");
        }

        [Fact]
        public void ComandeAiCentriDiProduzioneDaNuoviArticoliEAnnullati()
        {
            CassaMaster m = CassaMaster.Avviata;
            // TslvInviaNuoviArticoliAlCentroDiProduzione is pressed before the sale is parked on
            // table 28, and the 9102 centre then prints a ticket for table 28.
            m.Tasti(Righe(new[] { "TslvInviaNuoviArticoliAlCentroDiProduzione" }, PaneEAcqua, Numero("28", "TslGestTavolo")));
            Assert.True(CassaMaster.Attendi(() => m.Uscita.Contains("[CDP 127.0.0.1:9102]                 TAVOLO: 28")), m.Uscita);

            // On recall the same key is pressed again, and TslCorrezione with the ACQUA barcode
            // voids the ACQUA. Parking again makes a centre print the cancelled orders.
            m.Tasti(Righe(Numero("28", "TslGestTavolo"), new[] { "TslvInviaNuoviArticoliAlCentroDiProduzione", "TslCorrezione", "SCAN:8000000000011" }, Numero("28", "TslGestTavolo")));
            Assert.True(CassaMaster.Attendi(() => m.Uscita.Contains("COMANDE ANNULLATE")), m.Uscita);
            // Pays what is left on table 28 so it is free again.
            m.Tasti(Righe(Numero("28", "TslGestTavolo"), new[] { "TslContanti" }));
        }
    
        [Fact]
        public void MerceSuAltriTavoliContataNellaVendita()
        {
            using (Cassa cassa = new Cassa())
            {
                // Turns on stock handling for ACQUA, with 2 pieces, in the archive at
                // InterfacciaDB.PathDb.
                CassaMaster.Sql(vrdbInterface.InterfacciaDB.PathDb(), "UPDATE Articoli SET GestisciQta = 1, QtaInMagazino = 2 WHERE CodiceArticolo = '101'");
                // One ACQUA is parked on table 51, so it counts against the stock of 2.
                cassa.Esegui(Righe(Numero("101", "TslMult"), Numero("51", "TslGestTavolo")));

                // giacenza 2, una acqua sul tavolo 51: se ne vende una, la seconda no
                string uscita = cassa.Esegui(Righe(Numero("101", "TslMult"), Numero("101", "TslMult")));
                Assert.Contains("[DPL CASSIERE 1] ACQUA", uscita);
                Assert.Contains("[DPL CASSIERE 1] Quantità non disponibile", uscita);
                // Recalls table 51 and pays in cash so the table is freed.
                cassa.Esegui(Righe(Numero("51", "TslGestTavolo"), new[] { "TslContanti" }));
            }
        }

        [Fact]
        public void TavoloApertoVuotoPoiOrdinatoEParcheggiato()
        {
            using (Cassa cassa = new Cassa())
            {
                // il cameriere apre il tavolo libero, batte il pane e lo parcheggia sullo stesso tavolo
                string uscita = cassa.Esegui(Righe(Numero("52", "TslGestTavolo"), Numero("100", "TslMult"), Numero("52", "TslGestTavolo")));
                // Parking onto the table that was just opened reports the bill as suspended.
                Assert.Contains("[DPL CASSIERE 1] Conto sospeso", uscita);
                // Recall and cash: one PANE, 2.50.
                cassa.Esegui(Righe(Numero("52", "TslGestTavolo"), new[] { "TslContanti" }));
                Assert.Contains("TOTALE EURO                         2,50", cassa.Giornale);
            }
        }
    }
}
