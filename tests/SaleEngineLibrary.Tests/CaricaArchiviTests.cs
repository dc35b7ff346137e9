using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Mono.Data.Sqlite;
using StruttureDati;
using VRCaricaArchivi;
using vrdbInterface;
using Xunit;

namespace SaleEngineLibrary.Tests
{
    /// <summary>
    /// Il caricatore archivi (003) come lo usa una persona: file scelto, Start, lavagna e database.
    /// </summary>
    [Collection("Database")]
    public class CaricaArchiviTests
    {
        internal static string Dati(string nome)
        {
            return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dati", nome);
        }

        /// <summary>
        /// Apre Form1, imposta file e "Azzera db", preme Start e attende la fine; restituisce la lavagna.
        /// Con chiudi, prova anche a chiudere la finestra mentre l'importazione è in corso.
        /// </summary>
        internal static string Importa(string file, bool azzera, bool chiudi = false)
        {
            string lavagna = null;
            Thread t = new Thread(() =>
            {
                using (Form1 f = new Form1())
                {
                    Func<string, Control> c = n => f.Controls.Find(n, true)[0];
                    c("textBoxFileDaImportare").Text = file;
                    ((CheckBox)c("checkBoxAzzeraDB")).Checked = azzera;
                    System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 100 };
                    timer.Tick += (s, e) =>
                    {
                        if (chiudi && !c("buttonStart").Enabled) { chiudi = false; f.Close(); }
                        if (c("buttonStart").Enabled && c("buttonClose").Enabled && c("richTextBoxLavagna").Text.Length > 0)
                        {
                            timer.Stop();
                            lavagna = c("richTextBoxLavagna").Text;
                            f.Close();
                        }
                    };
                    f.Shown += (s, e) => { ((Button)c("buttonStart")).PerformClick(); timer.Start(); };
                    Application.Run(f);
                }
            });
            t.SetApartmentState(ApartmentState.STA);
            t.Start();
            Assert.True(t.Join(60000), "importazione non terminata");
            return lavagna;
        }

        internal static List<string> Righe(string sql)
        {
            List<string> righe = new List<string>();
            using (SqliteConnection conn = new SqliteConnection("Data Source=" + InterfacciaDB.PathDb()))
            {
                conn.Open();
                using (SqliteCommand cmd = new SqliteCommand(sql, conn))
                using (SqliteDataReader dr = cmd.ExecuteReader())
                    while (dr.Read())
                        righe.Add(string.Join("|", Enumerable.Range(0, dr.FieldCount).Select(i => Convert.ToString(dr.GetValue(i), System.Globalization.CultureInfo.InvariantCulture))));
            }
            return righe;
        }

        [Theory]
        [InlineData("prova.xlsx")]
        [InlineData("prova.xls")]
        public void ImportaRepartiArticoliEBarcode(string file)
        {
            string lavagna = Importa(Dati(file), true);

            Assert.Contains("Reparti caricati 3", lavagna);   // intestazione e codice "x" scartati; il 2 ripetuto resta nella lista
            Assert.Contains("Articoli caricati 4", lavagna);  // intestazione e descrizione vuota scartate
            Assert.Contains("Operazione terminata", lavagna);
            // il reparto ripetuto è scritto una volta, con la prima descrizione
            Assert.Equal(new[] { "1|ALIMENTARI|10", "2|BEVANDE|22" }, Righe("SELECT CodiceReparto, DescrizioneReparto, AliquotaIva FROM Reparti ORDER BY 1"));
            // l'articolo del reparto 9, che non esiste, non è scritto; quello a peso ha prezzo 1, Kg e due decimali
            Assert.Equal(new[] { "100|PANE|1|Pz|0|2.5", "101|ACQUA|2|Pz|0|0.8", "102|FORMAGGIO PESO|1|Kg|2|1" },
                Righe("SELECT a.CodiceArticolo, AlfaArticolo, CodiceReparto, UnitaMisura, NumeroDecimali, PrezzoDiVendita FROM Articoli a JOIN PrezziDiVendita p ON p.CodiceArticolo = a.CodiceArticolo AND p.PrezzoDiVenditaPredefinito = 1 ORDER BY 1"));
            // solo gli articoli con un EAN
            Assert.Equal(new[] { "8000000000011|101", "8001234567890|100" }, Righe("SELECT CodiceEAN, CodiceArticolo FROM CodiciEAN ORDER BY 1"));
        }

        [Fact]
        public void ArticoloEsistenteCambiaSoloDescrizioneEPrezzo()
        {
            Importa(Dati("prova.xlsx"), true);
            using (SqliteConnection conn = new SqliteConnection("Data Source=" + InterfacciaDB.PathDb()))
            {
                conn.Open();
                new SqliteCommand("UPDATE Articoli SET AlfaArticolo = 'VECCHIO', CodiceReparto = '2', QtaInMagazino = 7 WHERE CodiceArticolo = '100';" +
                    "UPDATE PrezziDiVendita SET PrezzoDiVendita = 9 WHERE CodiceArticolo = '100'", conn).ExecuteNonQuery();
            }

            Assert.Contains("Operazione terminata", Importa(Dati("prova.xlsx"), false));

            Assert.Equal(new[] { "PANE|2|7|2.5" }, Righe("SELECT AlfaArticolo, CodiceReparto, QtaInMagazino, PrezzoDiVendita FROM Articoli a " +
                "JOIN PrezziDiVendita p ON p.CodiceArticolo = a.CodiceArticolo WHERE a.CodiceArticolo = '100'"));
        }

        [Fact]
        public void XlsMaiuscoloTipoEDecimaliNonInteriPrezzoConMigliaia()
        {
            // estensione maiuscola: è la cartella binaria di prova.xls
            string xls = Path.Combine(Path.GetTempPath(), "PROVA_CARICA.XLS");
            File.Copy(Dati("prova.xls"), xls, true);
            Assert.Contains("Operazione terminata", Importa(xls, true));

            string lavagna = Importa(Dati("non_interi.xlsx"), true);
            Assert.Contains("Articoli caricati 2", lavagna);
            // tipo 2,5: generico (Pz, 0 decimali); decimali 1,5 su un articolo a peso: i 2 del tipo
            Assert.Equal(new[] { "200|0|Pz|0", "201|1|Kg|2" }, Righe("SELECT CodiceArticolo, Tipologia, UnitaMisura, NumeroDecimali FROM Articoli ORDER BY 1"));
            // testo con i separatori delle migliaia e dei decimali
            Assert.Equal(1234.5m, VRCaricaArchivi.Excell.CommonElements.ConvertToDecimal(1234.5.ToString("N2")));
        }

        [Fact]
        public void ChiusuraDuranteImportazioneAttendeLaFine()
        {
            Assert.Contains("Operazione terminata", Importa(Dati("prova.xlsx"), true, true));
        }

        [Fact]
        public void FileMancanteMostraErroreEScriveIlLog()
        {
            string log = DateTime.Today.ToString("yyyyMMdd") + "_Importlog.txt";
            if (File.Exists(log)) File.Delete(log);

            string lavagna = Importa(Dati("non_esiste.xlsx"), false);

            Assert.Contains("ERRORE", lavagna);
            Assert.DoesNotContain("Articoli caricati", lavagna);
            Assert.Contains("non_esiste.xlsx", File.ReadAllText(log));
        }
    }
}
