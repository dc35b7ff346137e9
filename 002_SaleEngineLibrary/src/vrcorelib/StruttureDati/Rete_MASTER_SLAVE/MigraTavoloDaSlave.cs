using System;
using System.IO;
using CommonLibrary;
using StruttureDati;
using vrcorelib.StruttureDati.Rete.MSG;
using vrdbInterface;

namespace vrcorelib.StruttureDati.Rete_MASTER_SLAVE
{
    /// <summary>
    /// La slave chiede al master di spostare un tavolo su un tavolo libero (messaggio 10).
    /// V: MsgTavolo in XML (Sala, Numero: sorgente; SalaDestinazione, NumeroDestinazione).
    /// </summary>
    public static class MigraTavoloDaSlave
    {
        /// <summary>
        /// Come TransactionActivity.MigrazioneTavolo: rifiutata se la destinazione non è libera; il file del tavolo
        /// passa alla destinazione nello stesso stato (preconto o occupato), con la merce prenotata.
        /// </summary>
        public static int Ricevi(GestoreLicenze licenza, TransactionCfg tcfg, ConfigurazioneRETE rete, byte[] v, out string errMsg)
        {
            errMsg = string.Empty;
            try
            {
                MsgTavolo m = MsgXml.FromBytes<MsgTavolo>(v);
                int sala = Convert.ToInt32(m.Sala), numero = Convert.ToInt32(m.Numero);
                int salaDest = Convert.ToInt32(m.SalaDestinazione), numeroDest = Convert.ToInt32(m.NumeroDestinazione);
                if (elementiGestioneTavoli.stato(salaDest, numeroDest) != SituazioneTavolo.LIBERO)
                {
                    errMsg = "Il tavolo di destinazione è occupato.\r\nPer unire i tavoli utilizzare l'apposita funzione";
                    return -1;
                }
                string sorgente = elementiGestioneTavoli.NomeFileSemaforo(sala, numero);
                string destinazione = elementiGestioneTavoli.stato(sala, numero) == SituazioneTavolo.PRECONTO ?
                    elementiGestioneTavoli.FileTavoloPreConto(salaDest, numeroDest) : elementiGestioneTavoli.FileTavoloOccupato(salaDest, numeroDest);
                File.Copy(sorgente, destinazione, true);
                File.Delete(sorgente);
                // La merce prenotata segue il conto.
                Scontrino sct = new Scontrino();
                if (Scontrino.LeggiFileScontrin(destinazione, ref sct, ref errMsg) != 0)
                    return -1;
                appoWorkDB.PulisciMagazzinoTavolo(sala, numero);
                appoWorkDB.PrenotaArtMagazzinoTavoli(salaDest, numeroDest, sct.Articoli);
                return 0;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return -1;
            }
        }
    }
}
