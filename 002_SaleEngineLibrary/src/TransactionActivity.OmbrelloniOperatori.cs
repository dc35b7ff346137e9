/*
 * Handles the keypad steps of a sale that park and recall receipts on umbrellas and log cashiers
 * in and out, and echoes typed amounts and invoice headers to the displays and the touch screen.
 * GestisciOmbrellone parses a typed umbrella code and chooses between SospendiScontrino, which
 * parks the current receipt under that umbrella, and RichiamaScontrino, which loads the umbrella's
 * parked items into the current receipt. Both share _OmbrelloneAttivo, the umbrella the current
 * receipt is tied to. Operator login runs as a two-press sequence kept in _sequenzaAttiva, with
 * the code first and the password second. Keypad login and logout are only allowed while the
 * fiscal receipt state is Fiscalizzato_ECF, NumeratoPerAnnullo or NumeratoPerReso and automatic
 * login is off.
 */
using System;
using System.Linq;
using System.Text;
using CommonLibrary;
using StruttureDati;
using vrcorelib;
using vrdbInterface;
using VisualRetail.DriverPeriferiche;
using VisualRetail.DriverPeriferiche.TOUCH;
using VisualRetail.DriverPeriferiche.Tastiere;

namespace SaleEngineLibrary
{
    public partial class TransactionActivity
    {
        /// <summary>
        /// Turns the digit keys in tasti into an amount and shows it on the customer display, the
        /// cashier display and the touch screen. Keys other than Tasto_0 to Tasto_9 are skipped,
        /// and if no digit key is present nothing is sent anywhere.
        /// </summary>
        private void VisualizzaTastiSuDisplay(ElencoTastiComando[] tasti)
        {
            StringBuilder builder;
            
           
                // 40 is only the starting capacity; the text can grow past it.
                builder = new StringBuilder(string.Empty,40);

               
                    for (int i = 0; i < tasti.Length; i++)
                    {
                     ElencoTastiComando comando = tasti[i];
                     
                     switch (comando)
                     {
                         case ElencoTastiComando.Tasto_0:
                             builder.Append("0");
                             break;

                         case ElencoTastiComando.Tasto_1:
                             builder.Append("1");
                             break;

                         case ElencoTastiComando.Tasto_2:
                             builder.Append("2");
                             break;

                         case ElencoTastiComando.Tasto_3:
                             builder.Append("3");
                             break;

                         case ElencoTastiComando.Tasto_4:
                             builder.Append("4");
                             break;

                         case ElencoTastiComando.Tasto_5:
                             builder.Append("5");
                             break;

                         case ElencoTastiComando.Tasto_6:
                             builder.Append("6");
                             break;

                         case ElencoTastiComando.Tasto_7:
                             builder.Append("7");
                             break;

                         case ElencoTastiComando.Tasto_8:
                             builder.Append("8");
                             break;

                         case ElencoTastiComando.Tasto_9:
                             builder.Append("9");
                             break;

                            
                     }
                    }
              
                // With no digits the whole display block is skipped, so every display keeps what
                // it already showed.
                if (builder.Length > 0)
                {
                    // Fewer than 8 digits are read as cents: keys 1,2,3,4,5 give "12345", and
                    // 12345 / 100 = 123.45, which is formatted with two decimals and right-aligned
                    // in 35 columns. With 8 or more digits the raw digit string is shown
                    // unchanged.
                    if (builder.Length < 8)
                    {
                        decimal importo = Convert.ToDecimal(builder.ToString()) / 100M;
                        builder.Clear();
                        builder.Append(importo.ToString("###,##0.00").PadLeft(35));
                    }

            
            IDMsg idmsg;
            idmsg = IDMsg.OK;
           bool pezziPresenti = false;
                    if (this._IA.Scontrino.ContatorePezzi > 0)
                    {
                        pezziPresenti = true;
                    }
                    // The touch screen gets a boolean on CRITICO channel 3 saying whether the
                    // receipt already holds pieces. It is sent before the customer display is
                    // written, so it goes out even when that write fails.
                    VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.CRITICO, 3, BitConverter.GetBytes(pezziPresenti));
                    this._sf.Output.driverDplCliente.Clear_All();
                    // The customer display result decides the rest: on failure the error is shown,
                    // and the cashier display and touch message are not updated.
                    idmsg = (IDMsg)this._sf.Output.driverDplCliente.SendToDisplay(1, builder.ToString(), false);
                    if (idmsg != IDMsg.OK)
                    {
                        this.VisualizzaErrore(idmsg, true);
                        
                    }
                    else
                    {
                        this._sf.Output.driverDplCassiere.Clear_All();
                        this._sf.Output.driverDplCassiere.SendToDisplay(1, builder.ToString(), false);
                        // Two 35-column lines joined by CRLF, the amount and a blank line.
                        byte[] info = Encoding.UTF8.GetBytes(builder.ToString().PadRight(35) + "\r\n" + string.Empty.PadRight(35));
                        VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.NotificaMessaggio, 4, info);
                    }

                }
            
        }
        /// <summary>
        /// Shows the IntestarsiAl message as the heading for an invoice customer. Returns
        /// Errore_MancanzaComunicazioneDisplay without sending anything when the customer display
        /// channel is closed or its cable is not connected. Otherwise it returns OK, because the
        /// results of the sends are not checked.
        /// </summary>
        private IDMsg VisualizzaClienteFattura(bool VisuCLi, ClienteSct cli)
        {
            IDMsg idmsg = IDMsg.OK;
            

                if (!(this._sf.Output.driverDplCliente.CanaleDisplayAperto && this._sf.Output.driverDplCliente.CavoDisplayConnesso))
                {
                    idmsg = IDMsg.Errore_MancanzaComunicazioneDisplay;
                   
                }
                else
                {
                    string riga1 = this._messaggi.Messaggio(IDMsg.IntestarsiAl);
                    string riga2 = string.Empty;
                    // VisuCLi only controls the customer display and the FPU display lines; the
                    // cashier display and the touch screen are written either way.
                    if (VisuCLi)
                    {
                        this._sf.Output.driverDplCliente.SendToDisplay(1, riga1.PadRight(this._sf.Output.driverDplCliente.ColonneDisplay), false);
                        this._sf.Output.driverDplCliente.SendToDisplay(2, riga2.PadLeft(this._sf.Output.driverDplCliente.ColonneDisplay), false);
                        string msgErr;
                        // msgErr is filled by both calls but never read, so an FPU display failure
                        // goes unnoticed here.
                        this._sf.Output.driverFPU.RigaCommentoDPL(riga1.PadRight(this._sf.Output.driverFPU.ColonneDPL), 1, out msgErr);
                        this._sf.Output.driverFPU.RigaCommentoDPL(riga2.PadLeft(this._sf.Output.driverFPU.ColonneDPL), 2, out msgErr);
                    }
                    if (this._sf.Output.driverDplCassiere.CanaleDisplayAperto && this._sf.Output.driverDplCassiere.CavoDisplayConnesso)
                    {
                        this._sf.Output.driverDplCassiere.SendToDisplay(1, riga1.PadRight(this._sf.Output.driverDplCassiere.ColonneDisplay), false);
                        this._sf.Output.driverDplCassiere.SendToDisplay(2, riga2.PadLeft(this._sf.Output.driverDplCassiere.ColonneDisplay), false);
                    }
                    // 35 columns is the same width as the amount lines in
                    // VisualizzaTastiSuDisplay.
                    byte[] info = Encoding.UTF8.GetBytes(riga1.PadRight(35) + "\r\n" + riga2.PadLeft(35));
                    TouchScreen.InviaAlTouch(EnumTipo.NotificaMessaggio, 4, info);
                    // The touch screen then gets, on channel 3, a block of 40-column centred
                    // lines: a rule of 10 dashes, the heading, then RagSoc, PartitaIVA and
                    // CodiceFiscale, each only when it differs from the empty string, and a
                    // closing rule.
                    info = Encoding.UTF8.GetBytes(CommonElements.Centratura("-".PadRight(10, '-'), 40));
                    TouchScreen.InviaAlTouch(EnumTipo.NotificaMessaggio, 3, info);
                    info = Encoding.UTF8.GetBytes(CommonElements.Centratura(riga1, 40));
                    TouchScreen.InviaAlTouch(EnumTipo.NotificaMessaggio, 3, info);
                    if (cli.RagSoc != string.Empty)
                    {
                        info = Encoding.UTF8.GetBytes(CommonElements.Centratura(cli.RagSoc, 40));
                        TouchScreen.InviaAlTouch(EnumTipo.NotificaMessaggio, 3, info);
                    }
                    if (cli.PartitaIVA != string.Empty)
                    {
                        info = Encoding.UTF8.GetBytes(CommonElements.Centratura("P.IVA " + cli.PartitaIVA, 40));
                        TouchScreen.InviaAlTouch(EnumTipo.NotificaMessaggio, 3, info);
                    }
                    if (cli.CodiceFiscale != string.Empty)
                    {
                        info = Encoding.UTF8.GetBytes(CommonElements.Centratura("C.F. " + cli.CodiceFiscale, 40));
                        TouchScreen.InviaAlTouch(EnumTipo.NotificaMessaggio, 3, info);
                    }
                    info = Encoding.UTF8.GetBytes(CommonElements.Centratura("-".PadRight(10, '-'), 40));
                    TouchScreen.InviaAlTouch(EnumTipo.NotificaMessaggio, 3, info);
                    
                }

                // Reached with OK on every path through the else branch.
                return idmsg;
 
        }
        /// <summary>
        /// Reads the typed umbrella code and parks or recalls the receipt for it. Fewer than 8
        /// digits are a plain umbrella number in row 0, so "42" gives Fila 0, Numero 42. Eight or
        /// more digits are split into a 4-digit row and a 4-digit number, so "00120034" gives Fila
        /// 12, Numero 34, and any digits after the eighth are ignored.
        /// </summary>
        private void GestisciOmbrellone()
        {
            string sequenza = string.Empty;
            IDMsg esito = ElaboraSequenzaNumerica(out sequenza);
            Ombrellone ombrellone = new Ombrellone();
            if (esito == IDMsg.OK)
            {
                if ((string.IsNullOrEmpty(sequenza) || !CommonElements.isNumeric(sequenza)))
                {
                    esito = IDMsg.Formato_dati_errato;
                }
                else if (sequenza.Length < 8)
                {
                    // A zero value is refused only in the short form; in the 8-digit form
                    // "00000000" is accepted as row 0, number 0.
                    if (Int32.Parse(sequenza) <= 0)
                    {
                        esito = IDMsg.Formato_dati_errato;
                    }
                    else
                    {
                        ombrellone.Fila = 0;
                        ombrellone.Numero = Int32.Parse(sequenza);
                    }
                }
                else
                {
                    ombrellone.Fila= Int32.Parse(sequenza.Substring(0, 4));
                    ombrellone.Numero = Int32.Parse(sequenza.Substring(4, 4));
                }
            }
            // Any parsing failure, or a failure from ElaboraSequenzaNumerica itself, is shown here
            // and nothing else happens.
            if (esito != IDMsg.OK)
            {
                VisualizzaErrore(esito, true);
            }
            else
            {


                // A null Attivo makes GetValueOrDefault return false, so both a null flag and a
                // false flag are refused, as is a receipt that cannot take items.
                if (!_IA.Scontrino.CanSellItem || 
                    !_operatore.Attivo.GetValueOrDefault() || 
                    !_operatore.Attivo.HasValue)
                {
                    esito = IDMsg.OperazioneNonConsentita;
                    VisualizzaErrore(esito, true);
                }
                else
                {
                    // The umbrella state picks the action. A free umbrella (Nessuno) gets the
                    // current receipt parked on it. An umbrella in any other state is recalled
                    // when the receipt state is one of the three listed, and otherwise the
                    // semaphore file decides.
                    SituazioneOmbrellone situazioneOmbrellone = elementiGestioneOmbrelloni.stato(ombrellone.Fila, ombrellone.Numero);
                    if (situazioneOmbrellone == SituazioneOmbrellone.Nessuno)
                    {
                        this.SospendiScontrino(ombrellone);
                    }
                    else if (_IA.Scontrino.StatoScontrinoFiscale == StatiScontrino.Fiscalizzato_ECF || _IA.Scontrino.StatoScontrinoFiscale == StatiScontrino.NumeratoPerAnnullo || _IA.Scontrino.StatoScontrinoFiscale == StatiScontrino.NumeratoPerReso)
                    {
                        this.RichiamaScontrino(ombrellone);
                    }
                    else
                    {
                        // The semaphore file is read into a fresh Scontrino, and the result code
                        // of the read is not checked here.
                        String xmlFile = elementiGestioneOmbrelloni.NomeFileSemaforo(ombrellone.Fila, ombrellone.Numero);
                        Scontrino sct = new Scontrino();
                        String msg = string.Empty;
                        Scontrino.LeggiFileScontrin(xmlFile, ref sct, ref msg);
                        // The umbrella counts as the current receipt's own only when the file's
                        // sale date-time equals the current receipt's exactly. In that case the
                        // receipt is parked again; otherwise the umbrella is reported as occupied.
                        if (sct.Header.DataOraVendita.CompareTo(_IA.Scontrino.Header.DataOraVendita) == 0)
                        {
                            this.SospendiScontrino(ombrellone);
                        }
                        else
                        {
                            this.VisualizzaErrore(IDMsg.Ombrellone_occupato, true);
                        }

                    }
                    

                    
                }
            }
        }
        /// <summary>
        /// Parks the current receipt under Ombrellone, labelled "FILA: &lt;row&gt;
        /// OMBRELLONE:&lt;number&gt;", together with the till number from _Rete and the operator
        /// code. It is refused while a table with a nonzero number is active. It reports occupied
        /// when a different umbrella with a nonzero number is already active. Parking again on the
        /// same umbrella is allowed.
        /// </summary>
        private void SospendiScontrino(Ombrellone Ombrellone)
        {
            
            if ((this._TavoloAttivo!=null && this._TavoloAttivo.Numero!=0) )
            {
                this.VisualizzaErrore(IDMsg.OperazioneNonConsentita, true);
            }
            else if (this._OmbrelloneAttivo != null && this._OmbrelloneAttivo.Numero !=0 && !this._OmbrelloneAttivo.Equals(Ombrellone))
            {
                this.VisualizzaErrore(IDMsg.Ombrellone_occupato, true);
            }
            else
            {
                // _OmbrelloneAttivo is set before SospendiSct runs.
                this._OmbrelloneAttivo = Ombrellone;
                this._IA.Scontrino.SospendiSct("FILA: " + 
                    Ombrellone.Fila.ToString() +
                    " OMBRELLONE:" + 
                    Ombrellone.Numero.ToString(), 
                    CommonElements.numCassa(this._Rete).ToString(), 
                    this._operatore.Codice);
            }
        }
        /// <summary>
        /// Loads the items parked on Ombrellone into the current receipt. It repeats the
        /// receipt-state check that GestisciOmbrellone has already made, so it refuses on its own
        /// when called in any other state.
        /// </summary>
        private void RichiamaScontrino(Ombrellone Ombrellone)
        {
            if (_IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.Fiscalizzato_ECF && _IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.NumeratoPerAnnullo && _IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.NumeratoPerReso)
            {
                this.VisualizzaErrore(IDMsg.OperazioneNonConsentita, true);
            }
            else
            {
                string xmlFile = string.Empty;
                // An Occupato umbrella is read from its occupied file; any other state reads the
                // PreConto file.
                if (elementiGestioneOmbrelloni.stato(Ombrellone.Fila, Ombrellone.Numero) == SituazioneOmbrellone.Occupato)
                {
                    xmlFile = elementiGestioneOmbrelloni.FileOmbrelloneOccupato(Ombrellone.Fila, Ombrellone.Numero);
                }
                else
                {
                    xmlFile = elementiGestioneOmbrelloni.FileOmbrellonePreConto(Ombrellone.Fila, Ombrellone.Numero);
                }
                string msg = string.Empty;
                Scontrino sct = new Scontrino();
                // A parked file that cannot be read recalls nothing and leaves the umbrella as it is.
                if (Scontrino.LeggiFileScontrin(xmlFile, ref sct, ref msg) != 0)
                {
                    CommonElements.LogErrori(msg);
                    this.VisualizzaErrore(IDMsg.ERR_LETTURA_SCONTRINO, true);
                    return;
                }
                // Only after a successful read does the umbrella become active. Only items whose
                // Validita is Attivo are passed to RichiamaSct, and items with any other Validita
                // are dropped.
                this._OmbrelloneAttivo = Ombrellone;
                this._IA.Scontrino.RichiamaSct(
                    (from e in sct.ElementiScontrino
                     where e.Validita == FlagValidita.Attivo
                     select e).ToArray<ItemSct>());
                // After the recall, the active-umbrella file is created and the touch screen is
                // flagged on CRITICO channel 2 before the recalled receipt is shown.
                elementiGestioneOmbrelloni.CreaFileOmbrelloneAttivo(Ombrellone.Fila, Ombrellone.Numero);
                VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.CRITICO, 2, BitConverter.GetBytes(true));
                this.VisualizzaRichiamo();
                // _NeedInit and _UltimoEAN are reset, and "CHIUDI" then goes to touch channel 8 as
                // the last step.
                this._NeedInit = false;
                this._UltimoEAN = string.Empty;
                byte[] info = Encoding.ASCII.GetBytes("CHIUDI");
                VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.NotificaMessaggio, 8, info);
            }
        }
        /// <summary>
        /// Genera automaticamente lil login di un operatore quando non si ha tastiera alfanumerica
        /// </summary>
        private void AutoLogInOperatore()
        {
            // Builds the operator in memory without a database lookup: every Autorizza flag is
            // true, Livello is 99 and the operator is already active in the transaction.
            _operatore = new OperatoreTransazione
            {

                Attivo = true,
                AttivoInTransazione = true,
                AutorizzaAnnulloSct = true,
                AutorizzaAperturaCassetto = true,
                AutorizzaCorrezione = true,
                AutorizzaMaggManuali = true,
                AutorizzaPrezziAlternativi = true,
                AutorizzaScontiManuali = true,
                AutorizzaSospensioneSct = true,
                AutorizzaSupLimitiTender = true,
                Codice = "1",
                Descrizione = "CASSIERE",
                Livello = 99,
                PWD = "1"

            };
            // Unlike the database logins, this message shows Attivoin alone, without ":" and
            // without the operator description.
            this.VisualizzaMsg(new string[] { this._messaggi.Messaggio(IDMsg.Attivoin) }, true, false);
        }



        /// <summary>
        /// Keypad login and logout as a two-press sequence held in _sequenzaAttiva. The first
        /// sequence is the operator code, or it starts a logout when an operator is already in the
        /// transaction; the second is the password. The numeric sequence is read before the guard,
        /// so it is used up even when the operation is refused.
        /// </summary>
        private void GestisciOperatore()
        {
            string SequenzaNumerica = string.Empty;
            IDMsg UltimoMsg = ElaboraSequenzaNumerica(out SequenzaNumerica);

            // The operation is refused in any other receipt state or when LoginAutomatico is set,
            // and a refusal leaves _sequenzaAttiva unchanged.
            if ((this._IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.Fiscalizzato_ECF &&
                this._IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.NumeratoPerAnnullo &&
                this._IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.NumeratoPerReso) || this._tcfg.LoginAutomatico)
            {
                this.VisualizzaErrore(IDMsg.OperazioneNonConsentita, true);
            }
            else if (UltimoMsg == IDMsg.OK)
            {
                // operatori starts out pointing at the current operator and is passed by ref to
                // LeggiOperatore; the new operator's fields are read back from it after a
                // successful lookup.
                Operatori operatori = this._operatore;
                switch (this._sequenzaAttiva)
                {
                    case TransactionActivity.Sequenze.Nessuna:
                        // First press: an operator not in the transaction starts an activation and
                        // keeps the typed digits as its code. An operator already in the
                        // transaction starts a deactivation, and the digits are not used. Either
                        // way the "Operatore:" prompt follows.
                        if (!this._operatore.AttivoInTransazione)
                        {
                            this._sequenzaAttiva = TransactionActivity.Sequenze.AttivazioneOperatore;
                            this._operatore.Codice = SequenzaNumerica;
                        }
                        else
                        {
                            this._sequenzaAttiva = TransactionActivity.Sequenze.DisattivazioneOperatore;
                        }
                        this.VisualizzaMsg(new string[]
                            {
                                this._messaggi.Messaggio(IDMsg.Operatore) + ":", 
                                string.Empty
                            }, true, false);
                        break;
                   
                    case TransactionActivity.Sequenze.AttivazioneOperatore:
                        // An operator who became active between the two presses stops the
                        // activation; the sequence is reset and an error is shown.
                        if (this._operatore.AttivoInTransazione)
                        {
                            this._sequenzaAttiva = TransactionActivity.Sequenze.Nessuna;
                            this.VisualizzaErrore(IDMsg.Operatore_già_attivo, true);
                        }
                        else
                        {

                           
                            // The sequence is reset before the lookup, so after a wrong password
                            // the code has to be typed again.
                            this._sequenzaAttiva = TransactionActivity.Sequenze.Nessuna;
                            this._operatore.PWD = SequenzaNumerica;
                            if (this._db.LeggiOperatore(this._operatore.Codice, this._operatore.PWD, ref operatori, ref UltimoMsg) != InterfacciaDB.RisultatiDB.DB_Ok)
                            {
                                // A failed lookup blanks the code and password on the current
                                // operator object.
                                this._operatore.Codice = string.Empty;
                                this._operatore.PWD = string.Empty;
                                this.VisualizzaErrore(UltimoMsg, true);
                            }
                            else
                            {
                                // On success, a new OperatoreTransazione replaces _operatore. It
                                // copies every field from the database record and is marked active
                                // in the transaction.
                                this._operatore = new OperatoreTransazione
                                {
                                    Attivo = operatori.Attivo,
                                    AttivoInTransazione = true,
                                    AutorizzaAnnulloSct = operatori.AutorizzaAnnulloSct,
                                    AutorizzaAperturaCassetto = operatori.AutorizzaAperturaCassetto,
                                    AutorizzaCorrezione = operatori.AutorizzaCorrezione,
                                    AutorizzaMaggManuali = operatori.AutorizzaMaggManuali,
                                    AutorizzaPrezziAlternativi = operatori.AutorizzaPrezziAlternativi,
                                    AutorizzaScontiManuali = operatori.AutorizzaScontiManuali,
                                    AutorizzaSospensioneSct = operatori.AutorizzaSospensioneSct,
                                    AutorizzaSupLimitiTender = operatori.AutorizzaSupLimitiTender,
                                    Codice = operatori.Codice,
                                    Descrizione = operatori.Descrizione,
                                    Livello = operatori.Livello,
                                    PWD = operatori.PWD
                                };
                                this.VisualizzaMsg(new string[]
                                    {
                                        this._messaggi.Messaggio(IDMsg.Attivoin) + ":", 
                                        this._operatore.Descrizione
                                    }, true, false);
                            }
                        }
                        break;

                    case TransactionActivity.Sequenze.DisattivazioneOperatore:
                        this._sequenzaAttiva = TransactionActivity.Sequenze.Nessuna;
                        // The typed password is only checked: the active operator keeps its own.
                        if (this._db.LeggiOperatore(this._operatore.Codice, SequenzaNumerica, ref operatori, ref UltimoMsg) != InterfacciaDB.RisultatiDB.DB_Ok)
                        {
                            this.VisualizzaErrore(UltimoMsg, true);
                            
                        }
                        else
                        {
                            // Only the transaction flag changes; the operator object and its code
                            // stay in place.
                            this._operatore.AttivoInTransazione = false;
                            this.VisualizzaMsg(new string[]
                                {
                                    this._messaggi.Messaggio(IDMsg.TerminatoDa)
                                }, true, false);
                            
                        }
                        break;
                }
            }
            else
            {
                // An error from ElaboraSequenzaNumerica is shown and _sequenzaAttiva is left as it
                // was.
                this.VisualizzaErrore(UltimoMsg, true);
            }
        }
        /// <summary>
        /// Logs in with the given code and password, without the keypad sequence or the
        /// receipt-state guard. It resets the sequence and builds the active operator the same way
        /// GestisciOperatore does after a successful lookup.
        /// </summary>
        private void LoingOperatoreStartup(string codice, string pwd)
         {
            this._sequenzaAttiva = TransactionActivity.Sequenze.Nessuna;
            Operatori operatori = this._operatore;
            IDMsg ultimoMsg = default(IDMsg);
            // On failure, the code and password are blanked on the existing operator object, and
            // no new operator is built.
            if (this._db.LeggiOperatore(codice, pwd, ref operatori, ref ultimoMsg) != InterfacciaDB.RisultatiDB.DB_Ok)
            {
                this._operatore.Codice = string.Empty;
                this._operatore.PWD = string.Empty;
                this.VisualizzaErrore(ultimoMsg, true);

            }
            else
            {
                this._operatore = new OperatoreTransazione
                {
                    Attivo = operatori.Attivo,
                    AttivoInTransazione = true,
                    AutorizzaAnnulloSct = operatori.AutorizzaAnnulloSct,
                    AutorizzaAperturaCassetto = operatori.AutorizzaAperturaCassetto,
                    AutorizzaCorrezione = operatori.AutorizzaCorrezione,
                    AutorizzaMaggManuali = operatori.AutorizzaMaggManuali,
                    AutorizzaPrezziAlternativi = operatori.AutorizzaPrezziAlternativi,
                    AutorizzaScontiManuali = operatori.AutorizzaScontiManuali,
                    AutorizzaSospensioneSct = operatori.AutorizzaSospensioneSct,
                    AutorizzaSupLimitiTender = operatori.AutorizzaSupLimitiTender,
                    Codice = operatori.Codice,
                    Descrizione = operatori.Descrizione,
                    Livello = operatori.Livello,
                    PWD = operatori.PWD
                };
                this.VisualizzaMsg(new string[]
                                    {
                                        this._messaggi.Messaggio(IDMsg.Attivoin) + ":", 
                                        this._operatore.Descrizione
                                    }, true, false);

            }
            
        }

        /// <summary>
        /// Ends the operator session without asking for a password, under the same receipt-state
        /// and LoginAutomatico guard as GestisciOperatore.
        /// </summary>
        private void ForzaLogOut()
        {
            if ((this._IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.Fiscalizzato_ECF &&
                this._IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.NumeratoPerAnnullo &&
                this._IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.NumeratoPerReso) ||
                this._tcfg.LoginAutomatico)
            {
                this.VisualizzaErrore(IDMsg.OperazioneNonConsentita, true);
            }
            else
            {
                // Resetting the sequence drops any half-entered login, so the next typed code
                // starts a fresh one.
                this._sequenzaAttiva = TransactionActivity.Sequenze.Nessuna;
                this._operatore.AttivoInTransazione = false;
                this.VisualizzaMsg(
                    new string[] { this._messaggi.Messaggio(IDMsg.TerminatoDa) }, true, false);
                // The login screen is shown last, after the TerminatoDa message.
                VisualizzaLoginScreen();
            }
        }
    }
}
