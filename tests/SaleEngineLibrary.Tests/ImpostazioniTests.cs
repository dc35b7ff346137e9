/*
 * Each test builds its own Cassa and writes TransactionCfg.cfg in its folder before any key is
 * pressed. The first theory turns six settings on from an empty file, or off from a file with them
 * all on. It checks the display message of each key and the key=value line saved for it. The
 * second theory checks how one setting changes a sale, using a department limit and an exempt
 * article inserted with SQL.
 */
using System.IO;
using Xunit;

namespace SaleEngineLibrary.Tests
{
    /// <summary>
    /// I tasti delle impostazioni: salvati nel file delle impostazioni e mostrati, e il loro effetto sulla vendita.
    /// </summary>
    [Collection("Database")]
    public class ImpostazioniTests
    {
        /// <summary>
        /// The two rows are mirror images: the second starts from the file the first one produces
        /// and presses the opposite keys.
        /// </summary>
        [Theory]
        [InlineData("", "TslCentesimiDisattivi TslvLimiteImpostaSuRepartiSi TslvLimiteImpostaSuLiberoSi TslvStampaScontrinoArticoliInEsenzioneAttiva TslvConvertiRestoTicketInBAAttiva TslvSospendiScontrinoDopoPrecontoAttiva",
            "Centesimi disattivi|Limite prezzo reparti attivo|Limite prezzo libero attivo|Stampa esenti attiva|Resto ticket in buono attivo|Sospendi dopo preconto attivo",
            "CentesimiAttivi=False|LimiteImpostaPrezzoReparti=True|LimiteImpostaPrezzoLibero=True|ConvertiRestoTicketInBuonoAcquisto=True|StampaScontrinoArticoliInEsenzione=True|SospendiScontrinoDopoPreconto=True")]
        [InlineData("CentesimiAttivi=False|LimiteImpostaPrezzoReparti=True|LimiteImpostaPrezzoLibero=True|ConvertiRestoTicketInBuonoAcquisto=True|StampaScontrinoArticoliInEsenzione=True|SospendiScontrinoDopoPreconto=True",
            "TslvCentesimiAttivi TslvLimiteImpostaSuRepartiNo TslvLimiteImpostaSuLiberoNo TslvStampaScontrinoArticoliInEsenzioneDisattiva TslvConvertiRestoTicketInBADisattiva TslvSospendiScontrinoDopoPrecontoDisattiva",
            "Centesimi attivi|Limite prezzo reparti disattivo|Limite prezzo libero disattivo|Stampa esenti disattiva|Resto ticket in buono disattivo|Sospendi dopo preconto disattivo",
            "CentesimiAttivi=True|LimiteImpostaPrezzoReparti=False|LimiteImpostaPrezzoLibero=False|ConvertiRestoTicketInBuonoAcquisto=False|StampaScontrinoArticoliInEsenzione=False|SospendiScontrinoDopoPreconto=False")]
        public void TastiSalvatiEMostrati(string iniziali, string tasti, string messaggi, string impostazioni)
        {
            using (Cassa cassa = new Cassa(false))
            {
                string file = Path.Combine(cassa.Cartella, "TransactionCfg.cfg");
                // '|' becomes a newline, so the file holds one key=value per line.
                File.WriteAllText(file, iniziali.Replace('|', '\n'));
                string uscita = cassa.Premi(tasti);

                foreach (string m in messaggi.Split('|'))
                    Assert.Contains("[DPL CASSIERE 1] " + m, uscita);
                foreach (string riga in impostazioni.Split('|'))
                    Assert.Contains(riga + "\n", File.ReadAllText(file));
            }
        }

        /// <summary>
        /// Department 1 has a limit of 10, so 15,00 is refused and 9,00 accepted. With
        /// MaxPrezzoLibero=20, 25,00 is refused and 15,00 accepted. With cents off, 5 means 5,00,
        /// and paying 5,00 for 2,50 leaves 2,50 change. A scan made while the scanner is off adds
        /// nothing to the 2,50 total.
        /// </summary>
        [Theory]
        [InlineData("", "TslvLimiteImpostaSuRepartiSi 1500 TslImpPrezzo 1 TslPayMax TslClear 900 TslImpPrezzo 1 TslPayMax TslContanti", "Prezzo oltre il limite", "ALIMENTARI 10%                      9,00")]
        [InlineData("MaxPrezzoLibero=20", "TslvLimiteImpostaSuLiberoSi 2500 TslImpPrezzo 0 TslMult TslClear 1500 TslImpPrezzo 0 TslMult TslContanti", "Prezzo oltre il limite", "LIBERO 22%                         15,00")]
        [InlineData("", "TslCentesimiDisattivi 100 TslMult 5 TslImpPrezzo TslContanti", "Centesimi disattivi", "RESTO                               2,50")]
        [InlineData("", "TslvDisattivaRicezioneScanner SCAN:8000000000011 TslvAttivaRicezioneScanner SCAN:8001234567890 TslContanti", "PANE", "TOTALE EURO                         2,50")]
        [InlineData("", "TslvStampaScontrinoArticoliInEsenzioneAttiva 103 TslMult 100 TslMult TslContanti", "QUOTIDIANO", "ARTICOLI ESENTI IVA")]
        [InlineData("", "TslvAggiornaDB 100 TslMult TslContanti", "Aggiornamento completato", "TOTALE EURO                         2,50")]
        public void EffettoDellImpostazioneSullaVendita(string impostazioni, string tasti, string messaggio, string riga)
        {
            using (Cassa cassa = new Cassa())
            {
                // limite del reparto 1 e un articolo esente: il caricatore non li carica
                ArchiviCassa.Sql("UPDATE Reparti SET MaxImpostazionePrezzo = 10 WHERE CodiceReparto = '1';" +
                    "INSERT INTO Reparti (CodiceReparto, DescrizioneReparto, AliquotaIva) VALUES ('3', 'GIORNALI', 0);" +
                    "INSERT INTO Articoli (CodiceArticolo, AlfaArticolo, CodiceReparto, UnitaMisura, GestisciQta, GestisciVarianti, QtaInMagazino, SottoScorta) VALUES ('103', 'QUOTIDIANO', '3', 'Pz', 0, 0, 0, 0);" +
                    "INSERT INTO PrezziDiVendita VALUES ('103', 1, 1.5, 1)");
                File.WriteAllText(Path.Combine(cassa.Cartella, "TransactionCfg.cfg"), impostazioni);
                string uscita = cassa.Premi(tasti);

                Assert.Contains("[DPL CASSIERE 1] " + messaggio, uscita);
                Assert.Contains(riga, cassa.Giornale);
                // Refused prices leave no receipt behind, so each case prints exactly one receipt.
                Assert.Single(cassa.Giornale.Split('\n'), r => r.Contains("SCONTRINO N."));
            }
        }
    }
}
