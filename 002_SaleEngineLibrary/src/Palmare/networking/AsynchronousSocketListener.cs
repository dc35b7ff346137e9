/*
 * Runs a TCP server on port 4444 that answers handheld Android terminals and slave cash registers.
 * Each accepted connection gets its own StateObject, which collects received bytes until a
 * TLVParser reports a complete packet. That packet's type is then dispatched to a handler, and a
 * reply is built and sent. After the reply is sent the socket is shut down and closed, so each
 * connection carries one request and one reply. The static delegates must be assigned by the host,
 * and StartListening must store its configuration before requests arrive, because the handlers
 * read this shared static state.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Net.Sockets;
using System.Net;
using System.Threading;
using CommonLibrary;
using vrcorelib.StruttureDati;
using Palmare;
using StruttureDati;
using System.IO;
using vrcorelib.StruttureDati.Rete_MASTER_SLAVE;
using System.Data;
using vrcorelib;

namespace Palmare.networking
{
    // State object for reading client data asynchronously  
    public class StateObject
    {
        // Client  socket.  
        public Socket workSocket = null;
        // Size of receive buffer.  
        public const int BufferSize = 1024;
        // Receive buffer.  
        public byte[] buffer = new byte[BufferSize];
        // Received data.
        public List<byte> DatiCompleti = new List<byte>();
    }

    /// <summary>
    /// Hook that saves an order received from a handheld (type 97). A return of 0 means success;
    /// any other value makes the server send errMsg back as the reply text.
    /// </summary>
    public delegate int dlSalvaComanda(Palmare.FromAndroid.comanda dati, out string errMsg);
    /// <summary>
    /// Hook that registers a handheld terminal id (type 95), with the same convention: 0 means
    /// success and any other value means errMsg is returned to the client.
    /// </summary>
    public delegate int dlRegistraPalmare(string idPalmare, out string errMsg);
    /// <summary>
    /// Hook that registers a slave register. The config is passed by ref so the callback can change
    /// it, and the changed config is serialized back into the binary part of the reply.
    /// </summary>
    public delegate int dlRegistraCassaSlave(ref vrcorelib.StruttureDati.Rete.cfgSlave dati, out string errMsg);

    /// <summary>
    /// Static TCP server: StartListening owns the accept loop, and all callbacks share the static
    /// fields below.
    /// </summary>
    public class AsynchronousSocketListener    {
        // Thread signal.  
        public static ManualResetEvent allDone = new ManualResetEvent(false);
        /// <summary>
        /// Checked for null before use in case 97; when it is null the client gets the text "ERRORE
        /// INIZIALIZZAZIONE SERVER".
        /// </summary>
        public static dlSalvaComanda SalvaComanda;
        /// <summary>
        /// Used by case 95, with the same null check and the same initialization-error reply as
        /// SalvaComanda.
        /// </summary>
        public static dlRegistraPalmare RegistraPalmare;
        /// <summary>
        /// Used by the slave registration case, with the same null check as the other hooks.
        /// </summary>
        public static dlRegistraCassaSlave RegistraCassaSlave;
        /// <summary>
        /// Passed as-is to InvioMovimentiTavoloDaSlave.Ricevi; no null check is made here.
        /// </summary>
        public static dLRiceviSCT SalvaComandaCassaSLAVE;
        /// <summary>
        /// Passed as-is to InvioScontriniSlaveToMaster.Ricevi, again without a null check here.
        /// </summary>
        public static dlRiceviVendite SalvaVenditeSLAVE;


        /// <summary>
        /// Whitelist of packet types. When a complete packet's type is not in this list, the
        /// connection is closed without any reply.
        /// </summary>
        public static List<int> Protocollo;
        /// <summary>
        /// The static constructor runs once, before the class is first used, so the whitelist and
        /// the log file name are fixed for the rest of the process.
        /// </summary>
        static AsynchronousSocketListener()
        {
            //0   È la segnalazione di caricamento db 
            //1   È la registrazione di una cassa slave
            //2   È la ricezione di maov di tipo 21 (20 e 21)
            //3   È la conferma  di registrazione di unA cassa slave
            //4   Ricezione comande da slave
            //5   Ricezione movimenti tavolo a slave
            //6   Richiesta qta residua In magazzino art.  matco
            //7   Ricezione scontrini da slave
            //8   Invio ad No libero tavolo slave in caso di scontrino da conto
            //9   invio a slave unione tavolo (usata anche in caso di accorpa tavolo)
            //10  invio a slave migrazione un tavolo in un altro (migra tavolo)
            //99  Ricezione Progress caricamento Db
            //98  Ricezione piantina tavoli del palmare
            //97  Ricezione comanda
            //96  Ricezione richiesta di conto
            //95  Informazioni su Terminale Android
            //94  Updates comanda di un tavolo

            data = null;
            // The handheld types 94–99 are listed by number because their cases in ReadCallback
            // use literal values.
            Protocollo = new List<int>();
            Protocollo.Add(99);
            Protocollo.Add(98);
            Protocollo.Add(97);
            Protocollo.Add(96);
            Protocollo.Add(95);
            Protocollo.Add(94);

            // The slave-register types come from Documento, and each one has a matching case in
            // ReadCallback. A listed type that reached the default branch would get a reply with
            // an empty text part.
            Protocollo.Add((int)Documento.REGISTRAZIONE_NUOVO_SLAVE);
            Protocollo.Add((int)Documento.RICHIESTA_FILE_DATABASE_SLAVE);
            Protocollo.Add((int)Documento.INVIO_COMANDE_A_MASTER_TAVOLO_SALA);
            Protocollo.Add((int)Documento.INVIO_COMANDE_A_SLAVE_TAVOLO_SALA);
            Protocollo.Add((int)Documento.RICHIESTA_QTARESIDUA_IN_MAGAZZINO);
            Protocollo.Add((int)Documento.INVIO_SCONTRINI_SLAVE_TO_MASTER);
            Protocollo.Add((int)Documento.INVIO_COMANDE_A_SLAVE_LIBERA_TAVOLO_SALA);
            Protocollo.Add((int)Documento.INVIO_COMANDO_UNISCI_TAVOLO);
            Protocollo.Add((int)Documento.INVIO_COMANDO_MIGRA_TAVOLO);

            

            _messaggi = new StruttureDati.FileMessaggi();

            // The log name is built as ERR_SockerServer_ followed by the date as yyyyMMdd and
            // .log. Because it is computed here, errors keep going to the file named for the day
            // the class was first used.
            _NomeFileLog = "ERR_SockerServer_" + DateTime.Today.Year.ToString("0000")+DateTime.Today.Month.ToString("00")+DateTime.Today.Day.ToString("00")+".log";

        }
        /// <summary>
        /// Blocks the calling thread in an endless accept loop, on all IPv4 interfaces with a
        /// backlog of 100. The three config objects are stored first because the table-merge and
        /// table-migrate handlers read them.
        /// </summary>
        public static void StartListening(GestoreLicenze licenza, TransactionCfg tcfg, ConfigurazioneRETE rete)
        {
            _licenza = licenza;
            _tcfg = tcfg;
            _rete = rete;

            // Establish the local endpoint for the socket.  
            IPEndPoint localEndPoint = new IPEndPoint(IPAddress.Any, 4444);
            // Create a TCP/IP socket.  
            Socket listener = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
            // Bind the socket to the local endpoint and listen for incoming connections.  
            try {
                // If Bind or Listen fails, for example because the port is already in use, the
                // catch block logs the error, closes the listener and returns; the server is then
                // not running.
                listener.Bind(localEndPoint);
                listener.Listen(100);

                // Only one accept is pending at a time. The event is reset, BeginAccept is posted,
                // and the thread waits until AcceptCallback sets the event before looping to post
                // the next accept.
                while (true) {
                    // Set the event to nonsignaled state.  
                    allDone.Reset();
                    // Start an asynchronous socket to listen for connections.  
                    Console.WriteLine("Waiting for a connection...");
                    listener.BeginAccept(new AsyncCallback(AcceptCallback), listener);

                    // Wait until a connection is made before continuing.  
                    allDone.WaitOne();
                }
            }

            catch (Exception ex) {
                // Any exception here ends the loop for good; connections already accepted keep
                // working through their own callbacks.
                CommonElements.LogErrori(_NomeFileLog, "StartListening:" + ex.ToString());
                listener.Close();
            }


        }

        /// <summary>
        /// Completes an accept and starts reading the first chunk from the new client.
        /// </summary>
        public static void AcceptCallback(IAsyncResult ar)
        {
            // allDone is set before EndAccept runs, so the accept loop moves on even when this
            // accept then fails.
            try {
                // Signal the main thread to continue.  
                allDone.Set();

                // Get the socket that handles the client request.  
                Socket listener = (Socket)ar.AsyncState;
                // If EndAccept throws, the error is logged and no state object is created for that
                // attempt.
                Socket handler = listener.EndAccept(ar);

                // Create the state object.  
                StateObject state = new StateObject();
                // Each connection has its own StateObject, so bytes from different clients never
                // mix.
                state.workSocket = handler;
                // Reads up to BufferSize (1024) bytes; further chunks come through ReadCallback.
                handler.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0, new AsyncCallback(ReadCallback), state);
            } catch (Exception ex) {
                CommonElements.LogErrori(_NomeFileLog, "AcceptCallback:" + ex.ToString());
            }

        }
        /// <summary>
        /// Called once for each received chunk. It appends the chunk, re-parses everything received
        /// so far, and then either handles the packet, closes the socket, or asks for more data.
        /// </summary>
        public static void ReadCallback(IAsyncResult ar)
        {
            // The state object carries the socket and the bytes collected so far.
            StateObject state = (StateObject)ar.AsyncState;
            Socket handler = state.workSocket;
            try {

                // Read data from the client socket.   
                int bytesRead = handler.EndReceive(ar);

                // There  might be more data, so store the data received so far.
                byte[] Received;
                // A read of 0 bytes means the peer closed its side; nothing is appended, and the
                // branches below decide what happens next.
                if (bytesRead > 0) {
                    Received = new byte[bytesRead];
                    // Only the bytesRead bytes filled by this receive are copied, because the rest
                    // of the 1024-byte buffer may still hold data from an earlier chunk.
                    Array.Copy(state.buffer, 0, Received, 0, bytesRead);
                    state.DatiCompleti.AddRange(Received);
                }
                // The parser is rebuilt over all bytes received so far, so a split packet is
                // recognized once its last part arrives. For example, a 3000-byte packet read as
                // 1024, 1024 and 952 bytes parses as incomplete twice and as complete on the third
                // call.
                TLVParser Dati = new TLVParser(state.DatiCompleti.ToArray());

                // Check whether the packet is complete. If it is not, read  
                // more data.  
                if (Dati.isComplete) {
                    // A complete packet with a type outside Protocollo falls through to the else
                    // branch, which closes the socket without replying.
                    if (Protocollo.Contains(Dati.T)) {
                        // The reply is built in memory and sent in a single Send call.
                        using (MemoryStream memoryStream = new MemoryStream()) {
                            using (BinaryWriter writer = new BinaryWriter(memoryStream)) {
                                int retVal = 0;
                                string errMsg = string.Empty;
                                // DatiX holds the reply text, which is always present; BinDataX
                                // holds optional binary data that is sent as a second TLV.
                                List<byte> DatiX = new List<byte>();
                                List<byte> BinDataX = new List<byte>();

                                // Every case fills DatiX with either "OK", result data, or an
                                // error message; some successful cases also fill BinDataX.
                                switch (Dati.T) {
                                    case 99:
                                        // V is decoded as UTF-8 text. The reply is the loader's
                                        // error text when loading failed, and otherwise the XML of
                                        // its Dp data.
                                        Palmare.ToAndroid.CaricamentoDB cd = new Palmare.ToAndroid.CaricamentoDB(Encoding.UTF8.GetString(Dati.V));
                                        if (cd.ErroreCaricamento) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes(cd.AlfaErroreCaricamento));
                                        } else {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes(cd.Dp.ToXmlString()));
                                        }
                                        break;
                                    case 98:
                                        string StrMsg = Encoding.UTF8.GetString(Dati.V);
                                        // Decodes V as UTF-8 and replies with the XML of the table
                                        // layout built from it.
                                        Palmare.ToAndroid.CaricamentoTavoli ct = new Palmare.ToAndroid.CaricamentoTavoli(StrMsg);
                                        DatiX.AddRange(Encoding.UTF8.GetBytes(ct.ST.ToXmlString()));
                                        break;
                                    case 97:
                                        Palmare.FromAndroid.comanda PacketComanda = new Palmare.FromAndroid.comanda();
                                        // Checks run in order: XML parse, then whether the hook is
                                        // set, then the hook itself. The first failure decides the
                                        // reply text.
                                        retVal = Palmare.FromAndroid.comanda.fromXml(Dati.V, out PacketComanda, out errMsg);
                                        if (retVal != 0) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes(errMsg));
                                        } else if (SalvaComanda == null) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes("ERRORE INIZIALIZZAZIONE SERVER"));
                                        } else if (SalvaComanda(PacketComanda, out errMsg) != 0) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes(errMsg));
                                        } else {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes("OK"));
                                        }
                                        break;
                                    case 96:
                                        Palmare.FromAndroid.richiestaconto rct = new Palmare.FromAndroid.richiestaconto();
                                        retVal = Palmare.FromAndroid.richiestaconto.fromXml(Dati.V, out rct, out errMsg);
                                        // SaveXml runs only when parsing succeeded, so errMsg
                                        // holds the message from whichever step failed first.
                                        if (retVal == 0) retVal = Palmare.FromAndroid.richiestaconto.SaveXml(rct, out errMsg);
                                        if (retVal != 0) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes(errMsg));
                                        } else {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes("OK"));
                                        }

                                        break;
                                    case 95:
                                        String idTerminale = Encoding.UTF8.GetString(Dati.V);
                                        // An empty terminal id is rejected before the registration
                                        // hook is called.
                                        if (idTerminale == string.Empty) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes("ERRORE RICEZIONE ID TERMINALE."));
                                        } else if (RegistraPalmare == null) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes("ERRORE INIZIALIZZAZIONE SERVER"));
                                        } else if (RegistraPalmare(idTerminale, out errMsg)!=0) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes(errMsg));
                                        } else {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes("OK"));
                                        }

                                        break;
                                    case 94:
                                        Palmare.FromAndroid.richiestaconto rcv = new Palmare.FromAndroid.richiestaconto();
                                        // Reuses the bill-request XML format only to read the room
                                        // and table values.
                                        retVal = Palmare.FromAndroid.richiestaconto.fromXml(Dati.V, out rcv, out errMsg);
                                        
                                        if (retVal != 0) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes(errMsg));
                                        } else {
                                            // The reply is the XML of the earlier orders for the
                                            // room and table named in the request.
                                            Palmare.ToAndroid.RichiestaVecchieComande rvc = new Palmare.ToAndroid.RichiestaVecchieComande(rcv.sala,rcv.tavolo);
                                            DatiX.AddRange(Encoding.UTF8.GetBytes(rvc.ROT.ToXmlString()));
                                        }
                                        
                                        break;


                                    case (int)Documento.RICHIESTA_FILE_DATABASE_SLAVE:
                                        // Hands the raw value to InvioDBSlave.Ricevi; a return of
                                        // 0 gives "OK", and anything else gives its errMsg.
                                        if (InvioDBSlave.Ricevi(Dati.V, out errMsg) == 0) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes("OK"));
                                        } else {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes(errMsg));
                                        }
                                        break;
                                    case (int)Documento.REGISTRAZIONE_NUOVO_SLAVE:
                                        vrcorelib.StruttureDati.Rete.cfgSlave sc = new vrcorelib.StruttureDati.Rete.cfgSlave();
                                        // Parses the slave config, then applies the same order of
                                        // checks as case 97: parse, then hook set, then hook
                                        // result.
                                        retVal = vrcorelib.StruttureDati.Rete.cfgSlave.fromXml(Dati.V, out sc, out errMsg);
                                        if (retVal != 0) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes(errMsg));
                                        } else if (RegistraCassaSlave == null) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes("ERRORE INIZIALIZZAZIONE SERVER"));
                                        } else if (RegistraCassaSlave(ref sc, out errMsg) != 0) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes(errMsg));
                                        } else {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes("OK"));
                                            BinDataX.Clear();
                                            // BinDataX is an out argument here, so ToXmlStream
                                            // replaces the list that was just cleared. The result
                                            // comes from sc after the hook may have changed it.
                                            sc.ToXmlStream(out BinDataX, out errMsg);

                                        }
                                        break;
                                    case (int)Documento.INVIO_COMANDE_A_MASTER_TAVOLO_SALA:
                                        // Passes the slave-order hook through to the receiver,
                                        // which gets it even if it has not been assigned.
                                        if (InvioMovimentiTavoloDaSlave.Ricevi(SalvaComandaCassaSLAVE, Dati.V, out errMsg) == 0) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes("OK"));
                                        } else {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes(errMsg));
                                        }
                                        break;
                                    case (int)Documento.INVIO_COMANDE_A_SLAVE_TAVOLO_SALA:
                                        StruttureDati.Scontrino SCT = new StruttureDati.Scontrino();
                                        // On success the receipt is returned both as "OK" and as
                                        // its XML in the binary part.
                                        if (InvioMovimentiTavoloDaMaster.Ricevi(Dati.V, out SCT, out errMsg) == 0) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes("OK"));
                                            BinDataX.Clear();
                                            BinDataX.AddRange(Encoding.UTF8.GetBytes(SCT.ToXmlString()));
                                        } else {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes(errMsg));
                                        }
                                        break;
                                    case (int)Documento.INVIO_COMANDE_A_SLAVE_LIBERA_TAVOLO_SALA:
                                        // A return of 0 gives "OK"; anything else sends errMsg
                                        // back.
                                        if (LiberaTavoloDaSlave.Ricevi(Dati.V, out errMsg) == 0) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes("OK"));
                                        } else {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes(errMsg));
                                        }
                                        break;

                                    case (int)Documento.INVIO_COMANDO_UNISCI_TAVOLO:
                                        // Uses the license, transaction config and network config
                                        // that StartListening stored.
                                        if (UnisciTavoliDaSlave.Ricevi(_licenza, _tcfg, _rete, Dati.V, out errMsg) == 0) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes("OK"));
                                        } else {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes(errMsg));
                                        }
                                        break;
                                    case (int)Documento.INVIO_COMANDO_MIGRA_TAVOLO:
                                        // Uses the same stored configuration as the table-merge
                                        // case.
                                        if (MigraTavoloDaSlave.Ricevi(_licenza, _tcfg, _rete, Dati.V, out errMsg) == 0) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes("OK"));
                                        } else {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes(errMsg));
                                        }
                                        break;

                                    case (int)Documento.INVIO_SCONTRINI_SLAVE_TO_MASTER:
                                        // Hands the sales hook and the raw value to the receiver,
                                        // with the usual "OK" or errMsg reply.
                                        if (InvioScontriniSlaveToMaster.Ricevi(SalvaVenditeSLAVE, Dati.V, out errMsg) == 0) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes("OK"));
                                        } else {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes(errMsg));
                                        }
                                        break;

                                    case (int)Documento.RICHIESTA_QTARESIDUA_IN_MAGAZZINO:
                                        // Il valore restituito in caso di OK - non è nullo - e deve essere un decimale.
                                        decimal QtaResiduaMagazzino = 0;
                                        // On success the quantity goes into the binary part as the
                                        // 16 bytes that BinaryWriter writes for a decimal.
                                        if (RichiestaQtaResiduaInMag.Ricevi(Dati.V, out QtaResiduaMagazzino, out errMsg) == 0) {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes("OK"));
                                            BinDataX.Clear();
                                            using (MemoryStream stream = new MemoryStream())
                                            using (BinaryWriter wr = new BinaryWriter(stream)) {
                                                // A separate stream is used so that only the
                                                // decimal's bytes go into BinDataX, not the outer
                                                // reply.
                                                wr.Write(QtaResiduaMagazzino);
                                                BinDataX.AddRange(stream.ToArray());
                                            }
                                        } else {
                                            DatiX.AddRange(Encoding.UTF8.GetBytes(errMsg));
                                        }
                                        break;

                                    default:
                                        break;

                                }

                                // The reply starts with the request's own type, so the client can
                                // match the reply to its request.
                                writer.Write(Dati.T);
                                // The text length is a 4-byte integer with its bytes reversed from
                                // BitConverter's order, which gives big-endian on a little-endian
                                // machine. For example, "OK" has length 2 and is sent as 00 00 00
                                // 02.
                                byte[] l = BitConverter.GetBytes(DatiX.Count);
                                Array.Reverse(l);
                                writer.Write(l);
                                // The text bytes follow the length, so a reader takes exactly that
                                // many bytes before looking for a binary part.
                                writer.Write(DatiX.ToArray());
                                // Invio dati BINARI per ADO.NET
                                if (BinDataX.Count > 0) {
                                    // The binary part is sent only when it is non-empty, wrapped
                                    // by TLVCostructor as a second TLV with the same type.
                                    TLVCostructor tlvc = new TLVCostructor(Dati.T, BinDataX.ToArray(), true);
                                    writer.Write(tlvc.dataToSend);
                                }
                            }

                            // ToArray runs after the writer is disposed, which also closes the
                            // MemoryStream; MemoryStream.ToArray still returns the contents of a
                            // closed stream.
                            Send(handler, memoryStream.ToArray());
                        }
                    } else {
                        // The packet is complete but its type is not whitelisted, so the
                        // connection is closed without a reply.
                        handler.Close();
                    }
                } else if (bytesRead == 0) {
                    // Il client ha chiuso prima di un pacchetto completo.
                    handler.Close();
                } else {
                    // Not all data received. Get more.  
                    handler.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0, new AsyncCallback(ReadCallback), state);
                }
            } catch (Exception ex) {
                // Any exception during parsing, handling or reply building is logged and the
                // connection is closed, so the client gets no reply.
                CommonElements.LogErrori(_NomeFileLog, "ReadCallback:" + ex.ToString());
                handler.Close();
            }


        }

        /// <summary>
        /// Text variant: the string is encoded as ASCII, so characters outside ASCII are replaced
        /// before sending.
        /// </summary>
        private static void Send(Socket handler, String data)
        {
            // Convert the string data to byte data using ASCII encoding.  
            try {
                // Encoding and BeginSend failures are both caught by the handler below.
                byte[] byteData = Encoding.ASCII.GetBytes(data);
                // Begin sending the data to the remote device.  
                handler.BeginSend(byteData, 0, byteData.Length, 0, new AsyncCallback(SendCallback), handler);
            } catch (Exception ex) {
                CommonElements.LogErrori(_NomeFileLog, "Send(Socket handler, String data):" + ex.ToString());
                handler.Close();
            }

        }
        /// <summary>
        /// Byte variant; ReadCallback uses it to send the fully built reply.
        /// </summary>
        private static void Send(Socket handler, byte[] byteData)
        {

            try {
                // If sending cannot start, the error is logged and the socket is closed.
                handler.BeginSend(byteData, 0, byteData.Length, 0, new AsyncCallback(SendCallback), handler);
            } catch (Exception ex) {
                CommonElements.LogErrori(_NomeFileLog, "Send(Socket handler, byte[] byteData):" + ex.ToString());
                handler.Close();
            }
        }


        /// <summary>
        /// Finishes the send and then ends the connection, which makes every connection a single
        /// request and reply.
        /// </summary>
        private static void SendCallback(IAsyncResult ar)
        {
            try {
                // Retrieve the socket from the state object.  
                Socket handler = (Socket)ar.AsyncState;

                // Complete sending the data to the remote device.  
                int bytesSent = handler.EndSend(ar);
                // Writes the number of bytes EndSend reported to the console.
                Console.WriteLine("Sent {0} bytes to client.", bytesSent);

                // Shutdown before Close lets the client read the reply and then see the connection
                // end.
                handler.Shutdown(SocketShutdown.Both);
                handler.Close();
            } catch (Exception ex) {
                // On error the socket taken from AsyncState is still closed, so a failed send does
                // not leave the connection open.
                CommonElements.LogErrori(_NomeFileLog, "SendCallback(IAsyncResult ar):" + ex.ToString());
                ((Socket)ar.AsyncState).Close();
            }
        }




        public static String data = null;
        private static StruttureDati.FileMessaggi _messaggi;

        /// <summary>
        /// Set once by the static constructor and used by every error log call in this class.
        /// </summary>
        static string _NomeFileLog;
        /// <summary>
        /// This and the next two fields are stored by StartListening and read by the table-merge
        /// and table-migrate handlers.
        /// </summary>
        private static GestoreLicenze _licenza;
        private static TransactionCfg _tcfg;
        private static ConfigurazioneRETE _rete;
    }
}
