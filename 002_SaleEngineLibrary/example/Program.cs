using System;
using SaleEngineLibrary;
using VisualRetail.DriverPeriferiche;

namespace Esempio
{
    /// <summary>
    /// Avvia il motore della cassa come il suo front-end: codice e password dell'operatore dagli
    /// argomenti. I dispositivi sostitutivi leggono tasti e letture dello scanner dalla console;
    /// il programma resta attivo finché l'input non finisce.
    /// </summary>
    static class Program
    {
        static void Main(string[] args)
        {
            TransactionActivity cassa = new TransactionActivity(args.Length > 0 ? args[0] : null, args.Length > 1 ? args[1] : null);
            StratoFisico.AttendiFineInput();
            Environment.Exit(0);
        }
    }
}
