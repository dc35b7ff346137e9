using System;
using System.Windows.Forms;

namespace VRCaricaArchivi
{
    static class Program
    {
        /// <summary>
        /// Punto di ingresso: apre la finestra di caricamento degli archivi.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new Form1());
        }
    }
}
