// Sostituisce: il driver della stampante slip (preconto). Ogni riga stampata va sulla console,
// prefissata con "SLIP".
using System;

namespace VisualRetail.DriverPeriferiche.Stampanti
{
    /// <summary>Stampante slip da 40 colonne.</summary>
    public class DriverSlipPrinter
    {
        public int ColonneDiStampa { get { return 40; } }
        public bool SlipPrinterCollegata { get; private set; }

        /// <summary>Collega la stampante; 0 = OK.</summary>
        public int Collega(ref string errMsg)
        {
            SlipPrinterCollegata = true;
            return 0;
        }

        public int AperuraDocumento(ref string errMsg)
        {
            Console.WriteLine("[SLIP] ----- inizio documento -----");
            return 0;
        }

        /// <summary>Stampa una riga (anche più righe separate da a capo); evidenziata se richiesto.</summary>
        public int RigaDaStampare(string riga, bool evidenziata, ref string errMsg)
        {
            foreach (string r in riga.TrimEnd('\r', '\n').Split('\n'))
                Console.WriteLine("[SLIP] " + (evidenziata ? "*" : "") + r.TrimEnd('\r'));
            return 0;
        }

        public int ChiusuraDocumento(ref string errMsg)
        {
            Console.WriteLine("[SLIP] ----- fine documento -----");
            return 0;
        }
    }
}
