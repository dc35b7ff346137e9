using System;
using Xunit;

namespace SaleEngineLibrary.Tests
{
    /// <summary>
    /// Le vendite fatte alla cassa come le fa un cassiere, attraverso l'esempio.
    /// </summary>
    [Collection("Database")]
    public class VenditaTests
    {
        [Fact]
        public void VenditaPerCodiceEScannerPagataInContanti()
        {
            using (Cassa cassa = new Cassa())
            {
                string uscita = cassa.Esegui("TslCifra_1", "TslCifra_0", "TslCifra_0", "TslMult", "SCAN:8000000000011", "TslContanti");

                Assert.True(uscita.Contains("[DPL CASSIERE 1] PANE"), uscita);
                Assert.Contains("PANE 10%                            2,50", cassa.Giornale);
                Assert.Contains("ACQUA 22%                           0,80", cassa.Giornale);
                Assert.Contains("TOTALE EURO                         3,30", cassa.Giornale);
            }
        }
    }
}
