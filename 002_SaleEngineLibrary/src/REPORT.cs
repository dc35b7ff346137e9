using System.Xml.Serialization;
using System.Data.SqlClient;
using vrcorelib;
using vrcorelib.StruttureDati;

namespace SaleEngineLibrary
{
    public struct REPORT
    {
        /// <summary>
        /// Chiusura Fiscale
        /// </summary>
        public const string CHIUSURA = "01";
        /// <summary>
        /// Totali Giornalieri
        /// </summary>
        public const string TOTALI_GIORNALIERI = "02";
        /// <summary>
        /// Statistiche Fiscali
        /// </summary>
        public const string STATISCHE = "03";
        /// <summary>
        /// Venduto per articoli
        /// </summary>
        public const string VENDUTOARTICOLI = "04";
        /// <summary>
        /// Venduto per reparti
        /// </summary>
        public const string VENDUTOREPARTI = "05";
        /// <summary>
        /// Pagamenti : Report Riepilogativo XZ
        /// </summary>
        public const string PAGAMENTI_INCASSATI = "06";
        /// <summary>
        /// Pagamenti per Reparti : Report riepilogativo rep. x rep.
        /// </summary>
        public const string RIEPILOGATIVO_INCASSI = "07";
        /// <summary>
        /// Suddivisione di incassi come jckDRIN.txt
        /// </summary>
        public const string SUDDIVISIONE_INCASSI = "08";
        /// <summary>
        /// Azzera Statistiche Elettroniche
        /// </summary>
        public const string AZZERA_STAT_ECR = "99";
    }
}
