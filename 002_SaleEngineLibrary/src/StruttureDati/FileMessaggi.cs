using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace StruttureDati
{
    /// <summary>
    /// Testi dei messaggi, letti dal file Messaggi.txt accanto al programma: una riga per messaggio, "codice&lt;TAB&gt;testo".
    /// </summary>
    public class FileMessaggi
    {
        private readonly Dictionary<int, string> _testi = new Dictionary<int, string>();

        public FileMessaggi()
        {
            try
            {
                string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Messaggi.txt");
                if (!File.Exists(path))
                    return;
                foreach (string riga in File.ReadAllLines(path, Encoding.UTF8))
                {
                    int tab = riga.IndexOf('\t');
                    int codice;
                    if (tab > 0 && int.TryParse(riga.Substring(0, tab).Trim(), out codice))
                        _testi[codice] = riga.Substring(tab + 1).Trim();
                }
            }
            catch
            {
                // senza file restano i testi di riserva
            }
        }

        /// <summary>
        /// Testo del messaggio; per un codice senza testo "Messaggio " seguito dal codice.
        /// </summary>
        public string Messaggio(IDMsg id)
        {
            string testo;
            if (_testi.TryGetValue((int)id, out testo))
                return testo;
            return "Messaggio " + ((int)id).ToString();
        }
    }
}
