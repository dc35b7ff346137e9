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
        private static readonly string[] PaneEAcqua = { "TslCifra_1", "TslCifra_0", "TslCifra_0", "TslMult", "SCAN:8000000000011" };

        private static string[] Righe(params string[][] gruppi)
        {
            return gruppi.SelectMany(g => g).ToArray();
        }

        private static string[] Numero(string n, string tasto)
        {
            return n.Select(c => "TslCifra_" + c).Concat(new[] { tasto }).ToArray();
        }

        [Fact]
        public void TavoloParcheggiatoRichiamatoEPagato()
        {
            using (Cassa cassa = new Cassa())
            {
                string uscita = cassa.Esegui(Righe(PaneEAcqua, Numero("5", "TslGestTavolo")));
                Assert.Contains("SALA: 0 TAVOLO:5", uscita);
                string tavolo5 = Path.Combine(cassa.Cartella, "Tavoli", "S0_T5.occupato.xml");
                Assert.True(File.Exists(tavolo5));

                // richiamato, un'altra acqua e di nuovo sul tavolo; poi il tavolo 6 mentre il 5 è attivo
                uscita = cassa.Esegui(Righe(Numero("5", "TslGestTavolo"), new[] { "SCAN:8000000000011" }, Numero("5", "TslGestTavolo"), Numero("5", "TslGestTavolo"), Numero("6", "TslGestTavolo")));
                Assert.Contains("[DPL CASSIERE 1] Tavolo già attivo", uscita);
                Assert.False(File.Exists(Path.Combine(cassa.Cartella, "Tavoli", "S0_T6.occupato.xml")));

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
                cassa.Esegui(Righe(PaneEAcqua, Numero("5", "TslGestTavolo"), new[] { "TslvSospendiScontrinoDopoPrecontoAttiva" }, Numero("5", "TslGestTavolo"), new[] { "TslStrum" }));

                Assert.Contains("DOCUMENTO NON FISCALE", cassa.Giornale);
                Assert.Contains("Da pagare:                          3.30", cassa.Giornale);
                Assert.DoesNotContain("SCONTRINO FISCALE", cassa.Giornale);
                Assert.True(File.Exists(Path.Combine(cassa.Cartella, "Tavoli", "S0_T5.preconto.xml")));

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
                string uscita = cassa.Esegui(Righe(PaneEAcqua, Numero("3", "TslConto"), new[] { "TslContanti" }));
                Assert.Contains("DIVISONE PER 3", uscita);
                Assert.Contains("DIVISIONE CONTO: 3 x 1.10", cassa.Giornale);
                Assert.Contains("TOTALE EURO                         3,30", cassa.Giornale);

                // una seconda divisione dello stesso conto è rifiutata
                uscita = cassa.Esegui(Righe(PaneEAcqua, Numero("3", "TslConto"), Numero("2", "TslConto")));
                Assert.Contains("[DPL CASSIERE 1] Operazione non consentita", uscita);
                Assert.DoesNotContain("DIVISONE PER 2", uscita);
            }
        }

        [Fact]
        public void OmbrelloneParcheggiatoERichiamato()
        {
            using (Cassa cassa = new Cassa())
            {
                string uscita = cassa.Esegui(Righe(PaneEAcqua, Numero("12", "TslvPostazioneOmbrellone")));
                Assert.Contains("FILA: 0 OMBRELLONE:12", uscita);
                Assert.True(File.Exists(Path.Combine(cassa.Cartella, "Ombrelloni", "F0_O12.occupato.xml")));

                cassa.Esegui(Righe(Numero("12", "TslvPostazioneOmbrellone"), new[] { "TslContanti" }));
                Assert.Contains("TOTALE EURO                         3,30", cassa.Giornale);
                Assert.False(File.Exists(Path.Combine(cassa.Cartella, "Ombrelloni", "F0_O12.occupato.xml")));
            }
        }
    }
}
