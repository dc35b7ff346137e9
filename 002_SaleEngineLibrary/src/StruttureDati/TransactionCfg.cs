using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;

namespace StruttureDati
{
    /// <summary>
    /// Impostazioni della cassa, nel file <see cref="PathFileCfg"/> accanto al programma: una riga
    /// "Nome=Valore" per impostazione. Senza file valgono i predefiniti, con cui una cassa nuova vende;
    /// il file viene scritto al primo <see cref="Salva"/>.
    /// </summary>
    public class TransactionCfg
    {
        /// <summary>
        /// Con true carica le impostazioni salvate.
        /// </summary>
        public TransactionCfg(bool carica)
        {
            if (carica)
                CaricaCfg();
        }

        #region Impostazioni

        /// <summary>Operatore collegato in automatico all'avvio e nessun login richiesto.</summary>
        public bool LoginAutomatico { get; set; } = true;
        /// <summary>Importi digitati con i decimali; se falso un importo sotto 1 è letto in unità intere.</summary>
        public bool CentesimiAttivi { get; set; } = true;
        /// <summary>Ogni pagamento richiede un importo digitato.</summary>
        public bool ObbligoImpostazionePrezzo { get; set; } = false;
        /// <summary>Il prezzo digitato a reparto non può superare il massimo del reparto.</summary>
        public bool LimiteImpostaPrezzoReparti { get; set; } = false;
        /// <summary>Il prezzo digitato di un articolo a prezzo libero non può superare <see cref="MaxPrezzoLibero"/>.</summary>
        public bool LimiteImpostaPrezzoLibero { get; set; } = false;
        public decimal MaxPrezzoLibero { get; set; } = 9999.99m;
        public bool ConvertiRestoTicketInBuonoAcquisto { get; set; } = false;
        public bool StampaScontrinoArticoliInEsenzione { get; set; } = false;
        public bool SospendiScontrinoDopoPreconto { get; set; } = false;
        public bool StampaIntestazioneSuPreconto { get; set; } = true;
        /// <summary>Giorni di vendite giornaliere (Vendite\SC*.xml) e di log conservati.</summary>
        public int GiorniArchiviazioneDati { get; set; } = 30;

        /// <summary>Rapporti stampati prima della chiusura giornaliera.</summary>
        public bool StampaStatRepartiInChiusura { get; set; } = false;
        public bool StampaStatPagamentiInChiusura { get; set; } = false;
        public bool StampaStatRiepilogoIncassiInChiusura { get; set; } = false;
        public bool StampaStatSuddivisioneIncassiInChiusura { get; set; } = false;
        public bool StampaStatEcrInChiusura { get; set; } = false;
        public bool AzzeraStatEcrInChiusura { get; set; } = false;
        /// <summary>La chiusura giornaliera libera tavoli e ombrelloni sospesi.</summary>
        public bool EODClearSctSospesi { get; set; } = false;

        /// <summary>Cassa autonoma (o master) oppure slave di una cassa master.</summary>
        public CommonElements.TipoRete TipoRete { get; set; } = CommonElements.TipoRete.Standalone;
        /// <summary>Cassa slave: indirizzo della cassa master.</summary>
        public string IndirizzoIPMaster { get; set; } = "127.0.0.1";
        /// <summary>Cassa slave: indirizzo su cui questa cassa riceve i dati dal master.</summary>
        public string IndirizzoIPLocale { get; set; } = "127.0.0.1";
        /// <summary>Cassa slave: numero di cassa assegnato dal master alla registrazione.</summary>
        public int NumeroCassa { get; set; } = 1;

        #endregion

        /// <summary>
        /// File delle impostazioni, accanto al programma.
        /// </summary>
        public static string PathFileCfgPredefinito
        {
            get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TransactionCfg.cfg"); }
        }

        public string PathFileCfg
        {
            get { return PathFileCfgPredefinito; }
        }

        private PropertyInfo[] Impostazioni
        {
            get { return GetType().GetProperties().Where(p => p.CanWrite).ToArray(); }
        }

        /// <summary>
        /// Ricarica le impostazioni dal file; un file assente lascia i valori attuali. 0 se caricate.
        /// </summary>
        public int CaricaCfg()
        {
            try
            {
                if (!File.Exists(PathFileCfg))
                    return 0;
                foreach (string riga in File.ReadAllLines(PathFileCfg))
                {
                    int uguale = riga.IndexOf('=');
                    if (uguale <= 0)
                        continue;
                    PropertyInfo p = Impostazioni.FirstOrDefault(i => i.Name == riga.Substring(0, uguale).Trim());
                    if (p == null)
                        continue;
                    string valore = riga.Substring(uguale + 1).Trim();
                    p.SetValue(this, p.PropertyType.IsEnum
                        ? Enum.Parse(p.PropertyType, valore)
                        : Convert.ChangeType(valore, p.PropertyType, CultureInfo.InvariantCulture));
                }
                return 0;
            }
            catch (Exception ex)
            {
                CommonElements.LogErrori("CaricaCfg: " + ex.ToString());
                return -1;
            }
        }

        /// <summary>
        /// Scrive tutte le impostazioni nel file. 0 se scritte.
        /// </summary>
        public int Salva()
        {
            try
            {
                File.WriteAllLines(PathFileCfg, Impostazioni.Select(p =>
                    p.Name + "=" + Convert.ToString(p.GetValue(this), CultureInfo.InvariantCulture)));
                return 0;
            }
            catch (Exception ex)
            {
                CommonElements.LogErrori("Salva configurazione: " + ex.ToString());
                return -1;
            }
        }
    }
}
