/*
 * Drives a Cassa with the same archive rows as the cash tests, where customer 71 is ROSSI SRL. The
 * tests cover a customer identified at the scanner by tax code or VAT number, invoice printing for
 * an invoice customer, refusal of an unknown code, and end-of-month invoicing. In that last case
 * sales saved for customer 71 become files in the Fatturazione folder and are merged into one
 * invoice. A credit note is refused after a receipt.
 */
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;

namespace SaleEngineLibrary.Tests
{
    /// <summary>
    /// Cliente della fattura (per codice, codice fiscale o partita IVA allo scanner), fatturazione di
    /// fine mese dagli scontrini salvati per il cliente, nota di credito.
    /// </summary>
    [Collection("Database")]
    public class FattureTests : System.IDisposable
    {
        readonly Cassa _cassa = new Cassa();

        public FattureTests()
        {
            ArchiviCassa.Carica();
        }

        public void Dispose()
        {
            ArchiviCassa.Pulisci();
            _cassa.Dispose();
        }

        /// <summary>
        /// An 11-digit code lands in the P.IVA field and a 16-character code in the C.F. field. The
        /// other field stays empty in each case.
        /// </summary>
        [Theory]
        [InlineData("SCAN:BNCLCU75C12F205G", "CLIENTE P.IVA  C.F. BNCLCU75C12F205G")]
        [InlineData("SCAN:01234567897", "CLIENTE P.IVA 01234567897 C.F. ")]
        public void ClienteSulloScontrino(string cliente, string riga)
        {
            _cassa.Premi(cliente + " 100 TslMult SCAN:8000000000011 TslContanti");

            Assert.Contains(riga, _cassa.Giornale);
            // The customer line does not change the sale: 100 TslMult plus the scanned item still
            // totals 3,30.
            Assert.Contains("TOTALE EURO                         3,30", _cassa.Giornale);
        }

        [Fact]
        public void ClienteAFatturaStampaLaFatturaPoiLoScontrino()
        {
            // The invoice is printed for the first sale. The second sale afterwards is printed as
            // a normal fiscal receipt with PANE at 2,50.
            _cassa.Premi("71 TslvAttivaClienteAFattura 100 TslMult SCAN:8000000000011 TslContanti 100 TslMult TslContanti");

            // The header is taken field by field from the Clienti row of customer 71.
            Assert.Contains("FATTURA\nROSSI SRL\nVIA ROMA 10\n00100 ROMA RM IT\nP.IVA 01234567897 C.F. 01234567897", _cassa.Giornale);
            Assert.Contains("TOTALE EURO                         3,30\nCONTANTI                            3,30\n", _cassa.Giornale);
            Assert.Contains("FATTURA N. 1\n", _cassa.Giornale);
            Assert.Contains("SCONTRINO FISCALE\nPANE 10%                            2,50\n", _cassa.Giornale);
        }

        [Fact]
        public void ClienteInesistenteRifiutato()
        {
            // Code 79 has no row in Clienti. After Clear the sale goes through with no customer
            // line.
            string uscita = _cassa.Premi("79 TslvAttivaClienteAFattura TslClear 100 TslMult TslContanti");

            Assert.Contains("[DPL CASSIERE 1] Dato non valido", uscita);
            Assert.DoesNotContain("CLIENTE", _cassa.Giornale);
            Assert.Contains("TOTALE EURO                         2,50", _cassa.Giornale);
        }

        [Fact]
        public void FatturaDiFineMeseDagliScontriniSalvati()
        {
            string cartella = Path.Combine(_cassa.Cartella, "Fatturazione");
            _cassa.Premi("71 TslvAttivaClienteAScontrino 100 TslMult SCAN:8000000000011 TslContanti");
            Thread.Sleep(1100);   // il file dello scontrino salvato prende il nome dai secondi della vendita
            _cassa.Premi("71 TslvAttivaClienteAScontrino 2 TslQta 100 TslMult TslContanti");
            // One .fat file per saved sale. The pause keeps the two names distinct.
            Assert.Equal(2, Directory.GetFiles(cartella, "CLI_71_*.fat").Length);
            Assert.Equal(2, _cassa.Giornale.Split('\n').Count(r => r.Contains("RICEVUTA SCONTRINO DA FATTURARE")));

            // Code 74 has no saved receipts, so nothing is invoiced for it before Clear and the
            // request for 71.
            string uscita = _cassa.Premi("74 TslvCaricaScontriniDaFatturare TslClear 71 TslvCaricaScontriniDaFatturare");

            Assert.Contains("[DPL CASSIERE 1] Nessuna fattura da emettere", uscita);
            string fattura = _cassa.Giornale.Substring(_cassa.Giornale.IndexOf("FATTURA\n"));
            Assert.Contains("ROSSI SRL", fattura);
            // The first sale had 1 PANE plus ACQUA and the second had 2 PANE, so 3 x 2,50 = 7,50
            // and 7,50 + 0,80 = 8,30.
            Assert.Contains("  3 x PANE 10%                      7,50", fattura);
            Assert.Contains("ACQUA 22%                           0,80", fattura);
            Assert.Contains("TOTALE EURO                         8,30", fattura);
            // The saved files are removed once they are invoiced.
            Assert.Empty(Directory.GetFiles(cartella, "*.fat"));
        }

        [Fact]
        public void NotaDiCreditoDopoLoScontrinoRifiutata()
        {
            // Il tasto reinizializza lo scontrino appena stampato (InizializzaSct), che torna Nuovo:
            // EffettuaNotaDiCredito lo rifiuta.
            string uscita = _cassa.Premi("100 TslMult TslContanti TslvNotaCredito");

            Assert.Contains("[DPL CASSIERE 1] Sequenza errata", uscita);
        }
    }
}
