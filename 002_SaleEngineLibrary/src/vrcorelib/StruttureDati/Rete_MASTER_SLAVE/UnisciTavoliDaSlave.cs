using System;
using System.Linq;
using CommonLibrary;
using StruttureDati;
using vrcorelib.StruttureDati.Rete.MSG;
using vrdbInterface;

namespace vrcorelib.StruttureDati.Rete_MASTER_SLAVE
{
    /// <summary>
    /// La slave chiede al master di unire un tavolo a un tavolo principale della stessa sala (messaggio 9; anche per accorpare).
    /// V: MsgTavolo in XML (Sala, Numero: il tavolo che si unisce; NumeroDestinazione: il principale).
    /// </summary>
    public static class UnisciTavoliDaSlave
    {
        /// <summary>
        /// Il conto del tavolo (se c'è) passa al principale: le sue righe, senza testata e chiusura, sono accodate
        /// e rinumerate (o il conto intero se il principale è libero), il principale torna occupato, la merce prenotata
        /// lo segue. Poi il tavolo resta unito al principale (appoWorkDB): i suoi ordini vanno sul conto del principale.
        /// </summary>
        public static int Ricevi(GestoreLicenze licenza, TransactionCfg tcfg, ConfigurazioneRETE rete, byte[] v, out string errMsg)
        {
            errMsg = string.Empty;
            try
            {
                MsgTavolo m = MsgXml.FromBytes<MsgTavolo>(v);
                int sala = Convert.ToInt32(m.Sala), numero = Convert.ToInt32(m.Numero), principale = Convert.ToInt32(m.NumeroDestinazione);
                if (elementiGestioneTavoli.stato(sala, numero) != SituazioneTavolo.LIBERO)
                {
                    Scontrino sorgente = new Scontrino(), conto = new Scontrino();
                    if (Scontrino.LeggiFileScontrin(elementiGestioneTavoli.NomeFileSemaforo(sala, numero), ref sorgente, ref errMsg) != 0)
                        return -1;
                    if (elementiGestioneTavoli.stato(sala, principale) == SituazioneTavolo.LIBERO)
                        conto = sorgente;
                    else
                    {
                        if (Scontrino.LeggiFileScontrin(elementiGestioneTavoli.NomeFileSemaforo(sala, principale), ref conto, ref errMsg) != 0)
                            return -1;
                        // Le righe del tavolo, senza testata e chiusura, seguono quelle del principale con i loro collegamenti.
                        sorgente.RiordinaProgressivi(conto.ProgressivoSCTAttuale + 1, false);
                        conto.AddItems(sorgente.ElementiScontrino.ToArray(), false);
                    }
                    elementiGestioneTavoli.LiberaTavolo(sala, principale);
                    conto.ScriviFileScontrin(elementiGestioneTavoli.FileTavoloOccupato(sala, principale));
                    elementiGestioneTavoli.LiberaTavolo(sala, numero);
                    appoWorkDB.PulisciMagazzinoTavolo(sala, numero);
                    appoWorkDB.PrenotaArtMagazzinoTavoli(sala, principale, conto.Articoli);
                }
                appoWorkDB.UnisciTavoli(sala, principale, numero);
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
