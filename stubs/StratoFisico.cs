// Sostituisce: lo strato fisico delle periferiche (StratoFisico) con i dispositivi di input
// (tasti del touch screen, scanner) e i driver di output (stampante fiscale, display cassiere e
// cliente, stampante slip). Nessun dispositivo vero: l'input arriva dalla console, l'output va
// sulla console (e, per la stampante fiscale, nel giornale dell'emulatore).
using System;
using VisualRetail.DriverPeriferiche.Display;
using VisualRetail.DriverPeriferiche.FPU;
using VisualRetail.DriverPeriferiche.Scanner;
using VisualRetail.DriverPeriferiche.Stampanti;
using VisualRetail.DriverPeriferiche.Tastiere;
using VisualRetail.DriverPeriferiche.TOUCH;

namespace VisualRetail.DriverPeriferiche
{
    /// <summary>Tasto ricevuto da una tastiera o dal touch screen.</summary>
    public delegate void RiceviComando(ElencoTastiComando tasto);

    /// <summary>Dati ricevuti come testo (scanner, stringhe del touch screen).</summary>
    public delegate void RiceviStringa(string dati);

    /// <summary>
    /// Strato fisico: dà accesso ai dispositivi di input e ai driver di output.
    /// Un solo thread legge la console, una riga per evento:
    /// <list type="bullet">
    /// <item>il nome di un tasto di <see cref="ElencoTastiComando"/> → Input.Touchscreen.ReceiveData;</item>
    /// <item>"SCAN:" seguito dai dati letti → Input.Scanner.ReceiveData;</item>
    /// <item>"TXT:" seguito da un testo → Input.Touchscreen.ReceiveString.</item>
    /// </list>
    /// La lettura la avvia il programma (AttendiFineInput) quando il motore ha finito di avviarsi,
    /// così nessun evento arriva prima che i gestori siano collegati; la fine dell'input la termina.
    /// Le righe vanno allo strato fisico creato per ultimo.
    /// </summary>
    public class StratoFisico
    {
        #region Lettura della console
        private static StratoFisico _attivo;

        /// <summary>Legge la console, un evento per riga, fino alla fine dell'input (il programma resta attivo fino ad allora).</summary>
        public static void AttendiFineInput()
        {
            string riga;
            while ((riga = Console.In.ReadLine()) != null)
            {
                riga = riga.Trim();
                if (riga.Length == 0)
                    continue;
                StratoFisico sf = _attivo;
                try
                {
                    ElencoTastiComando tasto;
                    if (riga.StartsWith("SCAN:"))
                        sf.Input.Scanner.Leggi(riga.Substring(5));
                    else if (riga.StartsWith("TXT:"))
                        sf.Input.Touchscreen.InviaTesto(riga.Substring(4));
                    else if (char.IsLetter(riga[0]) && Enum.TryParse(riga, out tasto))
                        sf.Input.Touchscreen.InviaTasto(tasto);
                    else
                        Console.WriteLine("[INPUT] riga non riconosciuta: " + riga);
                }
                catch (Exception e)
                {
                    Console.WriteLine("[INPUT] errore nella gestione di '" + riga + "': " + e);
                }
            }
        }
        #endregion

        public StratoFisico()
        {
            Input = new Ingressi();
            Output = new Uscite();
            _attivo = this;
        }

        public Ingressi Input { get; private set; }
        public Uscite Output { get; private set; }

        /// <summary>Segnale acustico di errore.</summary>
        public static void ErroreAcustico()
        {
            Console.WriteLine("[CICALINO] beep di errore");
        }

        /// <summary>Dispositivi di input.</summary>
        public class Ingressi
        {
            public PannelloTouch Touchscreen { get; } = new PannelloTouch();
            public ScannerSeriale Scanner { get; } = new ScannerSeriale();
        }

        /// <summary>Driver di output.</summary>
        public class Uscite
        {
            /// <summary>Stampante fiscale; il motore la sostituisce con l'emulatore se manca la licenza.</summary>
            public DriverFPU driverFPU { get; set; } = new DriverFPUEmulatore();
            public DriverDisplay driverDplCassiere { get; } = new DriverDisplay("DPL CASSIERE");
            public DriverDisplay driverDplCliente { get; } = new DriverDisplay("DPL CLIENTE");
            public DriverSlipPrinter driverSlipPrinter { get; } = new DriverSlipPrinter();
            /// <summary>Vero se il preconto va sulla stampante slip invece che sulla stampante fiscale.</summary>
            public bool SlipPrinterAttiva { get; set; }
        }
    }
}
