using System;
using System.IO;
using System.Linq;
using StruttureDati;
using vrcorelib.StruttureDati.Rete;

namespace vrcorelib.StruttureDati.Rete_MASTER_SLAVE
{
    /// <summary>
    /// Vendite della slave al master (messaggio 7). V: il file XML di una DataCollection con gli scontrini.
    /// </summary>
    public class InvioScontriniSlaveToMaster
    {
        private readonly cfgSlave _master;
        private readonly DataCollection _dati;

        public InvioScontriniSlaveToMaster(cfgSlave master, DataCollection dati)
        {
            _master = master;
            _dati = dati;
        }

        /// <summary>
        /// 0 solo se il master ha registrato tutti gli scontrini.
        /// </summary>
        public int Invia(ref string errMsg)
        {
            string tmp = Path.GetTempFileName();
            try
            {
                _dati.Salva(tmp);
                byte[] risposta;
                return ClientRete.Invia(_master, Documento.INVIO_SCONTRINI_SLAVE_TO_MASTER, File.ReadAllBytes(tmp), out risposta, out errMsg);
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return -1;
            }
            finally
            {
                File.Delete(tmp);
            }
        }

        /// <summary>
        /// Lato master: legge gli scontrini ricevuti e li passa a salva.
        /// </summary>
        public static int Ricevi(dlRiceviVendite salva, byte[] v, out string errMsg)
        {
            errMsg = string.Empty;
            string tmp = ClientRete.FileTemporaneo(v);
            try
            {
                DataCollection dc = new DataCollection();
                if (dc.Carica(tmp, ref errMsg) != 0)
                    return -1;
                return salva(dc.ElencoScontrini.ToList(), out errMsg);
            }
            finally
            {
                File.Delete(tmp);
            }
        }
    }
}
