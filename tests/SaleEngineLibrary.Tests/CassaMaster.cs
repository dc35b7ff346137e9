using System;
using System.IO;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using Mono.Data.Sqlite;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using SaleEngineLibrary;
using VisualRetail.DriverPeriferiche;
using VisualRetail.DriverPeriferiche.TOUCH;

namespace SaleEngineLibrary.Tests
{
    [Xunit.CollectionDefinition("Database")]
    public class CollezioneDatabase : Xunit.ICollectionFixture<CassaMaster.Chiusura> { }

    /// <summary>
    /// La cassa master con i servizi del ristorante avviati "subito dietro il controllo" della licenza
    /// ristorante (che qui non è mai valida): l'esempio gira in un dominio con la cartella di una
    /// <see cref="Cassa"/> e un proprio database; i test chiamano StartServerPalmari (la porta 4444
    /// del listener), StartInvioCentriProduzione e StartNotificheConto, come farebbe StartVRRistora.
    /// Uno per processo di test, chiuso a fine collezione.
    /// </summary>
    public class CassaMaster : IDisposable
    {
        private static CassaMaster _istanza;
        public static CassaMaster Avviata { get { return _istanza ?? (_istanza = new CassaMaster()); } }

        public Cassa Cassa { get; private set; }
        public string Db { get; private set; }
        private readonly Motore _motore;
        private readonly AppDomain _dominio;

        private CassaMaster()
        {
            Cassa = new Cassa();
            Db = Path.Combine(Cassa.Cartella, "archivi.db");
            File.Copy(vrdbInterface.InterfacciaDB.PathDb(), Db);
            File.WriteAllText(Path.Combine(Cassa.Cartella, "Esempio.exe.config"),
                "<configuration><appSettings><add key=\"PercorsoDB\" value=\"" + Db + "\" /></appSettings></configuration>");
            // centri di produzione (come l'amministratore): ALIMENTARI in cucina, prefincato; BEVANDE al bar
            Sql(Db, "INSERT INTO CentriDiProduzione (Codice, Descrizione, IndirizzoIP, PortaTCP, NumCopie) VALUES ('1', 'CUCINA', '127.0.0.1', 9101, 1), ('2', 'BAR', '127.0.0.1', 9102, 1)");
            Sql(Db, "UPDATE Reparti SET CodiceCProd = CASE CodiceReparto WHEN '1' THEN '1' ELSE '2' END, PreFincaSuCentroDiProduzione = CASE CodiceReparto WHEN '1' THEN 1 ELSE 0 END");
            AppDomain d = _dominio = AppDomain.CreateDomain("master", null, new AppDomainSetup
            {
                ApplicationBase = Cassa.Cartella,
                ConfigurationFile = Path.Combine(Cassa.Cartella, "Esempio.exe.config")
            });
            _motore = (Motore)d.CreateInstanceAndUnwrap(typeof(Motore).Assembly.FullName, typeof(Motore).FullName);
            _motore.Avvia();
        }

        /// <summary>Quanto il motore master ha scritto sulla console (display, touch, stampanti di cucina).</summary>
        public string Uscita { get { return _motore.Uscita; } }

        /// <summary>Esegue un comando SQL (con parametri @p0..) sul database del master, come l'amministratore.</summary>
        public void Sql(string sql, params object[] valori)
        {
            Sql(Db, sql, valori);
        }

        /// <summary>Esegue un comando SQL (con parametri @p0..) sul database indicato; restituisce il primo valore.</summary>
        public static object Sql(string db, string sql, params object[] valori)
        {
            using (SqliteConnection c = new SqliteConnection("Data Source=" + db))
            {
                c.Open();
                using (SqliteCommand cmd = new SqliteCommand(sql, c))
                {
                    for (int i = 0; i < valori.Length; i++)
                        cmd.Parameters.AddWithValue("@p" + i, valori[i]);
                    return cmd.ExecuteScalar();
                }
            }
        }

        /// <summary>
        /// Il peer (palmare o cassa slave): un pacchetto [T][L big-endian][V] su 127.0.0.1:4444, poi
        /// legge fino alla chiusura; restituisce V del primo record della risposta (null se nessuna).
        /// </summary>
        public static string Invia(byte t, string v)
        {
            List<byte[]> r = Risposta(t, v);
            return r.Count > 0 ? Encoding.UTF8.GetString(r[0]) : null;
        }

        /// <summary>I record [T][L][V] della risposta al pacchetto, ciascuno come V.</summary>
        public static List<byte[]> Risposta(byte t, string v)
        {
            byte[] dati = Encoding.UTF8.GetBytes(v);
            byte[] l = BitConverter.GetBytes(dati.Length);
            Array.Reverse(l);
            using (TcpClient c = new TcpClient())
            {
                c.ReceiveTimeout = 20000;
                c.Connect("127.0.0.1", 4444);
                NetworkStream ns = c.GetStream();
                ns.WriteByte(t);
                ns.Write(l, 0, 4);
                ns.Write(dati, 0, dati.Length);
                MemoryStream ms = new MemoryStream();
                ns.CopyTo(ms);
                byte[] r = ms.ToArray();
                List<byte[]> record = new List<byte[]>();
                for (int i = 0; i + 5 <= r.Length && r[i] == t; )
                {
                    int lr = (r[i + 1] << 24) | (r[i + 2] << 16) | (r[i + 3] << 8) | r[i + 4];
                    if (i + 5 + lr > r.Length)
                        break;
                    record.Add(r.Skip(i + 5).Take(lr).ToArray());
                    i += 5 + lr;
                }
                return record;
            }
        }

        /// <summary>Attende (al più 15 s) che la condizione sia vera.</summary>
        public static bool Attendi(Func<bool> condizione)
        {
            for (int i = 0; i < 150 && !condizione(); i++)
                Thread.Sleep(100);
            return condizione();
        }

        /// <summary>Ferma il master (il listener scrive la sua interruzione nel log della cartella corrente) e ne cancella la cartella.</summary>
        public void Dispose()
        {
            string corrente = Directory.GetCurrentDirectory();
            Directory.SetCurrentDirectory(Cassa.Cartella);
            try { AppDomain.Unload(_dominio); } catch { }
            Directory.SetCurrentDirectory(corrente);
            Cassa.Dispose();
            _istanza = null;
        }

        /// <summary>A fine collezione chiude il master, se è stato avviato.</summary>
        public class Chiusura : IDisposable
        {
            public void Dispose()
            {
                if (_istanza != null)
                    _istanza.Dispose();
            }
        }

        /// <summary>Manda al master righe d'input (tasti, SCAN:, TXT:), come la sua console.</summary>
        public void Tasti(params string[] righe)
        {
            _motore.Tasti(righe);
        }

        /// <summary>Il metodo pubblico MigrazioneTavolo del motore (sala 0): "OK" o il messaggio d'errore.</summary>
        public string MigrazioneTavolo(int da, int a)
        {
            return _motore.MigrazioneTavolo(da, a);
        }

        /// <summary>Stampante slip attiva o no (la licenza la disattiva all'avvio).</summary>
        public void SlipPrinter(bool attiva)
        {
            _motore.SlipPrinter(attiva);
        }

        /// <summary>
        /// L'esempio nel dominio del master: la sua console è una coda di righe (mai chiusa, così il
        /// programma resta attivo) e un testo letto dai test.
        /// </summary>
        public class Motore : MarshalByRefObject
        {
            private readonly StringWriter _uscita = new StringWriter();
            private readonly Coda _ingresso = new Coda();
            private TransactionActivity _ta;
            private StratoFisico _sf;

            public string Uscita { get { lock (_uscita) return _uscita.ToString(); } }

            public void Tasti(string[] righe)
            {
                foreach (string r in righe)
                    _ingresso.Righe.Add(r);
                // la riga vuota è ignorata dall'esempio: quando è letta, le precedenti sono state eseguite
                _ingresso.Righe.Add(string.Empty);
                CassaMaster.Attendi(() => _ingresso.Righe.Count == 0 && _ingresso.InAttesa);
            }

            public void Avvia()
            {
                Console.SetOut(TextWriter.Synchronized(_uscita));
                Console.SetIn(_ingresso);
                new Thread(() => AppDomain.CurrentDomain.ExecuteAssembly(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Esempio.exe"))) { IsBackground = true }.Start();
                CassaMaster.Attendi(() => _ingresso.InAttesa);
                // il motore è il destinatario dei tasti dello strato fisico attivo
                _sf = (StratoFisico)typeof(StratoFisico).GetField("_attivo", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
                PannelloTouch touch = _sf.Input.Touchscreen;
                Delegate gestore = (Delegate)typeof(PannelloTouch).GetField("ReceiveData", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(touch);
                TransactionActivity ta = _ta = (TransactionActivity)gestore.GetInvocationList().Select(g => g.Target).First(t => t is TransactionActivity);
                // subito dietro il controllo della licenza ristorante (StartVRRistora)
                MethodInfo server = typeof(TransactionActivity).GetMethod("StartServerPalmari", BindingFlags.NonPublic | BindingFlags.Instance);
                ThreadPool.QueueUserWorkItem(o => server.Invoke(ta, new object[] { o }));
                ta.StartInvioCentriProduzione();
                ta.StartNotificheConto();
                CassaMaster.Attendi(() =>
                {
                    try { using (new TcpClient("127.0.0.1", 4444)) return true; }
                    catch (SocketException) { return false; }
                });
            }

            public string MigrazioneTavolo(int da, int a)
            {
                string errMsg;
                return _ta.MigrazioneTavolo(new StruttureDati.Tavolo { Sala = 0, Numero = da }, new StruttureDati.Tavolo { Sala = 0, Numero = a }, out errMsg) == 0 ? "OK" : errMsg;
            }

            public void SlipPrinter(bool attiva)
            {
                _sf.Output.SlipPrinterAttiva = attiva;
            }

            public override object InitializeLifetimeService() { return null; }
        }

        /// <summary>Console d'ingresso del master: ReadLine attende la riga successiva.</summary>
        private class Coda : TextReader
        {
            public readonly BlockingCollection<string> Righe = new BlockingCollection<string>();
            public volatile bool InAttesa;

            public override string ReadLine()
            {
                InAttesa = true;
                string r = Righe.Take();
                InAttesa = false;
                return r;
            }
        }
    }
}
