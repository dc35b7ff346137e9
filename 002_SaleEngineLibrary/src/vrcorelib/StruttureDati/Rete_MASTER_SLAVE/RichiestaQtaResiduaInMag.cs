using System;
using System.IO;
using System.Text;
using vrcorelib.StruttureDati.Rete;
using vrdbInterface;

namespace vrcorelib.StruttureDati.Rete_MASTER_SLAVE
{
    /// <summary>
    /// Quantità residua in magazzino di un articolo, chiesta al master (messaggio 6).
    /// V: il codice di vendita in UTF-8; risposta "OK" e un secondo record con il decimal (BinaryWriter, 16 byte).
    /// </summary>
    public class RichiestaQtaResiduaInMag
    {
        private readonly cfgSlave _master;
        private readonly string _codice;

        public decimal QtaResidua { get; private set; }

        public RichiestaQtaResiduaInMag(cfgSlave master, string codiceVendita)
        {
            _master = master;
            _codice = codiceVendita;
        }

        /// <summary>
        /// 0 se il master ha risposto (QtaResidua valorizzata); altrimenti il motivo in rispostaServer.
        /// </summary>
        public int Invia(ref string rispostaServer)
        {
            byte[] dati;
            int esito = ClientRete.Invia(_master, Documento.RICHIESTA_QTARESIDUA_IN_MAGAZZINO, Encoding.UTF8.GetBytes(_codice), out dati, out rispostaServer);
            if (esito == 0)
            {
                if (dati == null || dati.Length != 16)
                {
                    rispostaServer = "QTA RESIDUA NON RICEVUTA";
                    return -1;
                }
                using (BinaryReader br = new BinaryReader(new MemoryStream(dati)))
                    QtaResidua = br.ReadDecimal();
            }
            return esito;
        }

        /// <summary>
        /// Lato master: quantità disponibile in magazzino del codice richiesto.
        /// </summary>
        public static int Ricevi(byte[] v, out decimal qta, out string errMsg)
        {
            errMsg = string.Empty;
            qta = 0;
            try
            {
                qta = Convert.ToDecimal(new InterfacciaDB().QtaMagazzinoDisponibile(Encoding.UTF8.GetString(v)));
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
