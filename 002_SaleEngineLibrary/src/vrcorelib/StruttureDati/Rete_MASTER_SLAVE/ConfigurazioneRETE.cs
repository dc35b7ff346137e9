using System;
using System.Collections.Generic;
using CommonLibrary;
using StruttureDati;
using vrcorelib.StruttureDati.Rete;

namespace vrcorelib.StruttureDati.Rete_MASTER_SLAVE
{
    /// <summary>
    /// Configurazione di rete della cassa, dalle impostazioni (TransactionCfg): cassa autonoma/master
    /// o slave. Per una slave DatiSlave[0] è questa cassa presso il suo master: indirizzo del master
    /// (IPServer), indirizzo su cui riceve, numero di cassa assegnato.
    /// </summary>
    public class ConfigurazioneRETE
    {
        public CommonElements.TipoRete CfgRete { get; private set; }
        public List<cfgSlave> DatiSlave { get; private set; }

        public ConfigurazioneRETE(GestoreLicenze licenza, TransactionCfg cfg)
        {
            Aggiorna(licenza, cfg);
        }

        /// <summary>
        /// Rilegge la configurazione dalle impostazioni (dopo un aggiornamento ricevuto dal master).
        /// </summary>
        public void Aggiorna(GestoreLicenze licenza, TransactionCfg cfg)
        {
            CfgRete = cfg.TipoRete;
            DatiSlave = new List<cfgSlave>()
            {
                new cfgSlave()
                {
                    SN = licenza.SN ?? string.Empty,
                    HostName = Environment.MachineName,
                    IPServer = cfg.IndirizzoIPMaster,
                    PreferredIPForDataRecive = cfg.IndirizzoIPLocale,
                    LastECRNumber = cfg.NumeroCassa
                }
            };
        }
    }
}
