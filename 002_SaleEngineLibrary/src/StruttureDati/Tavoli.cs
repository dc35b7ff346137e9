using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace StruttureDati
{
    /// <summary>
    /// Tavolo di una sala. Numero 0 = nessun tavolo.
    /// </summary>
    public class Tavolo
    {
        public int Sala { get; set; }
        public int Numero { get; set; }
        public SituazioneTavolo Situazione { get; set; } = SituazioneTavolo.LIBERO;

        /// <summary>
        /// Vero quando il tavolo è impostato (numero diverso da 0).
        /// </summary>
        public bool Tavolosettato
        {
            get { return Numero != 0; }
        }

        /// <summary>
        /// Torna a nessun tavolo.
        /// </summary>
        public void Inizializza()
        {
            Sala = 0;
            Numero = 0;
            Situazione = SituazioneTavolo.LIBERO;
        }

        /// <summary>
        /// Due tavoli sono uguali se hanno la stessa sala e lo stesso numero.
        /// </summary>
        public override bool Equals(object obj)
        {
            Tavolo t = obj as Tavolo;
            return t != null && t.Sala == Sala && t.Numero == Numero;
        }

        public override int GetHashCode()
        {
            return Sala * 10000 + Numero;
        }
    }

    /// <summary>
    /// Conti parcheggiati sui tavoli, nella cartella Tavoli accanto al programma:
    /// S&lt;sala&gt;_T&lt;tavolo&gt;.occupato.xml (ordinazione aperta) oppure .preconto.xml (preconto stampato),
    /// uno solo per tavolo; TavoloAttivo.txt ("sala;tavolo") è il tavolo aperto su questa cassa.
    /// Un tavolo unito ad altri usa i file del suo tavolo principale (appoWorkDB.GetNumTavoloPrincipale).
    /// </summary>
    public static class elementiGestioneTavoli
    {
        private static readonly FileLuoghi _file = new FileLuoghi("Tavoli", "TavoloAttivo.txt");

        private static string Prefisso(int sala, int numero)
        {
            return "S" + sala.ToString() + "_T" + vrdbInterface.appoWorkDB.GetNumTavoloPrincipale(sala, numero).ToString();
        }

        public static string FileTavoloOccupato(int sala, int numero)
        {
            return _file.FileOccupato(Prefisso(sala, numero));
        }

        public static string FileTavoloPreConto(int sala, int numero)
        {
            return _file.FilePreConto(Prefisso(sala, numero));
        }

        /// <summary>
        /// Stato del tavolo dai suoi file: preconto, occupato o libero.
        /// </summary>
        public static SituazioneTavolo stato(int sala, int numero)
        {
            if (File.Exists(FileTavoloPreConto(sala, numero)))
                return SituazioneTavolo.PRECONTO;
            if (File.Exists(FileTavoloOccupato(sala, numero)))
                return SituazioneTavolo.OCCUPATO;
            return SituazioneTavolo.LIBERO;
        }

        /// <summary>
        /// File che contiene ora il conto del tavolo (preconto se c'è, altrimenti occupato).
        /// </summary>
        public static string NomeFileSemaforo(int sala, int numero)
        {
            return stato(sala, numero) == SituazioneTavolo.PRECONTO ? FileTavoloPreConto(sala, numero) : FileTavoloOccupato(sala, numero);
        }

        /// <summary>
        /// Libera il tavolo cancellandone i file.
        /// </summary>
        public static void LiberaTavolo(int sala, int numero)
        {
            File.Delete(FileTavoloOccupato(sala, numero));
            File.Delete(FileTavoloPreConto(sala, numero));
        }

        /// <summary>
        /// Parcheggia sul tavolo lo scontrino del file sorgente (copiato nel file di destinazione).
        /// </summary>
        public static IDMsg CreaFileSCTSospeso(string sorgente, string destinazione)
        {
            return _file.CreaFileSospeso(sorgente, destinazione);
        }

        /// <summary>
        /// Come <see cref="CreaFileSCTSospeso"/> durante una divisione del conto: la porzione non pagata
        /// torna sul tavolo insieme alla rimanenza (FileDeltaSctConto), che viene consumata.
        /// </summary>
        public static IDMsg CreaFileSCTSospesoDeltaSCT(string sorgente, string destinazione)
        {
            return _file.CreaFileSospesoConDelta(sorgente, destinazione);
        }

        public static void CreaFileTavoloAttivo(int sala, int numero)
        {
            _file.ScriviAttivo(sala, numero);
        }

        public static void CancellaFileTavoloAttivo()
        {
            _file.CancellaAttivo();
        }

        /// <summary>
        /// Tavolo aperto su questa cassa; mai null, Numero 0 se nessuno.
        /// </summary>
        public static Tavolo IdentificaTavoloAttivo
        {
            get
            {
                int[] t = _file.LeggiAttivo();
                Tavolo tavolo = new Tavolo() { Sala = t[0], Numero = t[1] };
                if (tavolo.Tavolosettato)
                    tavolo.Situazione = stato(tavolo.Sala, tavolo.Numero);
                return tavolo;
            }
        }

        /// <summary>
        /// Libera tutti i tavoli (fine giornata).
        /// </summary>
        public static void ClearAll()
        {
            _file.ClearAll();
        }
    }

    /// <summary>
    /// File dei conti parcheggiati su tavoli o ombrelloni: una cartella accanto al programma, per luogo
    /// un file .occupato.xml o .preconto.xml e un file del luogo attivo su questa cassa.
    /// </summary>
    internal class FileLuoghi
    {
        private const string OCCUPATO = ".occupato.xml";
        private const string PRECONTO = ".preconto.xml";
        private readonly string _cartella;
        private readonly string _fileAttivo;

        internal FileLuoghi(string cartella, string fileAttivo)
        {
            _cartella = cartella;
            _fileAttivo = fileAttivo;
        }

        private string Cartella
        {
            get
            {
                string c = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, _cartella);
                Directory.CreateDirectory(c);
                return c;
            }
        }

        internal string FileOccupato(string prefisso)
        {
            return Path.Combine(Cartella, prefisso + OCCUPATO);
        }

        internal string FilePreConto(string prefisso)
        {
            return Path.Combine(Cartella, prefisso + PRECONTO);
        }

        /// <summary>
        /// L'altro file dello stesso luogo (occupato / preconto).
        /// </summary>
        private static string Altro(string file)
        {
            if (file.EndsWith(OCCUPATO))
                return file.Substring(0, file.Length - OCCUPATO.Length) + PRECONTO;
            if (file.EndsWith(PRECONTO))
                return file.Substring(0, file.Length - PRECONTO.Length) + OCCUPATO;
            return null;
        }

        internal IDMsg CreaFileSospeso(string sorgente, string destinazione)
        {
            try
            {
                File.Copy(sorgente, destinazione, true);
                string altro = Altro(destinazione);
                if (altro != null)
                    File.Delete(altro);
                return IDMsg.OK;
            }
            catch (Exception ex)
            {
                CommonElements.LogErrori("CreaFileSospeso: " + ex.ToString());
                return IDMsg.ErroreGenerico;
            }
        }

        internal IDMsg CreaFileSospesoConDelta(string sorgente, string destinazione)
        {
            IDMsg esito = CreaFileSospeso(sorgente, destinazione);
            if (esito != IDMsg.OK || !File.Exists(CommonElements.FileDeltaSctConto))
                return esito;
            try
            {
                string errMsg = string.Empty;
                Scontrino conto = new Scontrino();
                Scontrino delta = new Scontrino();
                if (Scontrino.LeggiFileScontrin(destinazione, ref conto, ref errMsg) != 0
                    || Scontrino.LeggiFileScontrin(CommonElements.FileDeltaSctConto, ref delta, ref errMsg) != 0)
                {
                    CommonElements.LogErrori("CreaFileSospesoConDelta: " + errMsg);
                    return IDMsg.ErroreGenerico;
                }
                // Come nell'unione dei tavoli: senza chiusure, le righe della rimanenza seguono quelle
                // del conto con i progressivi successivi e i loro collegamenti (varianti, vuoti).
                List<ItemSct> righeConto = conto.ElementiScontrino.Where(r => !(r is TrailerSct)).ToList();
                delta.RiordinaProgressivi(righeConto.Select(r => r.ProgressivoNelloScontrino).DefaultIfEmpty(0).Max() + 1, false);
                conto.AddItems(righeConto.Concat(delta.ElementiScontrino).ToArray(), true);
                conto.ScriviFileScontrin(destinazione);
                File.Delete(CommonElements.FileDeltaSctConto);
                return IDMsg.OK;
            }
            catch (Exception ex)
            {
                CommonElements.LogErrori("CreaFileSospesoConDelta: " + ex.ToString());
                return IDMsg.ErroreGenerico;
            }
        }

        internal void ScriviAttivo(int gruppo, int numero)
        {
            File.WriteAllText(Path.Combine(Cartella, _fileAttivo), gruppo.ToString() + ";" + numero.ToString());
        }

        internal void CancellaAttivo()
        {
            File.Delete(Path.Combine(Cartella, _fileAttivo));
        }

        /// <summary>
        /// Il luogo attivo {gruppo, numero} (sala e tavolo o fila e ombrellone); {0, 0} se nessuno.
        /// </summary>
        internal int[] LeggiAttivo()
        {
            string file = Path.Combine(Cartella, _fileAttivo);
            if (!File.Exists(file))
                return new int[] { 0, 0 };
            string[] v = File.ReadAllText(file).Split(';');
            return new int[] { int.Parse(v[0]), int.Parse(v[1]) };
        }

        internal void ClearAll()
        {
            foreach (string file in Directory.GetFiles(Cartella))
                File.Delete(file);
        }
    }
}
