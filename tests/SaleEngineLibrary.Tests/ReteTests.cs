/*
 * Drives the master register's server on port 4444 with the messages a handheld terminal and a
 * slave register send. It checks the replies, the table files, the production-centre printouts and
 * the payments that follow at the till. Every test uses the shared CassaMaster.Avviata, and each
 * works on its own table numbers so files left in the master's Tavoli folder do not collide.
 * CassaMaster.Invia sends a numbered message and returns the reply text, and printouts are waited
 * for with Attendi rather than checked straight after the reply. The slave tests start a second
 * Cassa with its own archive copy and settings.
 */
using System;
using System.IO;
using System.Linq;
using Xunit;

namespace SaleEngineLibrary.Tests
{
    /// <summary>
    /// Il server dei palmari e delle casse slave (porta 4444) della cassa master: un piccolo client
    /// fa il palmare, una seconda cassa (l'esempio) fa la slave.
    /// </summary>
    [Collection("Database")]
    public class ReteTests
    {
        /// <summary>
        /// Builds a handheld order for sala 0 with two covers. Each entry is
        /// code:quantity:description: it is split on ':', part 0 becomes Codice, part 2 Alfa and
        /// part 1 Qta, so an entry with fewer than three parts throws. Values go into the XML as
        /// written, so they must hold no markup characters. Example: "100:2:PANE" gives
        /// &lt;Codice&gt;100&lt;/Codice&gt;&lt;Alfa&gt;PANE&lt;/Alfa&gt;&lt;Qta&gt;2&lt;/Qta&gt;.
        /// </summary>
        private static string Comanda(string terminale, int tavolo, params string[] codiciQta)
        {
            string articoli = string.Concat(codiciQta.Select(a => "<Articolo><Codice>" + a.Split(':')[0] + "</Codice><Alfa>" + a.Split(':')[2] + "</Alfa><Qta>" + a.Split(':')[1] + "</Qta></Articolo>"));
            return "<comanda><info><idTerminale>" + terminale + "</idTerminale><sala>0</sala><tavolo>" + tavolo + "</tavolo><coperti>2</coperti><operatore><AlfaOperatore>MARIO</AlfaOperatore></operatore></info><ElencoArticoli>" + articoli + "</ElencoArticoli></comanda>";
        }

        [Fact]
        public void PalmareRegistraOrdinaChiedeContoERiceveDati()
        {
            CassaMaster m = CassaMaster.Avviata;
            // registrazione: senza licenza ristorante il master la rifiuta; il terminale lo registra l'amministratore
            Assert.Equal("LICENZA RISTORANTE NON ATTIVA", CassaMaster.Invia(95, "PALM01"));
            // The terminal is registered straight in the master's archive. INSERT OR REPLACE lets
            // the row already exist from an earlier run without failing.
            m.Sql("INSERT OR REPLACE INTO Palmari (IdPalmare, DataOraRegistrazione) VALUES (@p0, @p1)", "PALM01", DateTime.Now.ToString("s"));
            Assert.Equal("Terminale non registrato", CassaMaster.Invia(95, "PALM01"));  // già registrato: il testo è quello del codice

            // An order from a terminal missing from Palmari is refused with this text; the
            // registered terminal's order for table 7 is accepted.
            Assert.Equal("Terminale non trovato", CassaMaster.Invia(97, Comanda("PALM99", 7, "100:2:PANE")));
            Assert.Equal("OK", CassaMaster.Invia(97, Comanda("PALM01", 7, "100:2:PANE", "101:1:ACQUA")));
            // The accepted order is parked on table 7 as S0_T7.occupato.xml in the master's
            // folder.
            Assert.True(File.Exists(Path.Combine(m.Cassa.Cartella, "Tavoli", "S0_T7.occupato.xml")));
            // comande in cucina (prefincata) e al bar
            Assert.True(CassaMaster.Attendi(() => m.Uscita.Contains("[CDP 127.0.0.1:9101] 2 x PANE") && m.Uscita.Contains("[CDP 127.0.0.1:9102] 1 x ACQUA")), m.Uscita);

            // Message 94 returns the bill of table 7 as XML, listing the ordered ACQUA.
            Assert.Contains("<Alfa>ACQUA</Alfa>", CassaMaster.Invia(94, "<richiestaconto><sala>0</sala><tavolo>7</tavolo></richiestaconto>"));
            // Message 98 takes sala:table pairs separated by ';' and returns each table with its
            // state as the enum's number. \r is removed so the expected \n before the indented
            // Stato matches.
            Assert.Contains("<Numero>7</Numero>\n      <Stato>" + (int)StruttureDati.SituazioneTavolo.OCCUPATO, CassaMaster.Invia(98, "0:7;0:8").Replace("\r", ""));
            // Message 99, given the terminal id, returns data that includes the PANE article.
            Assert.Contains("<Alfa>PANE</Alfa>", CassaMaster.Invia(99, "PALM01"));
            // Message 96 on the same table is accepted, and its effect shows up later on the touch
            // output, which is waited for.
            Assert.Equal("OK", CassaMaster.Invia(96, "<richiestaconto><sala>0</sala><tavolo>7</tavolo></richiestaconto>"));
            Assert.True(CassaMaster.Attendi(() => m.Uscita.Contains("[TOUCH] BAR 8: APRI")));

            // alla cassa: il tavolo richiamato e pagato
            m.Tasti("TslCifra_7", "TslGestTavolo", "TslContanti");
            Assert.Contains("  2 x PANE 10%                      5,00", m.Cassa.Giornale);
            Assert.False(File.Exists(Path.Combine(m.Cassa.Cartella, "Tavoli", "S0_T7.occupato.xml")));
        }
    
        [Fact]
        public void ComandaDelPalmareArticoloLiberoEVariantiAPezzo()
        {
            CassaMaster m = CassaMaster.Avviata;
            // PALM02 is inserted directly, so this test works whether or not the registration test
            // has run.
            m.Sql("INSERT OR REPLACE INTO Palmari (IdPalmare, DataOraRegistrazione) VALUES ('PALM02', '2026-01-01')");
            // Qta "0" = un pezzo; articolo non in archivio = libero con prezzo e IVA del palmare; variante in centesimi per pezzo
            string c = "<comanda><info><idTerminale>PALM02</idTerminale><sala>0</sala><tavolo>61</tavolo><coperti>0</coperti></info><ElencoArticoli>" +
                "<Articolo><Codice>999</Codice><Alfa>TORTA</Alfa><Qta>0</Qta><Iva>1000</Iva><Prezzo>300</Prezzo></Articolo>" +
                "<Articolo><Codice>100</Codice><Alfa>PANE</Alfa><Qta>0</Qta><varianti><Variante><Codice>V1</Codice><AlfaVariante>CALDO</AlfaVariante><Prezzo>50</Prezzo></Variante></varianti></Articolo>" +
                "<Articolo><Codice>100</Codice><Alfa>PANE</Alfa><Qta>2</Qta><varianti><Variante><Codice>V1</Codice><AlfaVariante>CALDO</AlfaVariante><Prezzo>50</Prezzo></Variante></varianti></Articolo>" +
                "</ElencoArticoli></comanda>";
            Assert.Equal("OK", CassaMaster.Invia(97, c));
            // Table 61 is recalled with two digit keys before paying in cash.
            m.Tasti("TslCifra_6", "TslCifra_1", "TslGestTavolo", "TslContanti");
            // TORTA prints at 3.00 from Prezzo 300 in cents, with Iva 1000 shown as 10%. One PANE
            // with its variant is 2.50 + 0.50 = 3.00, and the line with two pieces is 2 × 3.00 =
            // 6.00.
            Assert.Contains("TORTA 10%                           3,00\n*PANE 10%                           3,00\nCALDO\n  2 x *PANE 10%                     6,00", m.Cassa.Giornale.Replace("\r", ""));
        }

        [Fact]
        public void OrdineDiUnaSlaveSenzaTestataSuUnTavoloLibero()
        {
            CassaMaster m = CassaMaster.Avviata;
            // An order built the way a slave sends it: items only, with no header. A suspension
            // item's Motivazione names sala 0, table 62, which no other test uses.
            StruttureDati.Scontrino ordine = new StruttureDati.Scontrino();
            ordine.ElementiScontrino.Add(new StruttureDati.ArticoloSct { ProgressivoNelloScontrino = 1, CodiceArticolo = "100", CodiceProdotto = "100", DescrizioneArticolo = "PANE", QuantitaVenduta = 1, PrezzoLordoUnitario = 2.5m, PrezzoFinale = 2.5m, AliquotaIva = 10, UM = "Pz", Validita = StruttureDati.FlagValidita.VALIDO });
            ordine.ElementiScontrino.Add(new StruttureDati.SospensioneSct { ProgressivoNelloScontrino = 2, Motivazione = "SALA: 0 TAVOLO:62", Validita = StruttureDati.FlagValidita.VALIDO });
            // Message 4 carries the order as XML, and the master parks it on table 62.
            Assert.Equal("OK", CassaMaster.Invia(4, ordine.ToXmlString()));
            // la testata aggiunta dal master porta l'operatore attivo in cassa
            string tavolo = File.ReadAllText(Path.Combine(m.Cassa.Cartella, "Tavoli", "S0_T62.occupato.xml"));
            Assert.Contains("<DescrizioneOperatore>CASSIERE</DescrizioneOperatore>", tavolo);
            m.Tasti("TslCifra_6", "TslCifra_2", "TslGestTavolo", "TslContanti");
            // Paid at the master's till: one PANE, 2.50.
            Assert.Contains("TOTALE EURO                         2,50", m.Cassa.Giornale);
        }

        /// <summary>
        /// Keys for 100 TslMult, which is PANE at 2.50, followed by the ACQUA barcode at 0.80,
        /// making a 3.30 bill.
        /// </summary>
        private static readonly string[] PaneEAcqua = { "TslCifra_1", "TslCifra_0", "TslCifra_0", "TslMult", "SCAN:8000000000011" };

        [Fact]
        public void CassaSlaveRegistrataTavoloEVenditeSulMaster()
        {
            CassaMaster m = CassaMaster.Avviata;
            string cfg = "<cfgSlave><SN>SLAVE2</SN><HostName>cassa2</HostName><IPServer>127.0.0.1</IPServer><PreferredIPForDataRecive>127.0.0.1</PreferredIPForDataRecive></cfgSlave>";
            // Message 1 registers a slave from its cfgSlave XML; without the restaurant licence it
            // is refused.
            Assert.Equal("LICENZA RISTORANTE NON ATTIVA", CassaMaster.Invia(1, cfg));
            // The slave row is written straight to the master's archive, with @p0 filling both
            // timestamps, so message 1 now answers that this SN is already registered.
            m.Sql("INSERT OR REPLACE INTO Casse_SLAVE (SN, ECRNumber, HostName, PreferredIPForDataRecive, IpServer, DataOraRegistrazione, DataOraUltimaModifica) VALUES ('SLAVE2', 2, 'cassa2', '127.0.0.1', '127.0.0.1', @p0, @p0)", DateTime.Now.ToString("s"));
            Assert.Equal("Cassa slave già registrata", CassaMaster.Invia(1, cfg));

            using (Cassa slave = new Cassa())
            {
                // la slave su un proprio database; indirizzo del master e ruolo dalle impostazioni
                string db = Path.Combine(slave.Cartella, "archivi.db");
                File.Copy(vrdbInterface.InterfacciaDB.PathDb(), db);
                // PercorsoDB is the full path of the slave's own copy, so the slave reads no other
                // archive.
                File.WriteAllText(Path.Combine(slave.Cartella, "Esempio.exe.config"), "<configuration><appSettings><add key=\"PercorsoDB\" value=\"" + db + "\" /></appSettings></configuration>");
                // NumeroCassa=2 is the number that the master's CASSA_2 sales folder, checked
                // below, carries.
                File.WriteAllText(Path.Combine(slave.Cartella, "TransactionCfg.cfg"), "TipoRete=SLAVE\nIndirizzoIPMaster=127.0.0.1\nNumeroCassa=2\n");
                slave.Attesa = 2500;

                // il tavolo della slave arriva sul master e il master lo libera quando la slave lo chiude
                string uscita = slave.Esegui(PaneEAcqua.Concat(new[] { "TslCifra_4", "TslCifra_1", "TslGestTavolo" }).ToArray());
                // The slave's output shows the table reference it parked with, and the master's
                // own table file holds the items.
                Assert.Contains("SALA: 0 TAVOLO:41", uscita);
                Assert.Contains("<DescrizioneArticolo>ACQUA</DescrizioneArticolo>", File.ReadAllText(Path.Combine(m.Cassa.Cartella, "Tavoli", "S0_T41.occupato.xml")));
                // Recalled and paid at the slave: 2.50 + 0.80 = 3.30. The master then deletes its
                // file for table 41.
                slave.Esegui("TslCifra_4", "TslCifra_1", "TslGestTavolo", "TslContanti");
                Assert.Contains("TOTALE EURO                         3,30", slave.Giornale);
                Assert.False(File.Exists(Path.Combine(m.Cassa.Cartella, "Tavoli", "S0_T41.occupato.xml")));
                // le vendite della slave registrate sul master
                string vendite = Path.Combine(m.Cassa.Cartella, "Vendite", "CASSA_2", "SC" + DateTime.Today.ToString("ddMMyy") + ".xml");
                Assert.Contains("<DescrizioneArticolo>ACQUA</DescrizioneArticolo>", File.ReadAllText(vendite));

                // giacenza chiesta al master: una acqua oltre quelle sui suoi tavoli; la seconda è rifiutata
                object suiTavoli = CassaMaster.Sql(Path.Combine(m.Cassa.Cartella, "appoWork.db"), "SELECT IFNULL(SUM(Quantita), 0) + 1 FROM PrenotazioniTavoli WHERE CodiceProdotto = '101'");
                try
                {
                    m.Sql("UPDATE Articoli SET GestisciQta = 1, QtaInMagazino = @p0 WHERE CodiceArticolo = '101'", suiTavoli);
                    // The slave's own copy holds 100 in stock, so the refusal can only come from
                    // the quantity the master reports.
                    CassaMaster.Sql(db, "UPDATE Articoli SET GestisciQta = 1, QtaInMagazino = 100 WHERE CodiceArticolo = '101'");
                    // Two sales of article 101 by digit keys: the first shows ACQUA, and the
                    // second must be refused.
                    uscita = slave.Esegui("TslCifra_1", "TslCifra_0", "TslCifra_1", "TslMult", "TslCifra_1", "TslCifra_0", "TslCifra_1", "TslMult");
                    Assert.Contains("[DPL CASSIERE 1] ACQUA", uscita);
                    Assert.Contains("[DPL CASSIERE 1] Quantità non disponibile", uscita);
                }
                finally
                {
                    // Runs in finally so stock handling for ACQUA goes back off on the shared
                    // master even when an assertion above failed.
                    m.Sql("UPDATE Articoli SET GestisciQta = 0 WHERE CodiceArticolo = '101'");
                }
            }
        }

        [Fact]
        public void DatabaseEImpostazioniInviatiAllaSlaveEApplicatiAScontrinoChiuso()
        {
            CassaMaster m = CassaMaster.Avviata;
            using (Cassa slave = new Cassa())
            {
                string db = Path.Combine(slave.Cartella, "archivi.db");
                File.Copy(vrdbInterface.InterfacciaDB.PathDb(), db);
                File.WriteAllText(Path.Combine(slave.Cartella, "Esempio.exe.config"), "<configuration><appSettings><add key=\"PercorsoDB\" value=\"" + db + "\" /></appSettings></configuration>");
                File.WriteAllText(Path.Combine(slave.Cartella, "TransactionCfg.cfg"), "TipoRete=SLAVE\nIndirizzoIPMaster=127.0.0.1\nNumeroCassa=2\n");
                slave.Attesa = 2500;

                // il master invia il suo database (PANE a 3,00) e le impostazioni
                string copia = Path.Combine(m.Cassa.Cartella, "invio.db");
                File.Copy(m.Db, copia, true);
                // Only the copy gets the new PANE price of 3.00; the master's own archive keeps
                // 2.50.
                CassaMaster.Sql(copia, "UPDATE PrezziDiVendita SET PrezzoDiVendita = 3 WHERE CodiceArticolo = '100'");
                // Two files are sent: the edited archive, and settings that include
                // TipoRete=Standalone, which the slave must not take over.
                var files = new System.Collections.Generic.List<vrcorelib.StruttureDati.Rete.MSG.MsgFile>
                {
                    new vrcorelib.StruttureDati.Rete.MSG.MsgFile { Nome = "archivi.db", Dati = File.ReadAllBytes(copia) },
                    new vrcorelib.StruttureDati.Rete.MSG.MsgFile { Nome = "TransactionCfg.cfg", Dati = System.Text.Encoding.UTF8.GetBytes("TipoRete=Standalone\nIndirizzoIPMaster=127.0.0.1\nNumeroCassa=2\nSospendiScontrinoDopoPreconto=True\n") }
                };
                // Message 2 carries the file list serialized by MsgXml.ToBytes, decoded as UTF-8
                // text so Invia can send it.
                Assert.Equal("OK", CassaMaster.Invia(2, System.Text.Encoding.UTF8.GetString(vrcorelib.StruttureDati.Rete.MSG.MsgXml.ToBytes(files))));
                // qui l'unica porta 4444 è del master: i file ricevuti dal suo listener passano alla cartella della slave
                string ricevuti = Path.Combine(m.Cassa.Cartella, "DatiRicevuti");
                // Directory.Move throws if the slave's folder already has a DatiRicevuti
                // directory.
                Directory.Move(ricevuti, Path.Combine(slave.Cartella, "DatiRicevuti"));

                // con uno scontrino aperto non si applicano
                slave.Esegui(PaneEAcqua);
                // Both received files are still waiting, because the receipt rung up just above is
                // open.
                Assert.Equal(2, Directory.GetFiles(Path.Combine(slave.Cartella, "DatiRicevuti")).Length);

                // senza scontrino aperto (alla ripartenza) si applicano
                string uscita = slave.Esegui();
                Assert.Contains("[DPL CASSIERE 1] Ricezione terminata", uscita);
                // The empty folder shows that both files were taken up.
                Assert.Empty(Directory.GetFiles(Path.Combine(slave.Cartella, "DatiRicevuti")));
                string cfg = File.ReadAllText(Path.Combine(slave.Cartella, "TransactionCfg.cfg"));
                Assert.Contains("SospendiScontrinoDopoPreconto=True", cfg);
                Assert.DoesNotContain("TipoRete=Standalone", cfg);  // resta slave

                // PANE now prints at 3.00, so the received archive replaced the slave's copy.
                slave.Esegui(PaneEAcqua.Concat(new[] { "TslContanti" }).ToArray());
                Assert.Contains("PANE 10%                            3,00", slave.Giornale);
            }
        }

        [Fact]
        public void ComandaAncoraInScritturaStampataQuandoCompleta()
        {
            CassaMaster m = CassaMaster.Avviata;
            // la comanda arriva nella cartella dei centri di produzione in due tempi
            string file = Path.Combine(m.Cassa.Cartella, "comanda_PC", "C_S0_T63_1.xml");
            string comanda = Comanda("PALM01", 63, "100:1:PANE");
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            // Half of the XML is written first. After 2.5 s the file must still be there, meaning
            // the master did not consume an incomplete order.
            File.WriteAllText(file, comanda.Substring(0, comanda.Length / 2));
            System.Threading.Thread.Sleep(2500);
            Assert.True(File.Exists(file));
            // Once the file is complete, the master prints it for table 63 and then removes it.
            File.WriteAllText(file, comanda);
            Assert.True(CassaMaster.Attendi(() => m.Uscita.Contains("TAVOLO: 63") && !File.Exists(file)), m.Uscita);
        }

        [Fact]
        public void OrdineDiUnaSlaveODiUnPalmareSuUnTavoloIlCuiFileNonSiLegge()
        {
            CassaMaster m = CassaMaster.Avviata;
            // il file del tavolo troncato (es. cassa spenta mentre lo scriveva): l'ordine è rifiutato e il file resta
            string tavolo = Path.Combine(m.Cassa.Cartella, "Tavoli", "S0_T64.occupato.xml");
            // Cut off inside an ItemSct tag, the table file is not well-formed XML.
            File.WriteAllText(tavolo, "<?xml version=\"1.0\" encoding=\"utf-8\"?>\n<Scontrino><ElementiScontrino><ItemSct");
            StruttureDati.Scontrino ordine = new StruttureDati.Scontrino();
            ordine.ElementiScontrino.Add(new StruttureDati.ArticoloSct { ProgressivoNelloScontrino = 1, CodiceArticolo = "100", CodiceProdotto = "100", DescrizioneArticolo = "PANE", QuantitaVenduta = 1, PrezzoLordoUnitario = 2.5m, PrezzoFinale = 2.5m, AliquotaIva = 10, UM = "Pz", Validita = StruttureDati.FlagValidita.VALIDO });
            ordine.ElementiScontrino.Add(new StruttureDati.SospensioneSct { ProgressivoNelloScontrino = 2, Motivazione = "SALA: 0 TAVOLO:64", Validita = StruttureDati.FlagValidita.VALIDO });
            try
            {
                // The slave order is refused, and the file is left unchanged, still ending in the
                // cut tag.
                Assert.NotEqual("OK", CassaMaster.Invia(4, ordine.ToXmlString()));
                Assert.EndsWith("<ItemSct", File.ReadAllText(tavolo));
                // lo stesso per la comanda di un palmare
                m.Sql("INSERT OR REPLACE INTO Palmari (IdPalmare, DataOraRegistrazione) VALUES ('PALM03', '2026-01-01')");
                // Same check through a handheld order, which must not overwrite the damaged file
                // either.
                Assert.NotEqual("OK", CassaMaster.Invia(97, Comanda("PALM03", 64, "100:1:PANE")));
                Assert.EndsWith("<ItemSct", File.ReadAllText(tavolo));
            }
            finally
            {
                // Deleted in finally so table 64 is free again even when an assertion fails.
                File.Delete(tavolo);
            }
        }

        [Fact]
        public void ClienteCheChiudePrimaDiUnPacchettoCompletoChiuso()
        {
            // The master must be listening before the raw connection to port 4444 is opened.
            Assert.NotNull(CassaMaster.Avviata);
            using (System.Net.Sockets.TcpClient c = new System.Net.Sockets.TcpClient("127.0.0.1", 4444))
            {
                // With this timeout, Read throws after 5 s instead of blocking for ever if the
                // server never closes.
                c.ReceiveTimeout = 5000;
                // Three bytes that do not make up a whole packet.
                c.GetStream().Write(new byte[] { 97, 0, 0 }, 0, 3);
                // Half-closes the socket, so the server reaches end of stream with the packet
                // unfinished.
                c.Client.Shutdown(System.Net.Sockets.SocketShutdown.Send);
                // il server chiude a sua volta: fine del flusso, nessuna risposta
                Assert.Equal(0, c.GetStream().Read(new byte[16], 0, 16));
            }
        }
    }
}
