// Sostituisce: il canale verso il front-end touch screen (TouchScreen.InviaAlTouch) e il touch
// screen come dispositivo di input (PannelloTouch: tasti e testi letti dalla console tramite
// StratoFisico). Ciò che il motore invia al touch viene stampato sulla console.
using System;
using System.Linq;
using System.Text;
using CommonLibrary;
using VisualRetail.DriverPeriferiche.Tastiere;

namespace VisualRetail.DriverPeriferiche.TOUCH
{
    /// <summary>Tipo di messaggio al touch usato dalla gestione dei conti divisi.</summary>
    public enum TipoDatiTOUCH
    {
        DisabilitaPannelloTouch,
        InviaComandoPerPannello
    }

    /// <summary>Canale verso il front-end touch screen.</summary>
    public static class TouchScreen
    {
        public enum TipoMsg { TastoAzzeraCreditoAbilitato, CassaChiusa, CassaAperta }

        public enum NumeroTasto
        {
            /// <summary>Pannello del conto (8), come in TransactionActivity.FatturazioneSlaveTavoli.cs e .DivisioneContoPalmari.cs.</summary>
            CHIUDI = 8
        }

        public enum TipoAscii { VisualizzaTotaliCasse }

        /// <summary>Invia un messaggio al touch: tipo, codice (canale o comando) e dati.</summary>
        public static void InviaAlTouch(EnumTipo tipo, byte codice, byte[] dati)
        {
            // I contatori (Echoes) portano numeri, gli altri tipi testo o booleani.
            Scrivi(tipo.ToString(), codice, dati, tipo == EnumTipo.Echoes);
        }

        public static void InviaAlTouch(TipoDatiTOUCH tipo, byte codice, byte[] dati)
        {
            Scrivi(tipo.ToString(), codice, dati, false);
        }

        private static void Scrivi(string tipo, byte codice, byte[] dati, bool numerico)
        {
            string testo;
            if (!numerico && dati.Length > 1 && dati.All(b => b >= 32 || b == 13 || b == 10))
                testo = Encoding.UTF8.GetString(dati).Replace("\r\n", " | ").Replace("\n", " | ");
            else if (dati.Length == 1)
                testo = BitConverter.ToBoolean(dati, 0).ToString();
            else if (dati.Length == 4)
                testo = BitConverter.ToInt32(dati, 0).ToString();
            else if (dati.Length == 8)
                testo = BitConverter.ToDouble(dati, 0).ToString();
            else
                testo = BitConverter.ToString(dati);
            Console.WriteLine("[TOUCH] " + tipo + " " + codice + ": " + testo);
        }
    }

    /// <summary>Touch screen come dispositivo di input.</summary>
    public class PannelloTouch
    {
        /// <summary>Tasto premuto.</summary>
        public event RiceviComando ReceiveData;

        /// <summary>Testo inviato dal touch.</summary>
        public event RiceviStringa ReceiveString;

        internal void InviaTasto(ElencoTastiComando tasto)
        {
            ReceiveData?.Invoke(tasto);
        }

        internal void InviaTesto(string testo)
        {
            ReceiveString?.Invoke(testo);
        }
    }
}
