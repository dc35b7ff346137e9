using System.Collections.Generic;
using StruttureDati;

namespace vrcorelib.StruttureDati.Rete_MASTER_SLAVE
{
    /// <summary>
    /// Tipi (T) dei messaggi tra le casse, come nei commenti del server (AsynchronousSocketListener).
    /// I palmari usano 94-99.
    /// </summary>
    public enum Documento
    {
        /// <summary>1: registrazione di una cassa slave.</summary>
        REGISTRAZIONE_NUOVO_SLAVE = 1,
        /// <summary>2: ricezione dei file del database (e configurazione, immagini) sulla slave.</summary>
        RICHIESTA_FILE_DATABASE_SLAVE = 2,
        /// <summary>4: comande di un tavolo dalla slave al master.</summary>
        INVIO_COMANDE_A_MASTER_TAVOLO_SALA = 4,
        /// <summary>5: movimenti di un tavolo dal master alla slave.</summary>
        INVIO_COMANDE_A_SLAVE_TAVOLO_SALA = 5,
        /// <summary>6: quantità residua in magazzino di un articolo.</summary>
        RICHIESTA_QTARESIDUA_IN_MAGAZZINO = 6,
        /// <summary>7: scontrini della slave al master.</summary>
        INVIO_SCONTRINI_SLAVE_TO_MASTER = 7,
        /// <summary>8: libera tavolo (scontrino dal conto sulla slave).</summary>
        INVIO_COMANDE_A_SLAVE_LIBERA_TAVOLO_SALA = 8,
        /// <summary>9: unione (accorpamento) di tavoli.</summary>
        INVIO_COMANDO_UNISCI_TAVOLO = 9,
        /// <summary>10: migrazione di un tavolo in un altro.</summary>
        INVIO_COMANDO_MIGRA_TAVOLO = 10
    }

    /// <summary>
    /// Salva sul master le comande di un tavolo ricevute da una slave.
    /// </summary>
    public delegate int dLRiceviSCT(Scontrino dati, out string errMsg);

    /// <summary>
    /// Registra sul master le vendite ricevute da una slave.
    /// </summary>
    public delegate int dlRiceviVendite(List<Scontrino> dati, out string errMsg);
}
