using System;
using System.Collections.Generic;
using System.IO;
using Mono.Data.Sqlite;
using StruttureDati;

namespace vrdbInterface
{
    /// <summary>
    /// Dati di lavoro dei tavoli (articoli prenotati sulla giacenza, tavoli uniti), in un file SQLite
    /// "appoWork.db" accanto al database degli archivi: resta della cassa quando la principale invia un nuovo database.
    /// </summary>
    public static class appoWorkDB
    {
        private const string Schema =
            "CREATE TABLE IF NOT EXISTS PrenotazioniTavoli (Sala INTEGER NOT NULL, Tavolo INTEGER NOT NULL, CodiceProdotto TEXT, CodiceArticolo TEXT, Quantita REAL NOT NULL);" +
            "CREATE TABLE IF NOT EXISTS TavoliUniti (Sala INTEGER NOT NULL, Tavolo INTEGER NOT NULL, TavoloPrincipale INTEGER NOT NULL, PRIMARY KEY (Sala, Tavolo));";

        public static string PathWorkDb()
        {
            return Path.Combine(Path.GetDirectoryName(InterfacciaDB.PathDb()), "appoWork.db");
        }

        private static SqliteConnection Apri()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(PathWorkDb()));
            SqliteConnection conn = new SqliteConnection("Data Source=" + PathWorkDb());
            conn.Open();
            using (SqliteCommand cmd = new SqliteCommand(Schema, conn))
                cmd.ExecuteNonQuery();
            return conn;
        }

        private static object Esegui(SqliteConnection conn, bool scalare, string sql, params object[] valori)
        {
            using (SqliteCommand cmd = new SqliteCommand(sql, conn))
            {
                for (int i = 0; i < valori.Length; i++)
                    cmd.Parameters.AddWithValue("@p" + i, valori[i] is decimal ? (double)(decimal)valori[i] : valori[i] ?? DBNull.Value);
                return scalare ? cmd.ExecuteScalar() : cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Crea il database di lavoro se manca.
        /// </summary>
        public static void CreaDB()
        {
            using (Apri()) { }
        }

        /// <summary>
        /// Sostituisce le prenotazioni del tavolo con gli articoli validi del suo conto (quantità zero vale uno).
        /// </summary>
        public static void PrenotaArtMagazzinoTavoli(int sala, int tavolo, IEnumerable<ArticoloSct> articoli)
        {
            using (SqliteConnection conn = Apri())
            using (SqliteTransaction tr = conn.BeginTransaction())
            {
                Esegui(conn, false, "DELETE FROM PrenotazioniTavoli WHERE Sala = @p0 AND Tavolo = @p1", sala, tavolo);
                if (articoli != null)
                    foreach (ArticoloSct a in articoli)
                        if (a.Validita != FlagValidita.NonValidoStorno)
                            Esegui(conn, false, "INSERT INTO PrenotazioniTavoli (Sala, Tavolo, CodiceProdotto, CodiceArticolo, Quantita) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                sala, tavolo, a.CodiceProdotto, a.CodiceArticolo, a.QuantitaVenduta == 0 ? 1 : a.QuantitaVenduta);
                tr.Commit();
            }
        }

        /// <summary>
        /// Quantità dell'articolo prenotata sui tavoli diversi da (sala, numero): per codice venduto con le varianti, per codice prodotto senza.
        /// </summary>
        public static decimal ContaArtMagazzinoTavoli(int sala, int numero, string codiceProdotto, string codiceVenduto, bool gestisciVarianti)
        {
            using (SqliteConnection conn = Apri())
                return Convert.ToDecimal(Esegui(conn, true, "SELECT IFNULL(SUM(Quantita), 0) FROM PrenotazioniTavoli WHERE NOT (Sala = @p0 AND Tavolo = @p1) AND " +
                    (gestisciVarianti ? "CodiceArticolo = @p3" : "CodiceProdotto = @p2"), sala, numero, codiceProdotto, codiceVenduto));
        }

        /// <summary>
        /// Libera la giacenza prenotata dal tavolo.
        /// </summary>
        public static void PulisciMagazzinoTavolo(int sala, int numero)
        {
            using (SqliteConnection conn = Apri())
                Esegui(conn, false, "DELETE FROM PrenotazioniTavoli WHERE Sala = @p0 AND Tavolo = @p1", sala, numero);
        }

        /// <summary>
        /// Unisce il tavolo a quello principale: i suoi ordini vanno sul conto del principale.
        /// </summary>
        public static void UnisciTavoli(int sala, int tavoloPrincipale, int tavolo)
        {
            using (SqliteConnection conn = Apri())
                Esegui(conn, false, "INSERT OR REPLACE INTO TavoliUniti (Sala, Tavolo, TavoloPrincipale) VALUES (@p0, @p1, @p2)", sala, tavolo, tavoloPrincipale);
        }

        /// <summary>
        /// Tavolo principale del gruppo di tavoli uniti, o il tavolo stesso.
        /// </summary>
        public static int GetNumTavoloPrincipale(int sala, int tavolo)
        {
            using (SqliteConnection conn = Apri())
            {
                object principale = Esegui(conn, true, "SELECT TavoloPrincipale FROM TavoliUniti WHERE Sala = @p0 AND Tavolo = @p1", sala, tavolo);
                return principale == null ? tavolo : Convert.ToInt32(principale);
            }
        }

        /// <summary>
        /// Separa il tavolo (e quelli uniti a lui, se è il principale).
        /// </summary>
        public static void DividiTavoli(Tavolo tavolo)
        {
            using (SqliteConnection conn = Apri())
                Esegui(conn, false, "DELETE FROM TavoliUniti WHERE Sala = @p0 AND (Tavolo = @p1 OR TavoloPrincipale = @p1)", tavolo.Sala, tavolo.Numero);
        }
    }
}
