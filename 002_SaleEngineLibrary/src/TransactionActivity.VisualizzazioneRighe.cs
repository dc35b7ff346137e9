using System;
using System.Linq;
using System.Text;
using StruttureDati;
using CommonLibrary;
using VisualRetail.DriverPeriferiche;
using VisualRetail.DriverPeriferiche.TOUCH;

namespace SaleEngineLibrary
{
    public partial class TransactionActivity              // rappresenta la logica di gestione dello scontrino
    {
        /// <summary>
        /// Shows a return line on the customer display, the cashier display, the fiscal printer's
        /// display and the touch receipt view. It returns Errore_MancanzaComunicazioneDisplay only when the customer
        /// display channel is closed or its cable is disconnected. In that case nothing is sent to
        /// any device, including the cashier display and the touch screen.
        /// </summary>
        private StruttureDati.IDMsg VisualizzaReso(bool VisuCLi, ResomerceSct reso, int ContatorePezzi, decimal TotaleTransazione)
                {
                    StruttureDati.IDMsg e = IDMsg.OK;
                    if (!_sf.Output.driverDplCliente.CanaleDisplayAperto || !_sf.Output.driverDplCliente.CavoDisplayConnesso)
                        e = IDMsg.Errore_MancanzaComunicazioneDisplay;
                    else
                    {
                        //Preparo la visualizzazione per il CLIENTE
                        string dplClienteR1 = "[RESO]" + reso.DescrizioneArticolo;
                        // The return amount is shown with its sign flipped. A PrezzoFinale of 12.5
                        // is shown as "€ -12.50"; the separators follow the current culture.
                        string dplClienteR2 = '€'.ToString() + " " + Convert.ToDecimal(-1 * reso.PrezzoFinale).ToString("###,##0.00");
                        string dplClienteR3_1, dplClienteR3_2;
                        // VisuCLi controls only the customer display and the printer display. The
                        // cashier display and the touch screen are updated either way.
                        if (VisuCLi)
                        {
                            _sf.Output.driverDplCliente.SendToDisplay(1, dplClienteR1.PadRight(_sf.Output.driverDplCliente.ColonneDisplay), false);
                            _sf.Output.driverDplCliente.SendToDisplay(2, dplClienteR2.PadLeft(_sf.Output.driverDplCliente.ColonneDisplay), false);
                            dplClienteR3_2 = "Eur " + Convert.ToDecimal(-1 * reso.PrezzoFinale).ToString("###,##0.00");
                            // The out value is overwritten by the second call and never read, so
                            // only the side effect on the printer display matters here.
                            _sf.Output.driverFPU.RigaCommentoDPL(dplClienteR1.PadRight(_sf.Output.driverFPU.ColonneDPL), 1, out dplClienteR3_1);
                            _sf.Output.driverFPU.RigaCommentoDPL(dplClienteR3_2.PadLeft(_sf.Output.driverFPU.ColonneDPL), 2, out dplClienteR3_1);
                        }
                        //Preparo la visualizzazione per il CASSIERE
                        if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
                        {
                            _sf.Output.driverDplCassiere.SendToDisplay(1, dplClienteR1.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                            _sf.Output.driverDplCassiere.SendToDisplay(2, dplClienteR2.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                        }
                        // Inviare le info al TOUCH se e` presente
                        // permette l'estrazione dei dati se il campo è passato a false
                        TouchScreen.InviaAlTouch(EnumTipo.ACTIVITY, (byte)AL_OPCODE.CANALE_AG, BitConverter.GetBytes(true));
                        // The payload sizes are fixed by BitConverter: 4 bytes for the int piece
                        // counter, and 8 bytes for the total once it is converted to double. The
                        // conversion to double can lose precision on very large decimal totals.
                        TouchScreen.InviaAlTouch(EnumTipo.CONTATORI, (byte)AL_OPCODE.CONTATORE_PEZZI, BitConverter.GetBytes(ContatorePezzi));
                        TouchScreen.InviaAlTouch(EnumTipo.CONTATORI, (byte)AL_OPCODE.CONTATORE_TRANSAZIONE, BitConverter.GetBytes(Convert.ToDouble(TotaleTransazione)));
                        // Both rows are padded to 35 characters and joined with CRLF, so the touch
                        // screen gets one two-row block. Longer text is not cut here.
                        TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.DUE_RIGHE, Encoding.UTF8.GetBytes(dplClienteR1.PadRight(35) + "\r\n" + dplClienteR2.PadLeft(35)));

                        //Preparo la visualizzazione dello scontrino fiscale
                        StringBuilder riga = new StringBuilder(String.Empty, 40);
                        // gestione del chiusura sconto a monte della riga di dettaglio
                        if (reso.Validita == FlagValidita.CORRETTO)
                        {
                            // flgaggio di stampa riga sconto per gestione in "in coda" del carattere *
                            _StampaRigaFineInsieme = true;
                            // stampare la riga di apertura evento sul touch (solo se validita modificata)
                            TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes("*".PadRight(40, '*')));
                            TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes(CommonElements.Centratura(_messaggi.Messaggio(IDMsg.EVENTO_DI_CORREZIONE), 40)));
                            // stampare la riga di fine correzione evento sul touch
                            TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA,
                            Encoding.UTF8.GetBytes(CommonElements.Centratura("-".PadRight(10, '-'), 40)));

                            //stampare l'etichetta di accompagnamento
                            if (reso.QuantitaVenduta > 1)
                            {
                                // Together the parts make a 40-column receipt row: a 6-character
                                // quantity prefix, a 20-character description, '€', and a
                                // 13-character amount. For example, quantity 3 gives "  3 x ". A
                                // quantity of 1000 or more is wider than the prefix and pushes the
                                // row past 40 columns.
                                riga.Append(reso.QuantitaVenduta.ToString().PadLeft(3, ' ') + " x ");
                            }
                            else
                            {
                                riga.Append(" ".PadLeft(6, ' '));
                            }
                            // Descriptions longer than 20 characters are cut so the '€' column
                            // stays aligned. For example, a 25-character description keeps only
                            // its first 20.
                            if (reso.DescrizioneArticolo.Length > 20)
                            {
                                riga.Append(reso.DescrizioneArticolo.Substring(0, 20));
                            }
                            else
                            {
                                riga.Append(reso.DescrizioneArticolo.PadRight(20));
                            }
                            riga.Append('€');
                            // A corrected return shows the quantity unsigned and the price with
                            // the sign reversed from a normal return, like a corrected sale.
                            riga.Append(reso.PrezzoFinale.ToString("###,##0.00").PadLeft(13));
                            TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes(riga.ToString()));
                        }
                        else
                        {
                            // faccio stampare la riga di fine sconto se a step precedente c'è stata la stampa di una riga valida
                            if (_StampaRigaFineInsieme)
                            {
                                // This closes the star frame opened by a previous corrected line.
                                // Clearing the flag afterwards keeps later normal lines from
                                // closing it again.
                                TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA,
                                Encoding.UTF8.GetBytes("*".PadRight(40, '*')));
                                _StampaRigaFineInsieme = false;
                            }// fine gestione chiusura per reper
                            if (reso.QuantitaVenduta > 1)
                            {
                                // A normal return shows the quantity negated. For example, 3
                                // becomes " -3 x ", which still fits the 6-character prefix up to
                                // -99. A quantity of exactly 1 falls into the blank prefix below,
                                // so no sign is shown for it.
                                riga.Append((-1m * reso.QuantitaVenduta).ToString().PadLeft(3, ' ') + " x ");
                            }
                            else
                            {
                                riga.Append(" ".PadLeft(6, ' '));
                            }
                            if (reso.DescrizioneArticolo.Length > 20)
                            {
                                riga.Append(reso.DescrizioneArticolo.Substring(0, 20));
                            }
                            else
                            {
                                riga.Append(reso.DescrizioneArticolo.PadRight(20));
                            }
                            riga.Append('€');
                            riga.Append((-1m * reso.PrezzoFinale).ToString("###,##0.00").PadLeft(13));
                            TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes(riga.ToString()));
                        }

                    }
                    return e;
                }
            /// <summary>
            /// Shows a receipt recall: the recall message on the first row and the reason on the
            /// second. Unlike sale lines, the customer display and the printer display are always
            /// written here, with no VisuCLi switch.
            /// </summary>
            private StruttureDati.IDMsg VisualizzaRichiamoScontrino(RichiamoSct richiamoSct, int ContatorePezzi, decimal TotaleTransazione)
                {
                    StruttureDati.IDMsg e = IDMsg.OK;
                    if (!_sf.Output.driverDplCliente.CanaleDisplayAperto || !_sf.Output.driverDplCliente.CavoDisplayConnesso)
                        e = IDMsg.Errore_MancanzaComunicazioneDisplay;
                    else
                    {
                        string dplClienteR1 = _messaggi.Messaggio(IDMsg.RICHIAMO_SCONTRINO);
                        // Motivazione is padded and measured below, so a null value throws before
                        // anything reaches the touch screen.
                        string dplClienteR2 = richiamoSct.Motivazione;
                        _sf.Output.driverDplCliente.SendToDisplay(1, dplClienteR1.PadRight(_sf.Output.driverDplCliente.ColonneDisplay), false);
                        _sf.Output.driverDplCliente.SendToDisplay(2, dplClienteR2.PadLeft(_sf.Output.driverDplCliente.ColonneDisplay), false);
                        // visualizzazione sul dispay della stampante per gestire l'opzione di stampa cliente
                        string dplClienteR3_1;
                        _sf.Output.driverFPU.RigaCommentoDPL(dplClienteR1.PadRight(_sf.Output.driverFPU.ColonneDPL), 1, out dplClienteR3_1);
                        _sf.Output.driverFPU.RigaCommentoDPL(dplClienteR2.PadLeft(_sf.Output.driverFPU.ColonneDPL), 2, out dplClienteR3_1);
                        if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
                        {
                            _sf.Output.driverDplCassiere.SendToDisplay(1, dplClienteR1.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                            _sf.Output.driverDplCassiere.SendToDisplay(2, dplClienteR2.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                        }
                        // Inviare le info al TOUCH se e` presente
                        // permette l'estrazione dei dati se il campo è passato a false
                        TouchScreen.InviaAlTouch(EnumTipo.ACTIVITY, (byte)AL_OPCODE.CANALE_AG, BitConverter.GetBytes(true).ToArray());
                        TouchScreen.InviaAlTouch(EnumTipo.CONTATORI, (byte)AL_OPCODE.CONTATORE_PEZZI, BitConverter.GetBytes(ContatorePezzi).ToArray());
                        // The ToArray calls copy arrays that GetBytes already returned new, so the
                        // payload is the same as in the other methods.
                        TouchScreen.InviaAlTouch(EnumTipo.CONTATORI, (byte)AL_OPCODE.CONTATORE_TRANSAZIONE, BitConverter.GetBytes(Convert.ToDouble(TotaleTransazione)).ToArray());
                        TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.DUE_RIGHE, Encoding.UTF8.GetBytes(dplClienteR1.PadRight(35) + "\r\n" + dplClienteR2.PadLeft(35)));
                        //Preparo la visualizzazione dello scontrino fiscale
                        StringBuilder riga = new StringBuilder(String.Empty, 40);
                        // faccio stampare la riga di fine sconto se a step precedente c'è stata la stampa di una riga valida
                        if (_StampaRigaFineInsieme)
                        {
                            TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes("*".PadRight(40, '*')));
                            _StampaRigaFineInsieme = false;
                        }// fine gestione chiusura per reper
                        // stampa di una riga speciale nello scontrino di stampa lato cliente
                        riga.AppendLine("-".PadLeft(40, '-'));
                        // The text rows are fixed at 26 characters, narrower than the 40-character
                        // dash rows, and are cut or padded to that width.
                        if (dplClienteR1.Length > 26)
                            riga.AppendLine(dplClienteR1.Substring(0, 26));
                        else
                            riga.AppendLine(dplClienteR1.PadRight(26));
                        if (dplClienteR2.Length > 26)
                            riga.AppendLine(dplClienteR2.Substring(0, 26));
                        else
                            riga.AppendLine(dplClienteR2.PadRight(26));
                        riga.AppendLine("-".PadLeft(40, '-'));

                        TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes(riga.ToString()));
                    }
                    return e;
                }
                /// <summary>
                /// Sends only the merged-tables block to the touch receipt view. The counters, the
                /// customer display, the cashier display and the printer display are not touched,
                /// but a closed customer display still returns Errore_MancanzaComunicazioneDisplay and sends nothing.
                /// </summary>
                private StruttureDati.IDMsg VisualizzaUnioneTavoli(CommentoUnioneTavoliSct C_U_T, int ContatorePezzi, decimal TotaleTransazione)
                {
                    StruttureDati.IDMsg e = IDMsg.OK;
                    if (!_sf.Output.driverDplCliente.CanaleDisplayAperto || !_sf.Output.driverDplCliente.CavoDisplayConnesso)
                        e = IDMsg.Errore_MancanzaComunicazioneDisplay;
                    else
                    {
                        //Preparo la visualizzazione dello scontrino fiscale
                        StringBuilder riga = new StringBuilder(String.Empty, 40);
                        // faccio stampare la riga di fine sconto se a step precedente c'è stata la stampa di una riga valida
                        if (_StampaRigaFineInsieme)
                        {
                            TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes("*".PadRight(40, '*')));
                            _StampaRigaFineInsieme = false;
                        }// fine gestione chiusura per reper
                        // stampa di una riga speciale nello scontrino di stampa lato cliente
                        riga.AppendLine("-".PadLeft(40, '-'));
                        StringBuilder sbB;
                        // Each row of Righa becomes one centred 26-column line. An empty Righa
                        // produces just the two dash lines. A null entry throws on Trim.
                        foreach (string s in C_U_T.Righa)
                        {
                            sbB = new StringBuilder(String.Empty, 512);
                            sbB.Append(CommonElements.Centratura(s.Trim(), 26));
                            // Centratura may return text longer than 26 characters, so the row is
                            // cut again to keep the width fixed.
                            if (sbB.Length > 26)
                                riga.AppendLine(sbB.ToString().Substring(0, 26));
                            else
                                riga.AppendLine(sbB.ToString().PadRight(26));
                        }
                        riga.AppendLine("-".PadLeft(40, '-'));
                        TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes(riga.ToString()));
                    }
                    return e;
                }

                /// <summary>
                /// Shows a sold item. Unlike the other line types, the touch receipt rows are sent
                /// before the counters and the two-row summary, and the customer display is written
                /// after the cashier display.
                /// </summary>
                private StruttureDati.IDMsg VisualizzaVenditaPLU(bool VisuCLi, ArticoloSct art, int ContatorePezzi, decimal TotaleTransazione)
                {
                    StruttureDati.IDMsg e = IDMsg.OK;
                    if (!_sf.Output.driverDplCliente.CanaleDisplayAperto || !_sf.Output.driverDplCliente.CavoDisplayConnesso)
                        e = IDMsg.Errore_MancanzaComunicazioneDisplay;
                    else
                    {
                        string dplClienteR1 = art.DescrizioneArticolo;
                        string dplClienteR2 = '€'.ToString() + " " + art.PrezzoFinale.ToString("###,##0.00");
                        // "[CORR]" is added only to the display text. The receipt row below keeps
                        // the plain description, so the 20-column layout is not shifted.
                        if (art.Validita == FlagValidita.CORRETTO)
                        {
                            // "evidenzio" gli articoli non validi con [CORR]
                            dplClienteR1 = "[CORR]" + dplClienteR1;
                        }
                        //preparo lo scontrino fiscal per una riga di vendita di un articolo
                        StringBuilder riga = new StringBuilder(String.Empty, 40);
                        // gestione del chiusura sconto a monte della riga di dettaglio
                        if (art.Validita == FlagValidita.CORRETTO)
                        {
                            // flgaggio di stampa riga sconto per gestione in "in coda" del carattere *
                            _StampaRigaFineInsieme = true;
                            // stampare la riga di apertura evento sul touch (solo se validita modificata)
                            TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes("*".PadRight(40, '*')));
                            TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes(CommonElements.Centratura(_messaggi.Messaggio(IDMsg.EVENTO_DI_CORREZIONE), 40)));
                            // stampare la riga di fine correzione evento sul touch
                            TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA,
                            Encoding.UTF8.GetBytes(CommonElements.Centratura("-".PadRight(10, '-'), 40)));

                            //stampare l'etichetta di accompagnamento
                            if (art.QuantitaVenduta > 1)
                            {
                                riga.Append(art.QuantitaVenduta.ToString().PadLeft(3, ' ') + " x ");
                            }
                            else
                            {
                                riga.Append(" ".PadLeft(6, ' '));
                            }
                            if (art.DescrizioneArticolo.Length > 20)
                            {
                                riga.Append(art.DescrizioneArticolo.Substring(0, 20));
                            }
                            else
                            {
                                riga.Append(art.DescrizioneArticolo.PadRight(20));
                            }
                            riga.Append('€');
                            // A corrected sale is shown on the receipt with a negated price, while
                            // the customer and cashier displays keep the positive PrezzoFinale.
                            riga.Append((-1m * art.PrezzoFinale).ToString("###,##0.00").PadLeft(13));
                            TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes(riga.ToString()));
                            // stampo prima riga di comemnto con i dati dellì "articolo padre"
                            string rc = CommonElements.CaricaDescrizioneVarianti(art, _IA.Scontrino);
                            // stampare le eventuali righe di commento
                            foreach (string rigaCommento in CommonElements.RigheCommentoVariazione(40, rc))
                            {
                                TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes(rigaCommento));
                            }
                        }
                        else
                        {
                            // faccio stampare la riga di fine sconto se a step precedente c'è stata la stampa di una riga valida
                            if (_StampaRigaFineInsieme)
                            {
                                TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes("*".PadRight(40, '*')));
                                _StampaRigaFineInsieme = false;
                            }// fine gestione chiusura per reper
                            if (art.QuantitaVenduta > 1)
                            {
                                riga.Append(art.QuantitaVenduta.ToString().PadLeft(3, ' ') + " x ");
                            }
                            else
                            {
                                riga.Append(" ".PadLeft(6, ' '));
                            }
                            if (art.DescrizioneArticolo.Length > 20)
                            {
                                riga.Append(art.DescrizioneArticolo.Substring(0, 20));
                            }
                            else
                            {
                                riga.Append(art.DescrizioneArticolo.PadRight(20));
                            }
                            riga.Append('€');
                            riga.Append(art.PrezzoFinale.ToString("###,##0.00").PadLeft(13));
                            TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes(riga.ToString()));
                            // stampo prima riga di comemnto con i dati dellì "articolo padre"
                            string rc = CommonElements.CaricaDescrizioneVarianti(art, _IA.Scontrino);
                            // stampare le eventuali righe di commento
                            foreach (string rigaCommento in CommonElements.RigheCommentoVariazione(40, rc))
                            {
                                TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes(rigaCommento));
                            }
                        }

                        //Stampo i dati sul display del cliente
                        TouchScreen.InviaAlTouch(EnumTipo.ACTIVITY, (byte)AL_OPCODE.CANALE_AG, BitConverter.GetBytes(true));
                        TouchScreen.InviaAlTouch(EnumTipo.CONTATORI, (byte)AL_OPCODE.CONTATORE_PEZZI, BitConverter.GetBytes(ContatorePezzi));
                        TouchScreen.InviaAlTouch(EnumTipo.CONTATORI, (byte)AL_OPCODE.CONTATORE_TRANSAZIONE, BitConverter.GetBytes(Convert.ToDouble(TotaleTransazione)));
                        TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.DUE_RIGHE, Encoding.UTF8.GetBytes(dplClienteR1.PadRight(35) + "\r\n" + dplClienteR2.PadLeft(35)));
                        if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
                        {
                            _sf.Output.driverDplCassiere.SendToDisplay(1, dplClienteR1.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                            _sf.Output.driverDplCassiere.SendToDisplay(2, dplClienteR2.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                        }
                        {
                            //Stampo visuaizzaiore unificato articolo importo
                            string dplClienteR3_1;
                            string dplClienteR3_2;
                            if (VisuCLi)
                            {
                                _sf.Output.driverDplCliente.SendToDisplay(1, dplClienteR1.PadRight(_sf.Output.driverDplCliente.ColonneDisplay), false);
                                _sf.Output.driverDplCliente.SendToDisplay(2, dplClienteR2.PadLeft(_sf.Output.driverDplCliente.ColonneDisplay), false);
                                // The printer display uses "Eur " instead of '€', matching the
                                // other line types that write to it.
                                dplClienteR3_2 = "Eur " + art.PrezzoFinale.ToString("###,##0.00");
                                _sf.Output.driverFPU.RigaCommentoDPL(dplClienteR1.PadRight(_sf.Output.driverFPU.ColonneDPL), 1, out dplClienteR3_1);
                                _sf.Output.driverFPU.RigaCommentoDPL(dplClienteR3_2.PadLeft(_sf.Output.driverFPU.ColonneDPL), 2, out dplClienteR3_1);
                            }
                        }
                    }
                    return e;
                }
                /// <summary>
                /// Shows a discount. The discount is displayed negated, except on a corrected line,
                /// where it is shown with its stored sign.
                /// </summary>
                private StruttureDati.IDMsg VisualizzaSconto(bool VisuCLi, StruttureDati.ScontoSct scontoSct, int ContatorePezzi, decimal TotaleTransazione)
                {
                    StruttureDati.IDMsg e = IDMsg.OK;
                    // verifica la presenza dei display
                    if (!_sf.Output.driverDplCliente.CanaleDisplayAperto || !_sf.Output.driverDplCliente.CavoDisplayConnesso)
                        e = IDMsg.Errore_MancanzaComunicazioneDisplay;
                    else
                    {
                        // For example, a TotaleSconto of 5 gives -5.00 on a normal line. Flipping
                        // it again for a corrected line gives 5.00.
                        decimal totaleSconto = -1m * scontoSct.TotaleSconto;
                        //Preparo la visualizzazione per il CLIENTE
                        string dplClienteR1 = scontoSct.DescrizioneSconto;
                        if (scontoSct.Validita == FlagValidita.CORRETTO)
                        {
                            // imposto lo sconto "in avvio per il display"
                            totaleSconto = -1m * totaleSconto;
                            dplClienteR1 = "[CORR]" + dplClienteR1;
                        }
                        string dplClienteR2 = '€'.ToString() + " " + totaleSconto.ToString("###,##0.00");
                        string dplClienteR3_1, dplClienteR3_2;
                        // Stampo la visaulizzazione solo se da parametro ho scelto di visualizzare 
                        if (VisuCLi)
                        {
                             _sf.Output.driverDplCliente.SendToDisplay(1, dplClienteR1.PadRight(_sf.Output.driverDplCliente.ColonneDisplay), false);
                             _sf.Output.driverDplCliente.SendToDisplay(2, dplClienteR2.PadLeft(_sf.Output.driverDplCliente.ColonneDisplay), false);
                             dplClienteR3_2 = "Eur " + totaleSconto.ToString("###,##0.00");
                            _sf.Output.driverFPU.RigaCommentoDPL(dplClienteR1.PadRight(_sf.Output.driverFPU.ColonneDPL), 1, out dplClienteR3_1);
                            _sf.Output.driverFPU.RigaCommentoDPL(dplClienteR3_2.PadLeft(_sf.Output.driverFPU.ColonneDPL), 2, out dplClienteR3_1);
                        }
                        //Preparo la visualizzazione per il CASSIERE
                        if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
                        {
                            _sf.Output.driverDplCassiere.SendToDisplay(1, dplClienteR1.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                            _sf.Output.driverDplCassiere.SendToDisplay(2, dplClienteR2.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                        }
                        // Inviare le info al TOUCH se e` presente
                        TouchScreen.InviaAlTouch(EnumTipo.ACTIVITY, (byte)AL_OPCODE.CANALE_AG, BitConverter.GetBytes(true));
                        TouchScreen.InviaAlTouch(EnumTipo.CONTATORI, (byte)AL_OPCODE.CONTATORE_PEZZI, BitConverter.GetBytes(ContatorePezzi));
                        TouchScreen.InviaAlTouch(EnumTipo.CONTATORI, (byte)AL_OPCODE.CONTATORE_TRANSAZIONE, BitConverter.GetBytes(Convert.ToDouble(TotaleTransazione)));
                        TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.DUE_RIGHE,
                            Encoding.UTF8.GetBytes(dplClienteR1.PadRight(35) + "\r\n" + dplClienteR2.PadLeft(35)));

                        //Preparo la visualizzazione dello scontrino fiscale
                        StringBuilder riga = new StringBuilder(String.Empty, 40);
                        // gestione del chiusura sconto a monte della riga di dettaglio
                        if (scontoSct.Validita == FlagValidita.CORRETTO)
                        {
                            // faccio stampare la riga di fine sconto se a step precedente c'è stata la stampa di una riga valida
                            if (!_StampaRigaFineInsieme)
                            {
                                TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes("*".PadRight(40, '*')));
                                TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes(CommonElements.Centratura(_messaggi.Messaggio(IDMsg.EVENTO_DI_CORREZIONE), 40)));
                                // stampare la riga di fine correzione evento sul touch
                                TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA,
                                Encoding.UTF8.GetBytes(CommonElements.Centratura("-".PadRight(10, '-'), 40)));
                                _StampaRigaFineInsieme=true;
                                } //fine gestione valore reso
                            // Discount rows never have a quantity, so the 6-character prefix is
                            // always blank and the row is still 40 columns wide.
                            riga.Append(" ".PadLeft(6, ' '));
                            if (scontoSct.DescrizioneSconto.Length > 20)
                            {
                                riga.Append(scontoSct.DescrizioneSconto.Substring(0, 20));
                            }
                            else
                            {
                                riga.Append(scontoSct.DescrizioneSconto.PadRight(20));
                            }
                            riga.Append('€');
                            riga.Append(totaleSconto.ToString("###,##0.00").PadLeft(13));
                            TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes(riga.ToString()));
                        }
                        else
                        {
                            // faccio stampare la riga di fine sconto se a step precedente c'è stata la stampa di una riga valida
                            if (_StampaRigaFineInsieme)
                            {
                                TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes("*".PadRight(40, '*')));
                                _StampaRigaFineInsieme = false;
                            }// fine gestione chiusura per reper
                            riga.Append(" ".PadLeft(6, ' '));
                            if (scontoSct.DescrizioneSconto.Length > 20)
                            {
                                riga.Append(scontoSct.DescrizioneSconto.Substring(0, 20));
                            }
                            else
                            {
                                riga.Append(scontoSct.DescrizioneSconto.PadRight(20));
                            }
                            riga.Append('€');
                            riga.Append(totaleSconto.ToString("###,##0.00").PadLeft(13));
                            TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes(riga.ToString()));
                        }
                    }
                    return e;
                }
                /// <summary>
                /// Shows a surcharge. The amount keeps its stored sign on every device, whether or
                /// not the line is corrected; only the "[CORR]" tag and the correction frame
                /// change.
                /// </summary>
                private StruttureDati.IDMsg VisualizzaMaggiorazione(bool VisuCLi, StruttureDati.MaggiorazioneSct maggioraSct, int ContatorePezzi, decimal TotaleTransazione)
                {
                    StruttureDati.IDMsg e = IDMsg.OK;
                    // verifica la presenza dei display true and false
                    if (!_sf.Output.driverDplCliente.CanaleDisplayAperto || !_sf.Output.driverDplCliente.CavoDisplayConnesso)
                        e = IDMsg.Errore_MancanzaComunicazioneDisplay;
                    else
                    {
                        decimal totaleMaggiorazione = maggioraSct.TotaleMaggiorazione;
                        //Preparo la visualizzazione per il CLIENTE
                        string dplClienteR1 = maggioraSct.DescrizioneMaggiorazione;
                        if (maggioraSct.Validita == FlagValidita.CORRETTO)
                        {
                            // costruisco la linea per la visualizzazione dplClienteente in caso di righe annullate
                            dplClienteR1 = "[CORR]" + dplClienteR1;
                        }

                        // The amount is shown as stored. For example, 2.5 appears as "€ 2.50".
                        string dplClienteR2 = '€'.ToString() + " " + totaleMaggiorazione.ToString("###,##0.00");
                        string dplClienteR3_1, dplClienteR3_2;
                        // Stampo la visualizzazione dplClienteente solo se da parametro ho selezionato true
                        if (VisuCLi)
                        {
                             _sf.Output.driverDplCliente.SendToDisplay(1, dplClienteR1.PadRight(_sf.Output.driverDplCliente.ColonneDisplay), false);
                             _sf.Output.driverDplCliente.SendToDisplay(2, dplClienteR2.PadLeft(_sf.Output.driverDplCliente.ColonneDisplay), false);
                             dplClienteR3_2 = "Eur " + totaleMaggiorazione.ToString("###,##0.00");
                            _sf.Output.driverFPU.RigaCommentoDPL(dplClienteR1.PadRight(_sf.Output.driverFPU.ColonneDPL), 1, out dplClienteR3_1);
                            _sf.Output.driverFPU.RigaCommentoDPL(dplClienteR3_2.PadLeft(_sf.Output.driverFPU.ColonneDPL), 2, out dplClienteR3_1);
                        }
                        //Preparo la visualizzazione per il CASSIERE
                        if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
                        {
                            _sf.Output.driverDplCassiere.SendToDisplay(1, dplClienteR1.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                            _sf.Output.driverDplCassiere.SendToDisplay(2, dplClienteR2.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                        }
                        // Inviare le info al TOUCH se e` presente
                        TouchScreen.InviaAlTouch(EnumTipo.ACTIVITY, (byte)AL_OPCODE.CANALE_AG, BitConverter.GetBytes(true));
                        TouchScreen.InviaAlTouch(EnumTipo.CONTATORI, (byte)AL_OPCODE.CONTATORE_PEZZI, BitConverter.GetBytes(ContatorePezzi));
                        TouchScreen.InviaAlTouch(EnumTipo.CONTATORI, (byte)AL_OPCODE.CONTATORE_TRANSAZIONE, BitConverter.GetBytes(Convert.ToDouble(TotaleTransazione)));
                        TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.DUE_RIGHE,
                            Encoding.UTF8.GetBytes(dplClienteR1.PadRight(35) + "\r\n" + dplClienteR2.PadLeft(35)));

                        //Preparo la visualizzazione dello scontrino fiscale
                        StringBuilder riga = new StringBuilder(String.Empty, 40);
                        // gestione del chiusura sconto a monte della riga di dettaglio
                        if (maggioraSct.Validita == FlagValidita.CORRETTO)
                        {
                            // faccio stampare la riga di fine sconto se a step precedente c'è stata la stampa di una riga valida
                            if (!_StampaRigaFineInsieme)
                            {
                                TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes("*".PadRight(40, '*')));
                                TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes(CommonElements.Centratura(_messaggi.Messaggio(IDMsg.EVENTO_DI_CORREZIONE), 40)));
                                // stampare la riga di fine correzione evento sul touch
                                TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA,
                                Encoding.UTF8.GetBytes(CommonElements.Centratura("-".PadRight(10, '-'), 40)));
                                _StampaRigaFineInsieme=true;
                                } //fine gestione valore reso
                            // Like discounts, surcharges use a blank quantity prefix to keep the
                            // 40-column receipt layout.
                            riga.Append(" ".PadLeft(6, ' '));
                            if (maggioraSct.DescrizioneMaggiorazione.Length > 20)
                            {
                                riga.Append(maggioraSct.DescrizioneMaggiorazione.Substring(0, 20));
                            }
                            else
                            {
                                riga.Append(maggioraSct.DescrizioneMaggiorazione.PadRight(20));
                            }
                            riga.Append('€');
                            riga.Append(totaleMaggiorazione.ToString("###,##0.00").PadLeft(13));
                            TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes(riga.ToString()));
                        }
                        else
                        {
                            // faccio stampare la riga di fine sconto se a step precedente c'è stata la stampa di una riga valida
                            if (_StampaRigaFineInsieme)
                            {
                                TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes("*".PadRight(40, '*')));
                                _StampaRigaFineInsieme = false;
                            }// fine gestione chiusura per reper
                            riga.Append(" ".PadLeft(6, ' '));
                            if (maggioraSct.DescrizioneMaggiorazione.Length > 20)
                            {
                                riga.Append(maggioraSct.DescrizioneMaggiorazione.Substring(0, 20));
                            }
                            else
                            {
                                riga.Append(maggioraSct.DescrizioneMaggiorazione.PadRight(20));
                            }
                            riga.Append('€');
                            riga.Append(totaleMaggiorazione.ToString("###,##0.00").PadLeft(13));
                            TouchScreen.InviaAlTouch(EnumTipo.DISPLAY_CLIENTE, (byte)DC_OPCODE.RIGA_DIRIGA, Encoding.UTF8.GetBytes(riga.ToString()));
                        }
                    }
                    return e;
                }
    }
}
