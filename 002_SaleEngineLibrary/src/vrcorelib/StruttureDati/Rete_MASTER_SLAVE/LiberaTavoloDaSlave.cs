using System;
using StruttureDati;
using vrcorelib.StruttureDati.Rete;
using vrcorelib.StruttureDati.Rete.MSG;
using vrdbInterface;

namespace vrcorelib.StruttureDati.Rete_MASTER_SLAVE
{
    /// <summary>
    /// La slave chiede al master di liberare un tavolo (messaggio 8). V: MsgTavolo (Sala, Numero) in XML.
    /// </summary>
    public class LiberaTavoloDaSlave
    {
        private readonly cfgSlave _master;
        private readonly MsgTavolo _tavolo;

        public LiberaTavoloDaSlave(cfgSlave master, string sala, string numero)
        {
            _master = master;
            _tavolo = new MsgTavolo { Sala = sala, Numero = numero };
        }

        /// <summary>
        /// 0 se il master ha liberato il tavolo.
        /// </summary>
        public int Invia(out string errMsg)
        {
            byte[] risposta;
            return ClientRete.Invia(_master, Documento.INVIO_COMANDE_A_SLAVE_LIBERA_TAVOLO_SALA, MsgXml.ToBytes(_tavolo), out risposta, out errMsg);
        }

        /// <summary>
        /// Lato master: libera il tavolo come a fine scontrino (file, unione, merce prenotata).
        /// </summary>
        public static int Ricevi(byte[] v, out string errMsg)
        {
            errMsg = string.Empty;
            try
            {
                MsgTavolo m = MsgXml.FromBytes<MsgTavolo>(v);
                Tavolo t = new Tavolo { Sala = Convert.ToInt32(m.Sala), Numero = Convert.ToInt32(m.Numero) };
                elementiGestioneTavoli.LiberaTavolo(t.Sala, t.Numero);
                appoWorkDB.DividiTavoli(t);
                appoWorkDB.PulisciMagazzinoTavolo(t.Sala, t.Numero);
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
