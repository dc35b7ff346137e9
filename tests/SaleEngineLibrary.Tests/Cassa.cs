using System;
using System.Diagnostics;
using System.IO;
using vrdbInterface;
using Xunit;

namespace SaleEngineLibrary.Tests
{
    /// <summary>
    /// La cassa come la avvia il suo utente: l'esempio (Esempio.exe) in una cartella propria, con
    /// tasti e letture dello scanner sull'input standard, sul database dei test caricato dal
    /// caricatore archivi.
    /// </summary>
    public class Cassa : IDisposable
    {
        public string Cartella { get; private set; }

        /// <summary>Millisecondi di attesa dopo l'ultima riga prima di chiudere l'input (per i timer della cassa).</summary>
        public int Attesa { get; set; }

        public Cassa(bool caricaArchivi = true)
        {
            if (caricaArchivi)
            {
                // Ogni cassa parte da un database nuovo: niente righe lasciate da altri test.
                foreach (string db in Directory.GetFiles(Path.GetDirectoryName(InterfacciaDB.PathDb()), "*.db*"))
                    File.Delete(db);
                CaricaArchiviTests.Importa(CaricaArchiviTests.Dati("prova.xlsx"), true);
            }
            Cartella = Path.Combine(Path.GetTempPath(), "cassa_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Cartella);
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            foreach (string f in Directory.GetFiles(bin))
                if (f.EndsWith(".dll") || f.EndsWith("Esempio.exe") || f.EndsWith(".txt"))
                    File.Copy(f, Path.Combine(Cartella, Path.GetFileName(f)));
            File.WriteAllText(Path.Combine(Cartella, "Esempio.exe.config"),
                "<configuration><appSettings><add key=\"PercorsoDB\" value=\"" + InterfacciaDB.PathDb() + "\" /></appSettings></configuration>");
        }

        /// <summary>
        /// Avvia la cassa, le scrive le righe (un tasto o "SCAN:codice" per riga) e restituisce quanto ha mostrato.
        /// </summary>
        public string Esegui(params string[] righe)
        {
            ProcessStartInfo psi = new ProcessStartInfo("mono", "Esempio.exe")
            {
                WorkingDirectory = Cartella,
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            psi.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (Process p = Process.Start(psi))
            {
                var errore = p.StandardError.ReadToEndAsync();
                foreach (string r in righe)
                    p.StandardInput.WriteLine(r);
                System.Threading.Thread.Sleep(Attesa);
                p.StandardInput.Close();
                string uscita = p.StandardOutput.ReadToEnd();
                Assert.True(p.WaitForExit(60000), "la cassa non è terminata");
                return uscita + errore.Result;
            }
        }

        /// <summary>Il giornale della stampante fiscale (emulatore).</summary>
        public string Giornale
        {
            get
            {
                string f = Path.Combine(Cartella, "FPU_giornale.txt");
                return File.Exists(f) ? File.ReadAllText(f) : string.Empty;
            }
        }

        public void Dispose()
        {
            try { Directory.Delete(Cartella, true); } catch { }
        }
    }
}
