using System;
using System.IO;

namespace StruttureDati
{
    public static partial class CommonElements
    {
        /// <summary>
        /// Accoda al file di log una riga con data, ora e messaggio.
        /// </summary>
        public static void LogErrori(string file, string msg)
        {
            try
            {
                File.AppendAllText(file, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + msg + Environment.NewLine);
            }
            catch
            {
            }
        }
    }
}
