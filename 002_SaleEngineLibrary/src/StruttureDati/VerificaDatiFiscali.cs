using System.Text.RegularExpressions;

namespace StruttureDati
{
    /// <summary>
    /// Controllo dei dati fiscali italiani: codice fiscale delle persone fisiche (16 caratteri) e
    /// partita IVA (11 cifre), con il loro carattere o cifra di controllo.
    /// </summary>
    public static class VerificaDatiFiscali
    {
        public enum Tipo
        {
            Sconosciuto,
            PersonaFisica,
            PersonaGiuridica
        }

        // Cognome, nome, anno, mese, giorno, comune, controllo; le cifre possono essere sostituite
        // dalle lettere LMNPQRSTUV (omocodia).
        private static readonly Regex _formatoCF = new Regex("^[A-Z]{6}[0-9LMNPQRSTUV]{2}[ABCDEHLMPRST][0-9LMNPQRSTUV]{2}[A-Z][0-9LMNPQRSTUV]{3}[A-Z]$");

        // Valore dei caratteri in posizione dispari (1ª, 3ª, ...) per 0-9 e A-Z.
        private static readonly int[] _dispari = { 1, 0, 5, 7, 9, 13, 15, 17, 19, 21, 2, 4, 18, 20, 11, 3, 6, 8, 12, 14, 16, 10, 22, 25, 24, 23 };

        /// <summary>
        /// PersonaFisica per un codice fiscale valido, PersonaGiuridica per una partita IVA valida,
        /// altrimenti Sconosciuto.
        /// </summary>
        public static Tipo DeterminaTipo(string codice, string nazione)
        {
            if (CheckCodiceFiscale(codice))
                return Tipo.PersonaFisica;
            if (codice != null && codice.Length == 11 && ControllaPartitaIva(codice, nazione))
                return Tipo.PersonaGiuridica;
            return Tipo.Sconosciuto;
        }

        /// <summary>
        /// Vero se il codice fiscale ha il formato giusto e il carattere di controllo giusto.
        /// </summary>
        public static bool CheckCodiceFiscale(string cf)
        {
            if (cf == null)
                return false;
            cf = cf.Trim().ToUpperInvariant();
            if (!_formatoCF.IsMatch(cf))
                return false;
            int somma = 0;
            for (int i = 0; i < 15; i++)
            {
                char c = cf[i];
                int v = char.IsDigit(c) ? c - '0' : c - 'A';
                // i parte da 0: le posizioni dispari sono quelle con i pari.
                somma += (i % 2 == 0) ? _dispari[v] : v;
            }
            return cf[15] == (char)('A' + somma % 26);
        }

        /// <summary>
        /// Vero se la partita IVA italiana ha 11 cifre e la cifra di controllo giusta.
        /// Per un'altra nazione basta che non sia vuota.
        /// </summary>
        public static bool ControllaPartitaIva(string piva, string nazione)
        {
            if (string.IsNullOrWhiteSpace(piva))
                return false;
            piva = piva.Trim();
            if (!string.IsNullOrEmpty(nazione) && nazione.Trim().ToUpperInvariant() != "IT")
                return true;
            if (!Regex.IsMatch(piva, "^[0-9]{11}$"))
                return false;
            int somma = 0;
            for (int i = 0; i < 10; i++)
            {
                int v = piva[i] - '0';
                if (i % 2 == 1)
                {
                    v *= 2;
                    if (v > 9)
                        v -= 9;
                }
                somma += v;
            }
            return (10 - somma % 10) % 10 == piva[10] - '0';
        }
    }
}
