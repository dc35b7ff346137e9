using System;
using System.IO;
using System.Text;
using StruttureDati;
using vrcorelib.StruttureDati.Rete;

namespace vrcorelib.StruttureDati.Rete_MASTER_SLAVE
{
    /// <summary>
    /// Comande di un tavolo dalla slave al master (messaggio 4). V: lo scontrino in XML (Scontrino.ToXmlString) con i nuovi
    /// elementi, chiuso da una SospensioneSct con motivazione "SALA: s TAVOLO:t".
    /// </summary>
    public class InvioMovimentiTavoloDaSlave
    {
        private readonly cfgSlave _master;
        private readonly Scontrino _scontrino;

        public InvioMovimentiTavoloDaSlave(cfgSlave master, Scontrino scontrino)
        {
            _master = master;
            _scontrino = scontrino;
        }

        /// <summary>
        /// 0 se il master ha messo le comande sul tavolo.
        /// </summary>
        public int Invia(ref string errMsg)
        {
            byte[] risposta;
            return ClientRete.Invia(_master, Documento.INVIO_COMANDE_A_MASTER_TAVOLO_SALA, Encoding.UTF8.GetBytes(_scontrino.ToXmlString()), out risposta, out errMsg);
        }

        /// <summary>
        /// Lato master: legge lo scontrino ricevuto e lo passa a salva.
        /// </summary>
        public static int Ricevi(dLRiceviSCT salva, byte[] v, out string errMsg)
        {
            errMsg = string.Empty;
            string tmp = ClientRete.FileTemporaneo(v);
            try
            {
                Scontrino sct = new Scontrino();
                if (Scontrino.LeggiFileScontrin(tmp, ref sct, ref errMsg) != 0)
                    return -1;
                return salva(sct, out errMsg);
            }
            finally
            {
                File.Delete(tmp);
            }
        }
    }
}
