using System;
using System.IO;
using StruttureDati;
using vrcorelib.StruttureDati.Rete.MSG;

namespace vrcorelib.StruttureDati.Rete_MASTER_SLAVE
{
    /// <summary>
    /// Movimenti di un tavolo del master chiesti da una slave (messaggio 5). V: MsgTavolo (Sala, Numero) in XML;
    /// risposta "OK" e un secondo record con lo scontrino del tavolo (Scontrino.ToXmlString; vuoto se il tavolo è libero).
    /// </summary>
    public static class InvioMovimentiTavoloDaMaster
    {
        public static int Ricevi(byte[] v, out Scontrino sct, out string errMsg)
        {
            errMsg = string.Empty;
            sct = new Scontrino();
            try
            {
                MsgTavolo m = MsgXml.FromBytes<MsgTavolo>(v);
                string file = elementiGestioneTavoli.NomeFileSemaforo(Convert.ToInt32(m.Sala), Convert.ToInt32(m.Numero));
                if (!File.Exists(file))
                    return 0;
                return Scontrino.LeggiFileScontrin(file, ref sct, ref errMsg);
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return -1;
            }
        }
    }
}
