// Sostituisce: il driver dei display a due righe (display cassiere e display cliente).
// Ogni riga ricevuta viene stampata sulla console, prefissata col nome del display.
using System;

namespace VisualRetail.DriverPeriferiche.Display
{
    /// <summary>Display a due righe da 20 colonne.</summary>
    public class DriverDisplay
    {
        private readonly string _nome;

        public DriverDisplay(string nome)
        {
            _nome = nome;
        }

        public int ColonneDisplay { get { return 20; } }
        public bool CanaleDisplayAperto { get { return true; } }
        public bool CavoDisplayConnesso { get { return true; } }

        /// <summary>Cancella entrambe le righe.</summary>
        public void Clear_All()
        {
        }

        /// <summary>Scrive la riga 1 o 2; 0 = OK.</summary>
        public int SendToDisplay(int riga, string testo, bool flag)
        {
            Console.WriteLine("[" + _nome + " " + riga + "] " + testo.TrimEnd());
            return 0;
        }
    }
}
