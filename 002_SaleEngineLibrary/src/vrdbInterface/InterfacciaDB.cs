using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.IO;
using System.Linq;
using CommonLibrary;
using Mono.Data.Sqlite;
using StruttureDati;
using vrcorelib;

namespace vrdbInterface
{
    /// <summary>
    /// Accesso al database degli archivi: un file SQLite indicato dall'impostazione "PercorsoDB".
    /// </summary>
    public partial class InterfacciaDB
    {
        /// <summary>
        /// Esito delle operazioni: il successo ha più nomi nel codice, tutti 0; ogni errore (anche "non trovato") è Errore.
        /// </summary>
        public enum RisultatiDB
        {
            OK = 0,
            Ok = OK,
            NoError = OK,
            DB_Ok = OK,
            ErroreSQL = 1,
            Errore = ErroreSQL
        }

        private SqliteConnection _conn;
        private string _pathDb;
        /// <summary>La connessione è una sola anche per il thread del server dei palmari: letture e transazioni si alternano.</summary>
        private readonly object _blocco = new object();

        /// <summary>
        /// Percorso del file del database: impostazione "PercorsoDB" del .config, o il predefinito nella cartella dati dell'utente.
        /// </summary>
        public static string PathDb()
        {
            string path = ConfigurationManager.AppSettings["PercorsoDB"];
            if (string.IsNullOrEmpty(path))
                path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Cassa", "archivi.db");
            return Path.GetFullPath(Environment.ExpandEnvironmentVariables(path));
        }

        /// <summary>
        /// Apre la connessione (una volta sola) e crea le tabelle se il file non ne ha.
        /// </summary>
        private SqliteConnection Connessione()
        {
            if (_conn == null)
            {
                string path = string.IsNullOrEmpty(_pathDb) ? PathDb() : _pathDb;
                Directory.CreateDirectory(Path.GetDirectoryName(path));
                SqliteConnection conn = new SqliteConnection("Data Source=" + path);
                conn.Open();
                using (SqliteCommand cmd = new SqliteCommand("SELECT count(*) FROM sqlite_master WHERE type='table'", conn))
                {
                    if (Convert.ToInt32(cmd.ExecuteScalar()) == 0)
                    {
                        using (StreamReader sr = new StreamReader(typeof(InterfacciaDB).Assembly.GetManifestResourceStream("Schema.sql")))
                        using (SqliteCommand schema = new SqliteCommand(sr.ReadToEnd(), conn))
                            schema.ExecuteNonQuery();
                    }
                }
                _conn = conn;
            }
            return _conn;
        }

        private SqliteCommand Comando(string sql, params object[] valori)
        {
            SqliteCommand cmd = new SqliteCommand(sql, Connessione());
            for (int i = 0; i < valori.Length; i++)
                cmd.Parameters.AddWithValue("@p" + i, valori[i] is decimal ? (double)(decimal)valori[i] : valori[i] ?? DBNull.Value);
            return cmd;
        }

        private static T? Nullabile<T>(object valore) where T : struct
        {
            if (valore == null || valore == DBNull.Value) return null;
            if (typeof(T) == typeof(DateTime)) return (T)(object)Convert.ToDateTime(valore);
            return (T)Convert.ChangeType(valore, typeof(T));
        }

        #region Letture e scritture generiche

        /// <summary>
        /// Prima riga della query trasformata in record, o null se la query non ne restituisce.
        /// </summary>
        private T Riga<T>(Func<IDataRecord, T> mappa, string sql, params object[] valori) where T : class
        {
            using (SqliteCommand cmd = Comando(sql, valori))
            using (SqliteDataReader dr = cmd.ExecuteReader())
                return dr.Read() ? mappa(dr) : null;
        }

        private List<T> Righe<T>(Func<IDataRecord, T> mappa, string sql, params object[] valori)
        {
            List<T> lista = new List<T>();
            using (SqliteCommand cmd = Comando(sql, valori))
            using (SqliteDataReader dr = cmd.ExecuteReader())
                while (dr.Read())
                    lista.Add(mappa(dr));
            return lista;
        }

        private int Esegui(string sql, params object[] valori)
        {
            using (SqliteCommand cmd = Comando(sql, valori))
                return cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Schema comune delle letture: record trovato (OK, err = OK), non trovato (Errore, err = nonTrovato) o eccezione (Errore, err = ErroreGenerico).
        /// </summary>
        private RisultatiDB Leggi<T>(Func<T> lettura, ref T record, ref IDMsg err, IDMsg nonTrovato) where T : class
        {
            try
            {
                T letto;
                lock (_blocco)
                    letto = lettura();
                if (letto == null)
                {
                    err = nonTrovato;
                    return RisultatiDB.Errore;
                }
                record = letto;
                err = IDMsg.OK;
                return RisultatiDB.OK;
            }
            catch (Exception ex)
            {
                CommonElements.LogErrori(ex.ToString());
                err = IDMsg.ErroreGenerico;
                return RisultatiDB.Errore;
            }
        }

        /// <summary>
        /// Esegue le scritture in una transazione; in errore annulla tutto e restituisce il messaggio.
        /// </summary>
        private RisultatiDB Scrivi(Action scritture, ref string msgErr)
        {
            lock (_blocco)
            {
                SqliteTransaction tr = null;
                try
                {
                    tr = Connessione().BeginTransaction();
                    scritture();
                    tr.Commit();
                    return RisultatiDB.OK;
                }
                catch (Exception ex)
                {
                    if (tr != null) tr.Rollback();
                    msgErr = ex.Message;
                    return RisultatiDB.ErroreSQL;
                }
            }
        }

        #endregion

        public void ChiudiConnessione()
        {
            if (_conn != null)
            {
                _conn.Close();
                _conn = null;
            }
        }

        /// <summary>
        /// Riapre la connessione sul file indicato (vuoto: PathDb()), per esempio dopo che la cassa principale ha inviato un nuovo database.
        /// </summary>
        public RisultatiDB Aggiorna(string pathDb)
        {
            try
            {
                ChiudiConnessione();
                _pathDb = pathDb;
                Connessione();
                return RisultatiDB.OK;
            }
            catch (Exception ex)
            {
                CommonElements.LogErrori(ex.ToString());
                return RisultatiDB.Errore;
            }
        }

        #region Caricamento archivi (VRCaricaArchivi)

        /// <summary>
        /// Scrive il reparto: nuovo, o aggiorna descrizione e aliquota di quello esistente.
        /// </summary>
        public RisultatiDB MemorizzaReparto(Reparti rep, ref string msgErr)
        {
            try
            {
                Esegui("INSERT INTO Reparti (CodiceReparto, DescrizioneReparto, AliquotaIva) VALUES (@p0, @p1, @p2) " +
                    "ON CONFLICT(CodiceReparto) DO UPDATE SET DescrizioneReparto = excluded.DescrizioneReparto, AliquotaIva = excluded.AliquotaIva",
                    rep.CodiceReparto, rep.DescrizioneReparto, rep.AliquotaIva);
                return RisultatiDB.OK;
            }
            catch (Exception ex)
            {
                msgErr = ex.Message;
                return RisultatiDB.ErroreSQL;
            }
        }

        public void ListaReparti(ref List<Reparti> lista, ref IDMsg err)
        {
            try
            {
                lista.Clear();
                lista.AddRange(Righe(RigaReparto, "SELECT * FROM Reparti ORDER BY CodiceReparto"));
                err = IDMsg.OK;
            }
            catch (Exception ex)
            {
                CommonElements.LogErrori(ex.ToString());
                err = IDMsg.ImpossibileScriverRecord;
            }
        }

        /// <summary>
        /// Tutti gli articoli, ognuno con reparto, prezzi, vuoti e codici a barre (la cassa legge reparto e prezzo dei coperti).
        /// </summary>
        public void ListaArticoli(ref List<Articoli> lista, ref IDMsg err)
        {
            try
            {
                lista.Clear();
                foreach (Articoli a in Righe(LeggiRigaArticolo, "SELECT * FROM Articoli ORDER BY CodiceArticolo"))
                    lista.Add(Completa(a));
                err = IDMsg.OK;
            }
            catch (Exception ex)
            {
                CommonElements.LogErrori(ex.ToString());
                err = IDMsg.ImpossibileScriverRecord;
            }
        }

        /// <summary>
        /// Scrive in una transazione gli articoli (nuovi o sostituiti) e il loro prezzo del listino predefinito.
        /// </summary>
        public RisultatiDB BulkImportArticoli(List<BulkInsertArt> articoli, ref string msgErr)
        {
            return Scrivi(() =>
            {
                foreach (BulkInsertArt a in articoli)
                {
                    Esegui("INSERT OR REPLACE INTO Articoli (CodiceArticolo, AlfaArticolo, CodiceReparto, TimeRestrictedStart, TimeRestrictedStop, " +
                        "AgeResticted, DataScadenza, Attivo, UnitaMisura, Tipologia, GestisciQta, GestisciVarianti, QtaInMagazino, SottoScorta, PrezzoDaPercRicarico, " +
                        "QtaRiordino, NumeroDecimali, Note) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17)",
                        a.CodiceArticolo, a.AlfaArticolo, a.CodiceReparto, a.TimeRestrictedStart, a.TimeRestrictedStop, a.AgeResticted, a.DataScadenza, a.Attivo,
                        a.UnitaMisura, a.Tipologia, a.GestisciQta, a.GestisciVarianti, a.QtaInMagazino, a.SottoScorta, a.PrezzoDaPercRicarico, a.QtaRiordino,
                        a.NumeroDecimali, a.Note);
                    Esegui("INSERT INTO PrezziDiVendita (CodiceArticolo, Listino, PrezzoDiVendita, PrezzoDiVenditaPredefinito) VALUES (@p0, 1, @p1, 1) " +
                        "ON CONFLICT(CodiceArticolo, Listino) DO UPDATE SET PrezzoDiVendita = excluded.PrezzoDiVendita", a.CodiceArticolo, a.PrezzoDiVendita);
                }
            }, ref msgErr);
        }

        /// <summary>
        /// Scrive in una transazione i codici a barre (nuovi o sostituiti).
        /// </summary>
        public RisultatiDB BulkImportEAN(List<BulkInsertEAN> codici, ref string msgErr)
        {
            return Scrivi(() =>
            {
                foreach (BulkInsertEAN e in codici)
                    Esegui("INSERT OR REPLACE INTO CodiciEAN (CodiceEAN, CodiceArticolo, AlfaEAN, QtaInMagazino, QtaRiordino, SottoScorta) " +
                        "VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", e.CodiceEAN, e.CodiceArticolo, e.AlfaEAN, e.QtaInMagazino, e.QtaRiordino, e.SottoScorta);
            }, ref msgErr);
        }

        /// <summary>
        /// Svuota reparti e articoli, con i loro prezzi e codici a barre.
        /// </summary>
        public void AzzeraTabellaReparti(ref IDMsg err)
        {
            try
            {
                Esegui("DELETE FROM CodiciEAN; DELETE FROM PrezziDiVendita; DELETE FROM Articoli; DELETE FROM Reparti;");
                err = IDMsg.OK;
            }
            catch (Exception ex)
            {
                CommonElements.LogErrori(ex.ToString());
                err = IDMsg.ImpossibileScriverRecord;
            }
        }

        #endregion

        #region Articoli, reparti, aliquote, varianti

        private static Articoli LeggiRigaArticolo(IDataRecord dr)
        {
            return new Articoli
            {
                CodiceArticolo = Convert.ToString(dr["CodiceArticolo"]),
                AlfaArticolo = Convert.ToString(dr["AlfaArticolo"]),
                CodiceReparto = Convert.ToString(dr["CodiceReparto"]),
                TimeRestrictedStart = Nullabile<DateTime>(dr["TimeRestrictedStart"]),
                TimeRestrictedStop = Nullabile<DateTime>(dr["TimeRestrictedStop"]),
                AgeResticted = Nullabile<int>(dr["AgeResticted"]),
                DataScadenza = Nullabile<DateTime>(dr["DataScadenza"]),
                Attivo = Convert.ToBoolean(dr["Attivo"]),
                UnitaMisura = Convert.ToString(dr["UnitaMisura"]),
                Tipologia = Convert.ToInt32(dr["Tipologia"]),
                GestisciQta = Nullabile<bool>(dr["GestisciQta"]),
                GestisciVarianti = Nullabile<bool>(dr["GestisciVarianti"]),
                QtaInMagazino = Nullabile<double>(dr["QtaInMagazino"]),
                SottoScorta = Nullabile<double>(dr["SottoScorta"]),
                PrezzoDaPercRicarico = Nullabile<bool>(dr["PrezzoDaPercRicarico"]),
                QtaRiordino = Nullabile<double>(dr["QtaRiordino"]),
                NumeroDecimali = Nullabile<int>(dr["NumeroDecimali"])
            };
        }

        private static Reparti RigaReparto(IDataRecord dr)
        {
            return new Reparti
            {
                CodiceReparto = Convert.ToString(dr["CodiceReparto"]),
                DescrizioneReparto = Convert.ToString(dr["DescrizioneReparto"]),
                AliquotaIva = Convert.ToDouble(dr["AliquotaIva"]),
                MaxImpostazionePrezzo = Nullabile<decimal>(dr["MaxImpostazionePrezzo"]),
                CodiceCProd = dr["CodiceCProd"] as string,
                PreFincaSuCentroDiProduzione = Convert.ToBoolean(dr["PreFincaSuCentroDiProduzione"])
            };
        }

        private static AliquoteIva RigaAliquota(IDataRecord dr)
        {
            return new AliquoteIva
            {
                Aliquota = Convert.ToDouble(dr["Aliquota"]),
                Descrizione = Convert.ToString(dr["Descrizione"]),
                AliquotaPrezzoLibero = Convert.ToBoolean(dr["AliquotaPrezzoLibero"])
            };
        }

        private static CodiciEAN RigaEAN(IDataRecord dr)
        {
            return new CodiciEAN
            {
                CodiceEAN = Convert.ToString(dr["CodiceEAN"]),
                CodiceArticolo = Convert.ToString(dr["CodiceArticolo"]),
                AlfaEAN = dr["AlfaEAN"] as string,
                QtaInMagazino = Nullabile<double>(dr["QtaInMagazino"]),
                QtaRiordino = Nullabile<double>(dr["QtaRiordino"]),
                SottoScorta = Nullabile<double>(dr["SottoScorta"])
            };
        }

        /// <summary>
        /// Reparto con l'aliquota IVA (per valore) e il centro di produzione collegati.
        /// </summary>
        private Reparti RepartoCompleto(string codiceReparto)
        {
            Reparti rep = Riga(RigaReparto, "SELECT * FROM Reparti WHERE CodiceReparto = @p0", codiceReparto);
            if (rep != null)
            {
                rep.AliquoteIva = Riga(RigaAliquota, "SELECT * FROM AliquoteIva WHERE Aliquota = @p0", rep.AliquotaIva);
                if (rep.CodiceCProd != null)
                    rep.CentriDiProduzione = Riga(dr => new CentriDiProduzione
                    {
                        Codice = Convert.ToString(dr["Codice"]),
                        Descrizione = Convert.ToString(dr["Descrizione"]),
                        IndirizzoIP = dr["IndirizzoIP"] as string,
                        PortaTCP = Convert.ToInt32(dr["PortaTCP"]),
                        NumCopie = Convert.ToInt32(dr["NumCopie"])
                    }, "SELECT * FROM CentriDiProduzione WHERE Codice = @p0", rep.CodiceCProd);
            }
            return rep;
        }

        /// <summary>
        /// Riempie i record collegati all'articolo: reparto, prezzi, vuoti e codici a barre.
        /// </summary>
        private Articoli Completa(Articoli art)
        {
            art.Reparti = RepartoCompleto(art.CodiceReparto);
            art.PrezziDiVendita = Righe(dr => new PrezziDiVendita
            {
                CodiceArticolo = art.CodiceArticolo,
                Listino = Convert.ToInt32(dr["Listino"]),
                PrezzoDiVendita = Convert.ToDecimal(dr["PrezzoDiVendita"]),
                PrezzoDiVenditaPredefinito = Convert.ToBoolean(dr["PrezzoDiVenditaPredefinito"])
            }, "SELECT * FROM PrezziDiVendita WHERE CodiceArticolo = @p0 ORDER BY Listino", art.CodiceArticolo);
            art.Vuoti = Righe(dr => new Vuoti
            {
                CodiceArticolo = art.CodiceArticolo,
                CodiceVuoto = Convert.ToString(dr["CodiceVuoto"]),
                AlfaVuoto = Convert.ToString(dr["AlfaVuoto"]),
                ValoreDelVuoto = Convert.ToDecimal(dr["ValoreDelVuoto"])
            }, "SELECT * FROM Vuoti WHERE CodiceArticolo = @p0 ORDER BY CodiceVuoto", art.CodiceArticolo);
            art.CodiciEAN = Righe(RigaEAN, "SELECT * FROM CodiciEAN WHERE CodiceArticolo = @p0", art.CodiceArticolo);
            return art;
        }

        /// <summary>
        /// Codice dell'articolo a cui appartiene un codice digitato o letto dallo scanner, o null. Nell'ordine:
        /// codice articolo, codice a barre in CodiciEAN, primi 14 caratteri di un codice VeggieCard più lungo,
        /// parte fissa (6 o 7 cifre, come la legge ItemActivity) di un barcode a prezzo o peso incorporato.
        /// </summary>
        private string CercaCodiceArticolo(string codice)
        {
            const string perCodice = "SELECT a.CodiceArticolo FROM Articoli a LEFT JOIN CodiciEAN e ON e.CodiceArticolo = a.CodiceArticolo " +
                "WHERE (a.CodiceArticolo = @p0 OR e.CodiceEAN = @p0) AND a.Tipologia BETWEEN @p1 AND @p2 ORDER BY a.CodiceArticolo = @p0 DESC LIMIT 1";
            Func<IDataRecord, string> codiceLetto = dr => Convert.ToString(dr[0]);

            string trovato = Riga(codiceLetto, perCodice, codice, int.MinValue, int.MaxValue);
            if (trovato == null && codice.Length > 14)
                trovato = Riga(codiceLetto, perCodice, codice.Substring(0, 14), (int)TipologieArticoli.VeggieCard, (int)TipologieArticoli.VeggieCard);
            if (trovato == null && codice.Length > 7)
                trovato = Riga(codiceLetto, perCodice, codice.Substring(0, 6), (int)TipologieArticoli.EAN13Pr, (int)TipologieArticoli.EAN8)
                    ?? Riga(codiceLetto, perCodice, codice.Substring(0, 7), (int)TipologieArticoli.UPCPr, (int)TipologieArticoli.UPC);
            return trovato;
        }

        /// <summary>
        /// Legge l'articolo dal codice o da un codice a barre (vedi CercaCodiceArticolo), con i record collegati.
        /// Non trovato: err = MSG_CODICE_PLU_ERRATO.
        /// </summary>
        public RisultatiDB LeggiArticolo(string codice, ref Articoli art, ref IDMsg err)
        {
            return Leggi(() =>
            {
                string cod = CercaCodiceArticolo(codice);
                return cod == null ? null : Completa(Riga(LeggiRigaArticolo, "SELECT * FROM Articoli WHERE CodiceArticolo = @p0", cod));
            }, ref art, ref err, IDMsg.MSG_CODICE_PLU_ERRATO);
        }

        /// <summary>
        /// Tipo di record che corrisponde al codice letto dallo scanner: operatore, carta prepagata (se gestite) o articolo; null se nessuno.
        /// </summary>
        public Type IdentificaBarcode(string dati, bool gestioneCartePrepagate)
        {
            try
            {
                string codice = dati.Trim();
                if (Riga(dr => "", "SELECT 1 FROM Operatori WHERE Codice = @p0", codice) != null)
                    return typeof(Operatori);
                if (gestioneCartePrepagate && Riga(dr => "", "SELECT 1 FROM CartePrepagate WHERE Barcode = @p0", codice) != null)
                    return typeof(CartePrepagate);
                if (CercaCodiceArticolo(codice) != null)
                    return typeof(Articoli);
            }
            catch (Exception ex)
            {
                CommonElements.LogErrori(ex.ToString());
            }
            return null;
        }

        /// <summary>
        /// Legge il reparto con la sua aliquota IVA. Non trovato: err = MSG_CODICE_PLU_ERRATO.
        /// </summary>
        public RisultatiDB LeggiReparto(string codiceReparto, ref Reparti rep, ref IDMsg err)
        {
            return Leggi(() => RepartoCompleto(codiceReparto), ref rep, ref err, IDMsg.MSG_CODICE_PLU_ERRATO);
        }

        public RisultatiDB ListaAliquote(ref List<AliquoteIva> lista, ref IDMsg err)
        {
            return Leggi(() => Righe(RigaAliquota, "SELECT * FROM AliquoteIva ORDER BY Aliquota"), ref lista, ref err, IDMsg.OK);
        }

        /// <summary>
        /// Legge la variante. Non trovata: err = VarianteNonApplicabile.
        /// </summary>
        public RisultatiDB LeggiVariante(string codiceVariante, ref VariantiArticoli variante, ref IDMsg err)
        {
            return Leggi(() => Riga(dr => new VariantiArticoli
            {
                CodiceVariante = Convert.ToString(dr["CodiceVariante"]),
                AlfaVariante = Convert.ToString(dr["AlfaVariante"]),
                ModificatorePrezzo = Convert.ToDecimal(dr["ModificatorePrezzo"])
            }, "SELECT * FROM VariantiArticoli WHERE CodiceVariante = @p0", codiceVariante), ref variante, ref err, IDMsg.VarianteNonApplicabile);
        }

        #endregion

        #region Giacenze

        /// <summary>
        /// Scarica dalla giacenza degli articoli le quantità vendute (chiave: codice articolo).
        /// </summary>
        public RisultatiDB ScaricaQtaMagazino(Dictionary<string, decimal> quantita, ref string msgErr)
        {
            return Scrivi(() =>
            {
                foreach (KeyValuePair<string, decimal> q in quantita)
                    Esegui("UPDATE Articoli SET QtaInMagazino = IFNULL(QtaInMagazino, 0) - @p1 WHERE CodiceArticolo = @p0", q.Key, q.Value);
            }, ref msgErr);
        }

        /// <summary>
        /// Scarica le quantità vendute dalla giacenza dei codici a barre (chiave: codice EAN venduto; articoli a varianti e VeggieCard).
        /// </summary>
        public RisultatiDB ScaricaQtaVariantiMagazino(Dictionary<string, decimal> quantita, ref string msgErr)
        {
            return Scrivi(() =>
            {
                foreach (KeyValuePair<string, decimal> q in quantita)
                    Esegui("UPDATE CodiciEAN SET QtaInMagazino = IFNULL(QtaInMagazino, 0) - @p1 WHERE CodiceEAN = @p0", q.Key, q.Value);
            }, ref msgErr);
        }

        /// <summary>
        /// Codice articolo e suo primo codice a barre (o il codice stesso) degli articoli a giacenza gestita: quelli che le comande dei palmari controllano.
        /// </summary>
        public Dictionary<string, string> EanArticoliConScaricoMagazzinoPerPalmari()
        {
            return Righe(dr => new KeyValuePair<string, string>(Convert.ToString(dr[0]), Convert.ToString(dr[1])),
                "SELECT a.CodiceArticolo, IFNULL((SELECT MIN(e.CodiceEAN) FROM CodiciEAN e WHERE e.CodiceArticolo = a.CodiceArticolo), a.CodiceArticolo) " +
                "FROM Articoli a WHERE a.GestisciQta = 1").ToDictionary(k => k.Key, k => k.Value);
        }

        /// <summary>
        /// Giacenza dell'articolo (o del codice a barre) meno la quantità prenotata su tutti i tavoli.
        /// </summary>
        public decimal QtaMagazzinoDisponibile(string codice)
        {
            object qta = Riga(dr => dr[0], "SELECT QtaInMagazino FROM Articoli WHERE CodiceArticolo = @p0 UNION ALL " +
                "SELECT QtaInMagazino FROM CodiciEAN WHERE CodiceEAN = @p0", codice);
            decimal giacenza = qta == null || qta == DBNull.Value ? 0 : Convert.ToDecimal(qta);
            return giacenza - appoWorkDB.ContaArtMagazzinoTavoli(0, 0, codice, codice, false);
        }

        #endregion
    }
}
