// Sostituisce: il driver delle stampanti di rete dei centri di produzione (cucina, bar).
// Le righe di ogni comanda vanno sulla console, prefissate con "CDP ip:porta".
using System;

namespace VisualRetail.DriverPeriferiche.CDP
{
    /// <summary>Stampanti di rete dei centri di produzione.</summary>
    public static class DriverCDP
    {
        /// <summary>Riga di una comanda.</summary>
        public class Rigatesto
        {
            public enum TipoCentratura { Centrata, SinistraDestra }

            public TipoCentratura Centratura { get; set; }
            public bool DoppiaAltezza { get; set; }
            public bool DoppiaBattura { get; set; }
            public string TXT { get; set; }
        }

        /// <summary>Stampa le righe sulla stampante ip:porta e, se richiesto, taglia la carta; 0 = OK.</summary>
        public static int InviaComando(string ip, int porta, Rigatesto[] righe, bool taglio, out string errMsg)
        {
            errMsg = string.Empty;
            string prefisso = "[CDP " + ip + ":" + porta + "] ";
            foreach (Rigatesto r in righe)
            {
                string testo = r.TXT ?? string.Empty;
                if (r.Centratura == Rigatesto.TipoCentratura.Centrata)
                    testo = testo.PadLeft((42 + testo.Length) / 2);
                Console.WriteLine(prefisso + testo.TrimEnd());
            }
            if (taglio)
                Console.WriteLine(prefisso + "----- taglio carta -----");
            return 0;
        }
    }
}
