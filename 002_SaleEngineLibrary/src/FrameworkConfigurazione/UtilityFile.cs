using System;
using System.IO;

namespace FrameworkConfigurazione
{
    /// <summary>
    /// Copie in cache dei listini, letti dal database e salvati dalla cassa nella cartella del database.
    /// </summary>
    public static class UtilityFileListini
    {
        /// <summary>
        /// Cartella del database, comune al caricatore archivi e alla cassa.
        /// </summary>
        internal static string CartellaDati { get { return Path.GetDirectoryName(vrdbInterface.InterfacciaDB.PathDb()); } }


        public static string FileListiniXML { get { return Path.Combine(UtilityFileListini.CartellaDati, "Listini.xml"); } }
    }

    /// <summary>
    /// Copia in cache dei pagamenti (tender).
    /// </summary>
    public static class UtilityFilePagamenti
    {
        public static string FileTenderXML { get { return Path.Combine(UtilityFileListini.CartellaDati, "Tender.xml"); } }
    }

    /// <summary>
    /// Copia in cache dei reparti.
    /// </summary>
    public static class UtilityFileReparti
    {
        public static string FileRepartiXML { get { return Path.Combine(UtilityFileListini.CartellaDati, "Reparti.xml"); } }
    }

    /// <summary>
    /// Copia in cache delle varianti.
    /// </summary>
    public static class UtilityFileVarianti
    {
        public static string FileVariantiXML { get { return Path.Combine(UtilityFileListini.CartellaDati, "Varianti.xml"); } }
    }

    /// <summary>
    /// Copia in cache dei modificatori.
    /// </summary>
    public static class UtilityFileModificatori
    {
        public static string FileModificatoriXML { get { return Path.Combine(UtilityFileListini.CartellaDati, "Modificatori.xml"); } }
    }
}
