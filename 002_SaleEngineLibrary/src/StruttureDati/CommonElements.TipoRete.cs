namespace StruttureDati
{
    public static partial class CommonElements
    {
        /// <summary>
        /// Ruolo della cassa in rete (ConfigurazioneRETE.CfgRete). Per una cassa slave la cassa principale a cui rivolgersi è in DatiSlave[0].
        /// Gli altri nomi della cassa slave sono lo stesso valore: restano perché TransactionCfg.cfg salva il ruolo per nome.
        /// </summary>
        public enum TipoRete
        {
            /// <summary>Cassa principale o isolata.</summary>
            Standalone = 0,
            /// <summary>Cassa slave di una cassa principale.</summary>
            SLAVE = 1,
            Slave = SLAVE,
            SlaveMode = SLAVE,
            CassaSLAVE = SLAVE,
            RMSC = SLAVE,
            CassaPrincipaleConClientVenditaInRemoto = SLAVE
        }
    }
}
