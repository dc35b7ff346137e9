using StruttureDati;
using Xunit;

namespace SaleEngineLibrary.Tests
{
    /// <summary>
    /// Codice fiscale e partita IVA letti dallo scanner (RiceviDaScanner → DeterminaTipo) o impostati
    /// per il cliente (CheckCodiceFiscale, ControllaPartitaIva): il carattere o la cifra di controllo decide.
    /// </summary>
    public class VerificaDatiFiscaliTests
    {
        [Theory]
        [InlineData("RSSMRA85T10A562S")]
        [InlineData("rssmra85t10a562s")]
        [InlineData("RSSMRA85T10A56NH")]
        public void CodiceFiscaleValidoEPersonaFisica(string cf)
        {
            Assert.True(VerificaDatiFiscali.CheckCodiceFiscale(cf));
            Assert.Equal(VerificaDatiFiscali.Tipo.PersonaFisica, VerificaDatiFiscali.DeterminaTipo(cf, "IT"));
        }

        [Theory]
        [InlineData("RSSMRA85T10A562T")]
        [InlineData("RSSMRA85Z10A562S")]
        [InlineData("1234567890123456")]
        public void CodiceFiscaleErratoRifiutato(string cf)
        {
            Assert.False(VerificaDatiFiscali.CheckCodiceFiscale(cf));
            Assert.Equal(VerificaDatiFiscali.Tipo.Sconosciuto, VerificaDatiFiscali.DeterminaTipo(cf, "IT"));
        }

        [Fact]
        public void PartitaIvaValidaEPersonaGiuridica()
        {
            Assert.True(VerificaDatiFiscali.ControllaPartitaIva("00743110157", "IT"));
            Assert.Equal(VerificaDatiFiscali.Tipo.PersonaGiuridica, VerificaDatiFiscali.DeterminaTipo("00743110157", "IT"));
        }

        [Theory]
        [InlineData("00743110158")]
        [InlineData("0074311015A")]
        public void PartitaIvaErrataRifiutata(string piva)
        {
            Assert.False(VerificaDatiFiscali.ControllaPartitaIva(piva, "IT"));
            // Un codice a barre di 11 cifre che non è una partita IVA va alla vendita.
            Assert.Equal(VerificaDatiFiscali.Tipo.Sconosciuto, VerificaDatiFiscali.DeterminaTipo(piva, "IT"));
        }
    }
}
