/*
 * Adds to the operator base type a transaction-activity flag, initialised to false.
 */
using vrcorelib;

namespace SaleEngineLibrary
{
    public class OperatoreTransazione : Operatori
    {
        public OperatoreTransazione()
        {
            this.AttivoInTransazione = false;
        }

        public bool AttivoInTransazione { get; set; }
    }
}
