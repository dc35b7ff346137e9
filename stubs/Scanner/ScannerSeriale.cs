// Sostituisce: il driver dello scanner di codici a barre seriale. Legge dalla console le righe
// "SCAN:<dati>" (smistate da StratoFisico) e le consegna al motore con ReceiveData.
using System;

namespace VisualRetail.DriverPeriferiche.Scanner
{
    /// <summary>Scanner seriale: un evento ReceiveData per ogni lettura.</summary>
    public class ScannerSeriale
    {
        private bool _bloccato = true;

        /// <summary>Dati letti.</summary>
        public event RiceviStringa ReceiveData;

        /// <summary>Blocca le letture (dopo un errore): i codici letti vengono scartati.</summary>
        public void BloccaScanner()
        {
            _bloccato = true;
        }

        /// <summary>Riabilita le letture.</summary>
        public void SbloccaScanner()
        {
            _bloccato = false;
        }

        internal void Leggi(string dati)
        {
            if (_bloccato)
                Console.WriteLine("[SCANNER] bloccato, lettura scartata: " + dati);
            else
                ReceiveData?.Invoke(dati);
        }
    }
}
