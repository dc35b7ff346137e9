using System;
using System.Configuration;
using System.IO;
using System.Net.Sockets;
using System.Text;
using vrcorelib.StruttureDati.Rete;

namespace vrcorelib.StruttureDati.Rete_MASTER_SLAVE
{
    /// <summary>
    /// Client TCP del server (AsynchronousSocketListener) della cassa master: un messaggio per connessione.
    /// Indirizzo: cfgSlave.IPServer; porta: impostazione "PortaServerCasse" del .config (predefinita 4444, quella del server).
    /// </summary>
    internal static class ClientRete
    {
        internal static int Porta
        {
            get
            {
                string p = ConfigurationManager.AppSettings["PortaServerCasse"];
                return string.IsNullOrEmpty(p) ? 4444 : Convert.ToInt32(p);
            }
        }

        /// <summary>
        /// Invia [T][L][V] al master e legge la risposta fino alla chiusura della connessione.
        /// 0 se il primo record vale "OK" (datiRisposta = V del secondo record, se presente);
        /// altrimenti -1 con il testo del master (o l'errore di rete) in errMsg.
        /// </summary>
        internal static int Invia(cfgSlave master, Documento tipo, byte[] dati, out byte[] datiRisposta, out string errMsg)
        {
            datiRisposta = null;
            errMsg = string.Empty;
            try
            {
                byte[] risposta;
                using (TcpClient client = new TcpClient())
                {
                    client.ReceiveTimeout = 60000;
                    client.Connect(master.IPServer, Porta);
                    NetworkStream ns = client.GetStream();
                    byte[] frame = new TLVCostructor((byte)tipo, dati, true).dataToSend;
                    ns.Write(frame, 0, frame.Length);
                    using (MemoryStream ms = new MemoryStream())
                    {
                        ns.CopyTo(ms);
                        risposta = ms.ToArray();
                    }
                }
                TLVParser r1 = new TLVParser(risposta);
                if (!r1.isComplete)
                {
                    errMsg = "NESSUNA RISPOSTA DAL SERVER " + master.IPServer;
                    return -1;
                }
                string testo = Encoding.UTF8.GetString(r1.V);
                if (testo != "OK")
                {
                    errMsg = testo;
                    return -1;
                }
                int resto = risposta.Length - 5 - r1.V.Length;
                if (resto > 0)
                {
                    byte[] b = new byte[resto];
                    Array.Copy(risposta, risposta.Length - resto, b, 0, resto);
                    TLVParser r2 = new TLVParser(b);
                    if (!r2.isComplete)
                    {
                        errMsg = "RISPOSTA INCOMPLETA DAL SERVER " + master.IPServer;
                        return -1;
                    }
                    datiRisposta = r2.V;
                }
                return 0;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return -1;
            }
        }

        /// <summary>
        /// Scrive i dati ricevuti in un file temporaneo (per le letture da file di Scontrino e DataCollection).
        /// </summary>
        internal static string FileTemporaneo(byte[] dati)
        {
            string f = Path.GetTempFileName();
            File.WriteAllBytes(f, dati);
            return f;
        }
    }
}
