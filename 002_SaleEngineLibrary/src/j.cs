using System;

namespace SaleEngineLibrary
{
    /// <summary>
    /// Coppia sorgente/destinazione di un'unione (file ricevuto dal master e file della cassa da sostituire).
    /// </summary>
    public class j<TS, TD>
    {
        public TS fsource { get; private set; }
        public TD fdest { get; private set; }

        public j(TS fsource, TD fdest)
        {
            this.fsource = fsource;
            this.fdest = fdest;
        }
    }
}
