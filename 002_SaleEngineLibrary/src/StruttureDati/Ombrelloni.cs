namespace StruttureDati
{
    /// <summary>
    /// Ombrellone di una fila della spiaggia. Numero 0 = nessun ombrellone.
    /// </summary>
    public class Ombrellone
    {
        public int Fila { get; set; }
        public int Numero { get; set; }

        /// <summary>
        /// Vero quando l'ombrellone è impostato (numero diverso da 0).
        /// </summary>
        public bool Ombrellonesettato
        {
            get { return Numero != 0; }
        }

        /// <summary>
        /// Torna a nessun ombrellone.
        /// </summary>
        public void Inizializza()
        {
            Fila = 0;
            Numero = 0;
        }

        /// <summary>
        /// Due ombrelloni sono uguali se hanno la stessa fila e lo stesso numero.
        /// </summary>
        public override bool Equals(object obj)
        {
            Ombrellone o = obj as Ombrellone;
            return o != null && o.Fila == Fila && o.Numero == Numero;
        }

        public override int GetHashCode()
        {
            return Fila * 10000 + Numero;
        }
    }

    /// <summary>
    /// Conti parcheggiati sugli ombrelloni, nella cartella Ombrelloni accanto al programma:
    /// F&lt;fila&gt;_O&lt;numero&gt;.occupato.xml oppure .preconto.xml; OmbrelloneAttivo.txt ("fila;numero")
    /// è l'ombrellone aperto su questa cassa.
    /// </summary>
    public static class elementiGestioneOmbrelloni
    {
        private static readonly FileLuoghi _file = new FileLuoghi("Ombrelloni", "OmbrelloneAttivo.txt");

        private static string Prefisso(int fila, int numero)
        {
            return "F" + fila.ToString() + "_O" + numero.ToString();
        }

        public static string FileOmbrelloneOccupato(int fila, int numero)
        {
            return _file.FileOccupato(Prefisso(fila, numero));
        }

        public static string FileOmbrellonePreConto(int fila, int numero)
        {
            return _file.FilePreConto(Prefisso(fila, numero));
        }

        /// <summary>
        /// Stato dell'ombrellone dai suoi file: preconto, occupato o libero (Nessuno).
        /// </summary>
        public static SituazioneOmbrellone stato(int fila, int numero)
        {
            if (System.IO.File.Exists(FileOmbrellonePreConto(fila, numero)))
                return SituazioneOmbrellone.PreConto;
            if (System.IO.File.Exists(FileOmbrelloneOccupato(fila, numero)))
                return SituazioneOmbrellone.Occupato;
            return SituazioneOmbrellone.Nessuno;
        }

        /// <summary>
        /// File che contiene ora il conto dell'ombrellone (preconto se c'è, altrimenti occupato).
        /// </summary>
        public static string NomeFileSemaforo(int fila, int numero)
        {
            return stato(fila, numero) == SituazioneOmbrellone.PreConto ? FileOmbrellonePreConto(fila, numero) : FileOmbrelloneOccupato(fila, numero);
        }

        /// <summary>
        /// Libera l'ombrellone cancellandone i file.
        /// </summary>
        public static void LiberaOmbrellone(int fila, int numero)
        {
            System.IO.File.Delete(FileOmbrelloneOccupato(fila, numero));
            System.IO.File.Delete(FileOmbrellonePreConto(fila, numero));
        }

        /// <summary>
        /// Parcheggia sull'ombrellone lo scontrino del file sorgente (copiato nel file di destinazione).
        /// </summary>
        public static IDMsg CreaFileSCTSospeso(string sorgente, string destinazione)
        {
            return _file.CreaFileSospeso(sorgente, destinazione);
        }

        public static void CreaFileOmbrelloneAttivo(int fila, int numero)
        {
            _file.ScriviAttivo(fila, numero);
        }

        public static void CancellaFileOmbrelloneAttivo()
        {
            _file.CancellaAttivo();
        }

        /// <summary>
        /// Ombrellone aperto su questa cassa; mai null, Numero 0 se nessuno.
        /// </summary>
        public static Ombrellone IdentificaOmbrelloneAttivo
        {
            get
            {
                int[] o = _file.LeggiAttivo();
                return new Ombrellone() { Fila = o[0], Numero = o[1] };
            }
        }

        /// <summary>
        /// Libera tutti gli ombrelloni (fine giornata).
        /// </summary>
        public static void ClearAll()
        {
            _file.ClearAll();
        }
    }
}
