using System;

namespace vrcorelib
{
    /// <summary>
    /// Palmare (terminale dei camerieri) registrato sulla cassa principale.
    /// </summary>
    public class Palmari
    {
        public string IdPalmare { get; set; }
        public DateTime DataOraRegistrazione { get; set; }
    }

    /// <summary>
    /// Cassa secondaria registrata sulla cassa principale, con il numero di cassa assegnato.
    /// </summary>
    public class Casse_SLAVE
    {
        public string SN { get; set; }
        public int ECRNumber { get; set; }
        public string HostName { get; set; }
        public string PreferredIPForDataRecive { get; set; }
        public string IpServer { get; set; }
        public DateTime DataOraRegistrazione { get; set; }
        public DateTime DataOraUltimaModifica { get; set; }
    }
}
