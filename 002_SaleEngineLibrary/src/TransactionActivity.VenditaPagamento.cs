/*
 * Turns cashier key sequences into fiscal operations on the current receipt: item and department
 * sales, returns, item variants, customer tax data, subtotals, end-of-receipt notes and payments.
 * Most handlers read the typed digits through ElaboraSequenzaNumerica, build one receipt item, and
 * pass it to _IA.OperazioneFIscale with an operation type chosen from the active sequence, such as
 * Correzione, Reso or CashIN. Errors travel as IDMsg values and end in VisualizzaErrore. Manual
 * price, quantity and discount come from the shared fields _PrezzoImpostato, _qtaImpostata and
 * _PercScontoImpostata, which these handlers read but do not set from input. Clear drops the
 * active sequence and restores the idle display, and payments may print the receipt or cash slips.
 * The service region works out how much of the receipt a prepaid card's article links cover, by
 * quantity or by value.
 */
namespace SaleEngineLibrary
{
    using CommonLibrary;
    using StruttureDati;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using VisualRetail.DriverPeriferiche;
    using VisualRetail.DriverPeriferiche.Tastiere;
    using VisualRetail.DriverPeriferiche.TOUCH;
    using vrcorelib;
    using vrdbInterface;

    public partial class TransactionActivity
    {
        // Gestione della sequenza in corso: centralizzo la creazioen di un evento di Clear
        // per gestire i casi in cui serve fare anche una visualizzazione specifica
        // come ad esempio durante livelli impostati da pinpad
        private void Clear(ElencoTastiComando t)
        {
            // The scanner is unlocked and the active sequence is dropped to Nessuna, so the next
            // key starts fresh and any Correzione or Reso mode is lost; a caller that needs that
            // mode must read _sequenzaAttiva before calling Clear.
            _sf.Input.Scanner.SbloccaScanner();
            _sequenzaAttiva = Sequenze.Nessuna;
            // The key is queued and the numeric sequence is processed so that the typed digits are
            // consumed; the text result is not used.
            _codaTasti.Enqueue(t);

            string s = string.Empty;
            this.ElaboraSequenzaNumerica(out s);

            // With no operator active in the transaction, the display shows the login prompts
            // instead of the idle sale messages.
            if (!_operatore.AttivoInTransazione)
            {
                this.VisualizzaMsg(new string[] { _messaggi.Messaggio(IDMsg.MSG_VCASSALOGIN) }, true, false);
                this.VisualizzaMsg(new string[] { _messaggi.Messaggio(IDMsg.MSG_CASSA_ENTER) }, false, true);
            }
            else
            {
                if (_tcfg.LoginAutomatico)
                    this.VisualizzaMsg(new string[] { _messaggi.Messaggio(IDMsg.MSG_INSERIREARTICOLO) }, true, false);
                else
                    this.VisualizzaMsg(new string[] { _messaggi.Messaggio(IDMsg.MSG_CASSIERE_DEL_TURNO), _operatore.Descrizione }, true, false);

                // When _InStampa is set, clearing runs the print that matches the transaction
                // type: a withdrawal slip, a deposit slip, or the fiscal receipt for any other
                // type.
                if(_InStampa)
                {
                    switch(TipoSct())
                    {
                        case TipoTransazione.Prelievo:
                            this.StampaPrelievo();
                            break;
                        case TipoTransazione.Versamento:
                            this.StampaVersamento();
                            break;
                        default:                        
                            this.StampaScontrinoFiscale();
                            break;
                    }
                }
                else
                {
                    // The touch screen is reset only when the receipt is paid, printable or
                    // stopped on a payment print error: the pay/delete button is turned off, the
                    // free button is turned on, and the welcome message is shown.
                    if (_IA.Scontrino.StatoScontrinoFiscale == StatiScontrino.TotalePagato || _IA.Scontrino.StatoScontrinoFiscale == StatiScontrino.StampaPossibile || _IA.Scontrino.StatoScontrinoFiscale == StatiScontrino.ErrStampaPagamenti)
                    {
                        VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(EnumTipo.Bottone, (byte)TipoBottone.PagaElimina, BitConverter.GetBytes(false));
                        VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(EnumTipo.Bottone, (byte)TipoBottone.BottoneLibero, BitConverter.GetBytes(true));
                        this.VisualizzaMsg(new string[] { _messaggi.Messaggio(IDMsg.MSG_BENVENUTO) }, false, true);

                        if(_tcfg.LoginAutomatico)
                            this.VisualizzaMsg(new string[] { _messaggi.Messaggio(IDMsg.MSG_INSERIREARTICOLO) }, true, false);
                        else
                        this.VisualizzaMsg(new string[] { _messaggi.Messaggio(IDMsg.MSG_CASSIERE_DEL_TURNO), _operatore.Descrizione }, true, false);
                    }
                }
            }
        }

        /// <summary>
        /// non esegue niente ma serve per spostare il focus sulle due zone di visualizzazione
        /// </summary>
        /// <param name="t"></param>
        private void Clear_cifre(ElencoTastiComando t)
        {
            // This is the same queue-and-process step as Clear, but the scanner, the sequence and
            // the display are left untouched.
            _codaTasti.Enqueue(t);

            string s = string.Empty;
            this.ElaboraSequenzaNumerica(out s);
        }

        /// <summary>
        /// inizializzazione dispositivi periferici
        /// </summary>
        private void InitFPU()
        {
            // operazione lenta, resterà sul display fino alla pressione del prossimo basto
            this.VisualizzaMsg(new string[] { _messaggi.Messaggio(IDMsg.AttenderePrego) }, true, true);
            // riStrat is filled by reference by the driver calls and is not read afterwards.
            string riStrat = string.Empty;
            // The steps are chained on errBase: the first step that fails skips the rest, and its
            // code is shown as the error.
            IDMsg errBase = IDMsg.OK;

            if (errBase == IDMsg.OK)
            {
                RagSocCfg rsc = new RagSocCfg(true);

                // Header lines are sent to the printer only when the configuration has at least
                // one; with none, the step is skipped and counts as success.
                if (rsc.RigheIntestazione.Count > 0)
                    errBase = (IDMsg)_sf.Output.driverFPU.ProgrammazioneRagioneSociale(rsc.ArrayRigheIntestazione, ref riStrat);
            }

            if (errBase == IDMsg.OK)
            {
                errBase = (IDMsg)_sf.Output.driverFPU.InizializzaSettaggi(ref riStrat);
            }

            if (errBase != IDMsg.OK)
                this.VisualizzaErrore(errBase, true);
            else
                this.VisualizzaMsg(new string[] { _messaggi.Messaggio(IDMsg.MSG_BENVENUTO) }, true, true);
        }

        /// <summary>
        /// Calcolo del subtotale attraverso le istanze di registrazione
        /// </summary>
        private void SubTotale()
        {
            // A subtotal is refused once the receipt is paid, printable or in a payment print
            // error state, and the cashier sees MSG_FUNZIONE_NON_DISPONIBILE instead.
            if (_IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.TotalePagato &&
                _IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.ErrStampaPagamenti &&
                _IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.StampaPossibile)
            {

                // The subtotal is registered as its own receipt item, carrying the current value
                // returned by _IA.ValoreSubtotale.
                SubTotaleSct appo = new SubTotaleSct();
                appo.SubTotaleTransazione = _IA.ValoreSubtotale();
                _IA.OperazioneFIscale(ItemActivity.TipoOperazioneFiscale.OperazionePositiva, appo);
                this.VisualizzaOutput();
            }
            else
                this.VisualizzaErrore(IDMsg.MSG_FUNZIONE_NON_DISPONIBILE, true);
        }

        /// <summary>
        /// Adds the customer's tax code to the receipt after a format check; a code that fails the
        /// check gives MSG_FUNZIONE_NON_DISPONIBILE and nothing is added.
        /// </summary>
        private void AttivaCodiceFiscaleCliente(bool VisuCLi, String Appo)
        {
            IDMsg err = IDMsg.OK;

            if(!VerificaDatiFiscali.CheckCodiceFiscale(Appo))
                err = IDMsg.MSG_FUNZIONE_NON_DISPONIBILE;

            if (err == IDMsg.OK)
            {
                ClienteSct appo = new ClienteSct();

                appo.CodiceFiscale = Appo;
                // The item goes straight onto the receipt through AddItemSct rather than through
                // OperazioneFIscale, and it is marked as shown only when the display call returns
                // OK.
                _IA.Scontrino.AddItemSct(appo);
                if (this.VisualizzaCodiceFiscale(false, appo) == IDMsg.OK)
                    appo.Visualizzato = true;
            }
            if (err != IDMsg.OK)
                this.VisualizzaErrore(err, true);
        }

        /// <summary>
        /// Follows the same flow as the tax code handler, but for a VAT number checked by
        /// ControllaPartitaIva against the given nationality.
        /// </summary>
        private void AttivaPartitaIvaCliente(string Appo, string Nazionalita)
        {
            IDMsg err = IDMsg.OK;

            if (!VerificaDatiFiscali.ControllaPartitaIva(Appo, Nazionalita))
                err = IDMsg.MSG_FUNZIONE_NON_DISPONIBILE;

            if (err == IDMsg.OK)
            {
                ClienteSct appo = new ClienteSct();

                appo.PartitaIVA = Appo;
                _IA.Scontrino.AddItemSct(appo);
                if (this.VisualizzaPartitaIVA(false, appo) == IDMsg.OK)
                    appo.Visualizzato = true;
            }
            if (err != IDMsg.OK)
                this.VisualizzaErrore(err, true);                
        }

        /// <summary>
        /// Si è attivato un cliente per i dati fiscali della fattura
        /// </summary>
        /// <param name="FatturaDifferita">Se true uso il codice cliente come Fattura Differita, se false stampo fattura a 2 copie</param>
        private void AttivaClienteFattura(bool FatturaDifferita)
        {
            // The typed digits are the customer code, and SalvaScontrino carries the deferred
            // invoice choice into the receipt item.
            string s_codice = string.Empty;
            IDMsg err = this.ElaboraSequenzaNumerica(out s_codice);

            ClienteSct appo = new ClienteSct();
            appo.Codice = s_codice;
            appo.SalvaScontrino = FatturaDifferita;

            ItemActivity.TipoOperazioneFiscale tipooper = ItemActivity.TipoOperazioneFiscale.OperazionePositiva;

            // An active correction sequence turns the registration into a correction instead of a
            // positive operation.
            if (_sequenzaAttiva == Sequenze.Correzione)
                tipooper = ItemActivity.TipoOperazioneFiscale.Correzione;


            if (err == IDMsg.OK)
                err = _IA.OperazioneFIscale(tipooper, appo);
            // Output is refreshed even when reading the digits or registering the customer failed,
            // and only then is any error shown.
            this.VisualizzaOutput();

            if (err != IDMsg.OK)
                this.VisualizzaErrore(err, true);
        }
        
        /// <summary>
        /// A Reso sequence turns the sale key into a return; every other sequence sells.
        /// </summary>
        private void Vendi(bool VendutoDaTastiera, bool VenditaAReparto)
        {
            if (_sequenzaAttiva == Sequenze.Reso)
                this.ResoPlu(VenditaAReparto);
            else
                this.VendiPlu(VendutoDaTastiera, VenditaAReparto);
        }

        private void VendiPlu(bool VendutoDaTastiera, bool VenditaAReparto)
        {
            string s_EAN = string.Empty;
            IDMsg err = this.ElaboraSequenzaNumerica(out s_EAN);

            // A department sale needs both a keyed price and a department number; if either is
            // missing, the input is cleared through Clear and nothing is sold or reported.
            if (VenditaAReparto && _PrezzoImpostato == 0)
            {
                this.Clear(ElencoTastiComando.BTN_ELIMINA);
                return;
            }
            else if (VenditaAReparto && s_EAN == string.Empty)
            {
                this.Clear(ElencoTastiComando.BTN_ELIMINA);
                return;
            }
            else if(s_EAN != string.Empty && !VenditaAReparto)
                _UltimoEAN = s_EAN;
            
            // An empty input on a PLU sale repeats the code kept in _UltimoEAN, which the branch
            // above updates whenever digits are typed: selling 8001 and then pressing the sell key
            // with no digits sells 8001 again.
            if(s_EAN == string.Empty && !VenditaAReparto)
                s_EAN = this._UltimoEAN;

            if (err == IDMsg.OK)
            {
                ArticoloSct appo = new ArticoloSct();

                if (VenditaAReparto)
                {
                    // A department sale gets an item code made of "REP" plus the typed number, so
                    // department 5 becomes "REP5", and the bare number is kept as the department
                    // code.
                    appo.CodiceArticolo = "REP" + s_EAN;
                    	appo.CodiceReparto = s_EAN;
                    appo.VendutoDaTastiera = VendutoDaTastiera;
                    appo.BattutaAReparto = true;
                }
                else
                {
                    appo.CodiceArticolo = s_EAN;
                    appo.VendutoDaTastiera = VendutoDaTastiera;
                    appo.BattutaAReparto = false;
                }
                                
                // A sale not made from the keyboard drops any keyed price and the listino flag
                // before they are copied below, so such an item is sold without a manual price.
                if (!VendutoDaTastiera)
                {
                    _PrezzoImpostato = 0;
                    this._VenditaDaListino = false;
                }

                // A nonzero keyed price replaces the item price and is flagged as manual; quantity
                // and discount are likewise copied only when nonzero, otherwise the item keeps its
                // own values.
                if (_PrezzoImpostato != 0)
                {
                    appo.PrezzoImpostatoManualmente = true;
                    appo.PrezzoLordoUnitario = _PrezzoImpostato;
                }

                appo.VendutoDaListino = _VenditaDaListino;

                if (_qtaImpostata != 0)
                    appo.QuantitaVenduta = _qtaImpostata;

                if (_PercScontoImpostata != 0)
                    appo.PercentualeScontoManuale = _PercScontoImpostata;
                
                ItemActivity.TipoOperazioneFiscale tipooper = ItemActivity.TipoOperazioneFiscale.OperazionePositiva;

                if (_sequenzaAttiva == Sequenze.Correzione)
                    tipooper = ItemActivity.TipoOperazioneFiscale.Correzione;

                err = _IA.OperazioneFIscale(tipooper, appo);

                // A low-stock result is only a warning: it is shown with a beep and then
                // treated as success.
                if(err == IDMsg.AvvisoQtaNonDisponibile110)
                {
                    this.VisualizzaMsg(new string[] {_messaggi.Messaggio(err)}, true,false);
                    StratoFisico.ErroreAcustico();
                    err = IDMsg.OK;
                }

                // Output is refreshed whether or not the registration succeeded, and only then is
                // any error shown.
                this.VisualizzaOutput();
            }
            if (err != IDMsg.OK)
                this.VisualizzaErrore(err, true);
        }

        private void VariantePlu()
        {
            // The typed digits are the variant code.
            string varPLU = string.Empty;
            IDMsg err = this.ElaboraSequenzaNumerica(out varPLU);
            // Input is cleared at once, so the typed digits are not reused as a PLU.
            // Clear resets the sequence, so a correction is noted before it.
            bool correzione = _sequenzaAttiva == Sequenze.Correzione;
            this.Clear(ElencoTastiComando.BTN_ELIMINA); //in fase di testing ho sentito la necessita di togliere la stringa numerica subito senza dover premere elimina dovuto al fatto che nel database le varianti monotasto sono identcihe a quelle di plu

            // An empty code becomes MSG_NULL, so no variant is registered.
            if (varPLU == string.Empty)
                err = IDMsg.MSG_NULL;

            if (err == IDMsg.OK)
            {
                ItemActivity.TipoOperazioneFiscale tipooper = ItemActivity.TipoOperazioneFiscale.OperazionePositiva;

                if (correzione)
                    tipooper = ItemActivity.TipoOperazioneFiscale.Correzione;

                VarianteArtSct appo = new VarianteArtSct();
                appo.CodiceVariante = varPLU;

                err = _IA.OperazioneFIscale(tipooper, appo);
                // After a variant is registered, the free button on the touch screen is enabled.
                if (err == IDMsg.OK)
                    VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(EnumTipo.Bottone, (byte)TipoBottone.BottoneLibero, BitConverter.GetBytes(true));
                
                this.VisualizzaOutput(false, true);
            }
            if (err != IDMsg.OK)
                this.VisualizzaErrore(err, true);
        }

        private void VariantePluLibera(string alfa)
        {
            string appoVariante = string.Empty;
            // The numeric sequence is read only to consume it, and its result is replaced by the
            // trimmed free text: "  no salt " becomes "no salt", and null or empty text gives an
            // empty variant.
            IDMsg err = this.ElaboraSequenzaNumerica(out appoVariante);
            appoVariante = string.IsNullOrEmpty(alfa) ? string.Empty : alfa.Trim();

            // Clear resets the sequence, so a correction is noted before it.
            bool correzione = _sequenzaAttiva == Sequenze.Correzione;
            this.Clear(ElencoTastiComando.BTN_ELIMINA); //in fase di testing ho sentito la necessita di togliere la stringa numerica subito senza dover premere elimina dovuto al fatto che nel database le varianti monotasto sono identcihe a quelle di plu

            // la variante libera deve avere del testo
            if (appoVariante == string.Empty)
                err = IDMsg.MSG_NULL;

            if (err == IDMsg.OK)
            {
                ItemActivity.TipoOperazioneFiscale tipooper = ItemActivity.TipoOperazioneFiscale.OperazionePositiva;

                if (correzione)
                    tipooper = ItemActivity.TipoOperazioneFiscale.Correzione;

                VarianteArtSct appo = new VarianteArtSct();
                // Every free variant uses the fixed code "vlibera" and carries the user's text as
                // its description.
                appo.CodiceVariante = "vlibera";
                appo.DescrizioneVariante = appoVariante;

                err = _IA.OperazioneFIscale(tipooper, appo);
                
                if (err == IDMsg.OK)
                    VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(EnumTipo.Bottone, (byte)TipoBottone.BottoneLibero, BitConverter.GetBytes(true));

                this.VisualizzaOutput(false, true);
            }
            if (err != IDMsg.OK)
                this.VisualizzaErrore(err, true);
        }


        /// <summary>
        /// Registers a returned item or department; unlike a sale, an empty input does not repeat
        /// the last code.
        /// </summary>
        private void ResoPlu(bool VenditaAReparto)
        {
            string s_EAN = string.Empty;
            IDMsg err = this.ElaboraSequenzaNumerica(out s_EAN);

            // The checks run in order and each one overwrites err: an empty PLU code gives
            // MSG_FUNZIONE_NON_DISPONIBILE, a department return with digits but no price gives
            // MSG_SCONTRINO_FORCE_PRC, and a department return with no digits ends as
            // MSG_CODICE_PLU_ERRATO.
            if (s_EAN == string.Empty)
                err = IDMsg.MSG_FUNZIONE_NON_DISPONIBILE;

            if (VenditaAReparto && _PrezzoImpostato == 0)
                err = IDMsg.MSG_SCONTRINO_FORCE_PRC;
            if (VenditaAReparto && s_EAN == string.Empty)
                err = IDMsg.MSG_CODICE_PLU_ERRATO;

            if (err == IDMsg.OK)
            {
                ResomerceSct appo = new ResomerceSct();

                if (VenditaAReparto)
                {
                    appo.CodiceArticolo = "REP" + s_EAN;
                    appo.CodiceReparto = s_EAN;
                    appo.BattutaAReparto = true;
                }
                else
                {
                    appo.CodiceArticolo = s_EAN;
                    appo.BattutaAReparto = false;
                }

                // Quantity and price are copied only when they were keyed, and the keyed price is
                // kept whatever the source of the key.
                if (_qtaImpostata != 0)
                    appo.QuantitaVenduta = _qtaImpostata;

                if (_PrezzoImpostato != 0)
                {
                    appo.PrezzoImpostatoManualmente = true;
                    appo.PrezzoLordoUnitario = _PrezzoImpostato;
                }

                // Returns always use the Reso operation type, so an active correction sequence has
                // no effect here.
                ItemActivity.TipoOperazioneFiscale tipooper = ItemActivity.TipoOperazioneFiscale.Reso;
                err = _IA.OperazioneFIscale(tipooper, appo);
                this.VisualizzaOutput();
            }
            if (err != IDMsg.OK)
                this.VisualizzaErrore(err, true);
        }

        /// <summary>
        /// Adds free text lines as one notes item at the end of the receipt.
        /// </summary>
        private void AggiungiNoteScontrino(string[] righe)
        {
            try
            {
                // verifico che si possa aggiungere delle righe
                if (!_IA.Scontrino.CanAddNoteFineScontrino)
                {
                    this.VisualizzaErrore(IDMsg.MSG_NULL, true);
                    return;
                }

                NoteFineScontrino appo = new NoteFineScontrino();
                // The notes take the progressive number after the receipt's current one, so a
                // receipt at 6 gives the notes 7.
                int progRiga = _IA.Scontrino.ProgressivoSCTAttuale;
                progRiga++;
                appo.ProgressivoNelloScontrino = progRiga;
                appo.Testo.AddRange(righe);

                this._IA.Scontrino.AddItemSct(appo);
                this.VisualizzaOutput();
            }
            catch (Exception a)
            {
                // Any exception is logged in full and shown to the cashier only as a generic
                // error.
                CommonElements.LogErrori(a.ToString());
                this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
            }
        }

        /// <summary>
        /// Maps the active sequence to a payment's fiscal operation: cash in, cash out or credit
        /// recovery, and a plain positive operation for any other sequence.
        /// </summary>
        private ItemActivity.TipoOperazioneFiscale OperazionePagamento()
        {
            ItemActivity.TipoOperazioneFiscale res = ItemActivity.TipoOperazioneFiscale.OperazionePositiva;

            switch (_sequenzaAttiva)
            {
                case Sequenze.CashIN:
                    res = ItemActivity.TipoOperazioneFiscale.CashIN;
                    break;
                case Sequenze.CashOUT:
                    res = ItemActivity.TipoOperazioneFiscale.CashOUT;
                    break;
                case Sequenze.Recupero_crediti:
                    res = ItemActivity.TipoOperazioneFiscale.RecuperoCrediti;
                    break;
                default:
                    break;
            }
            return res;
        }

        /// <summary>
        /// Decides whether a payment may be entered with no amount, which then pays the whole
        /// remainder: never when the configuration forces a price, otherwise only for Valuta,
        /// BuoniPasto, CartaDiCredito and Bancomat tenders.
        /// </summary>
        private bool TenderCanHaveZeroValue(vrcorelib.Tender pagmDB)
        {
            bool res = true;

            if(_tcfg.ObbligoImpostazionePrezzo)
                res = false;
            else if ((Tender.TipologiaDivisa)pagmDB.Tipologia != Tender.TipologiaDivisa.Valuta && (Tender.TipologiaDivisa)pagmDB.Tipologia != Tender.TipologiaDivisa.BuoniPasto
                && (Tender.TipologiaDivisa)pagmDB.Tipologia != Tender.TipologiaDivisa.CartaDiCredito && (Tender.TipologiaDivisa)pagmDB.Tipologia != Tender.TipologiaDivisa.Bancomat)
                res = false;

            return res;
        }

        /// <summary>
        /// Decides whether a payment may exceed the remainder: always during credit recovery, cash
        /// in or cash out, otherwise only for Valuta, Voucher and AltriPagamenti tenders.
        /// </summary>
        private bool TenderCanHaveResto(vrcorelib.Tender pagmDB)
        {
            bool res = true;
            if (_sequenzaAttiva != Sequenze.Recupero_crediti && _sequenzaAttiva != Sequenze.CashIN && _sequenzaAttiva != Sequenze.CashOUT)
                if ((Tender.TipologiaDivisa)pagmDB.Tipologia != Tender.TipologiaDivisa.Valuta && (Tender.TipologiaDivisa)pagmDB.Tipologia != Tender.TipologiaDivisa.Voucher
                    && (Tender.TipologiaDivisa)pagmDB.Tipologia != Tender.TipologiaDivisa.AltriPagamenti)   // i voucher non hanno il monetizzato me lo son dimenticato sul dataobj
                    res = false;

            return res;
        }

        private void EffettuaPagamento()
        {
            string codPAG = string.Empty;
            IDMsg err = this.ElaboraSequenzaNumerica(out codPAG);
            vrcorelib.Tender pagmDB = new vrcorelib.Tender();
        

            // With no typed code, the tender with code "1" is used.
            if(codPAG == string.Empty)
                codPAG = "1";

            if(err == IDMsg.OK)
            {
                // The tender record is read from the database; a lookup failure comes back through
                // err and stops the payment.
                this._db.LeggiTender(codPAG, ref pagmDB, ref err);
            }

            // controllo se il codice pagamento è palese oppure si deve definire il prezzo
            if(err == IDMsg.OK && _PrezzoImpostato == 0 && !this.TenderCanHaveZeroValue(pagmDB))
                err = IDMsg.MSG_SCONTRINO_FORCE_PRC;

            if (err == IDMsg.OK)
            {
                // A zero amount pays exactly what is left, and it gets here only for tenders that
                // allow it. With cents disabled, a typed amount below 1 is rescaled: 0.50 becomes
                // 50, or 5 when the remainder is between 0 and 0.09 exclusive, since the else
                // belongs to the inner if.
                if (_PrezzoImpostato == 0)  // passato pagamento palese
                    this._PrezzoImpostato = _IA.Scontrino.RimanenzaDaPagare;
                else if (_PrezzoImpostato < 1 && !this._tcfg.CentesimiAttivi) // i centesimi non sono previsti spostiamo il punto decimale
                    if (_IA.Scontrino.RimanenzaDaPagare > 0m && _IA.Scontrino.RimanenzaDaPagare < 0.09m)
                        _PrezzoImpostato = _PrezzoImpostato * 10m;
                    else
                        _PrezzoImpostato = _PrezzoImpostato * 100m;

                // A keyed quantity multiplies the amount, so 3 vouchers of 5.00 pay 15.00. The
                // total is then refused with MSG_BUONO_TROPPO_CASH if it exceeds the remainder and
                // the tender may not give change.
                if(_qtaImpostata != 0)
                    _PrezzoImpostato = _PrezzoImpostato * _qtaImpostata;    //mi serviva per i buoni maceleria                

                // supero il totale 
                if (_PrezzoImpostato > _IA.Scontrino.RimanenzaDaPagare && !this.TenderCanHaveResto(pagmDB))
                    err = IDMsg.MSG_BUONO_TROPPO_CASH;
            }

            if(err == IDMsg.OK)
            {
                PagamentoSct appo = new PagamentoSct();
                appo.CodicePagamento = codPAG;
                appo.AmmontarePagamento = this._PrezzoImpostato;

                // The operation type follows the active sequence, and it also picks what is
                // printed afterwards.
                ItemActivity.TipoOperazioneFiscale tipooper = this.OperazionePagamento();
                err = _IA.OperazioneFIscale(tipooper, appo);
                this.VisualizzaOutput();

                // A refused cash movement prints nothing.
                switch(tipooper)
                {
                    case ItemActivity.TipoOperazioneFiscale.CashIN:
                        if (err == IDMsg.OK)
                            this.StampaVersamento();
                        break;
                    case ItemActivity.TipoOperazioneFiscale.CashOUT:
                        if (err == IDMsg.OK)
                            this.StampaPrelievo();
                        break;
                    case ItemActivity.TipoOperazioneFiscale.RecuperoCrediti:
                        // The credit recovery slip is printed whatever the registration returned,
                        // with 2 passed to StampaRecuperoCrediti.
                        this.StampaRecuperoCrediti(2);
                        break;
                    default:
                        // A normal payment prints the fiscal receipt only when the receipt state
                        // has become StampaPossibile after the registration.
                        if (_IA.Scontrino.StatoScontrinoFiscale == StatiScontrino.StampaPossibile)
                            this.StampaScontrinoFiscale();
                        break;
                }
            }

            if (err != IDMsg.OK)
                this.VisualizzaErrore(err, true);
        }

        #region metodi di servizio

        /// <summary>
        /// valida i link per quantità
        /// </summary>
        /// <param name="LinkedArt">la lista dei codice articoli linkabili</param>
        /// <param name="pagmDB">l'intera carta che gestisce i link</param>
        /// <returns></returns>
        private Dictionary<string, object[]> CPLinkQtaArt(List<string> LinkedArt, CartePrepagate pagmDB)
        {

            // The result maps each covered product code to a pair of boxed decimals: index 0 is
            // the covered value and index 1 is the covered quantity.
            Dictionary<string, object[]> valForLinks = new Dictionary<string, object[]>();

            // Receipt lines of linked products are grouped by product code, with the total
            // quantity sold for each.
            var q = (from art in _IA.Scontrino.Articoli.Where(sa => LinkedArt.Contains(sa.CodiceProdotto))
                     group art by art.CodiceProdotto into grps
                     select new
                     {
                         codArt = grps.Key,
                         SumQ = grps.Sum(g => g.QuantitaVenduta),
                         Value = grps.Sum(g => g.PrezzoFinale)   // mi genera il foreach quindi prendo tutto
                     }).ToList();

            // Only quantity links with a positive residual take part.
            var linkss = (from lnk in pagmDB.LinkCartePrepagate_Articoli.Where(lq => lq.TipoLegame == (int)CartePrepagate.TipoLinkResiduo.Quantita && lq.Residuo > 0)
                          select new { CodiceArticolo = lnk.CodiceArticolo, Residuo = lnk.Residuo }
                          ).ToList();

            // The covered quantity for each product is the smaller of the quantity sold and the
            // link residual.
            var lnks = from LnQ in q
                       join lnk in linkss on LnQ.codArt equals lnk.CodiceArticolo
                       select new
                       {
                           codArt = LnQ.codArt,
                           // mi prendo il valore più basso tra qta resituo e qta vendita
                           SumQ = LnQ.SumQ > (decimal)lnk.Residuo ? (decimal)lnk.Residuo : LnQ.SumQ
                       };

            decimal QRestanti = 0.0m;

            foreach (var lnk in lnks)
            {
                QRestanti = lnk.SumQ;

                // Coverage is spread over the receipt lines in receipt order. With a residual of 3
                // and lines of 2 for 4.00 and 2 for 5.00, the first line is fully covered (4.00,
                // 2) and the second partly (2.50 times 1), giving 6.50 and 3.
                foreach (ArticoloSct soloart in _IA.Scontrino.Articoli)
                {
                    if (soloart.CodiceProdotto == lnk.codArt)
                    {
                        if (!valForLinks.ContainsKey(soloart.CodiceProdotto))
                            valForLinks.Add(lnk.codArt, new object[] { 0m, 0m });

                        // A line whose quantity is all still covered counts at its own price.
                        if (QRestanti >= soloart.QuantitaVenduta)
                        {
                            valForLinks[lnk.codArt][0] = (decimal)valForLinks[lnk.codArt][0] + soloart.PrezzoFinale;
                            valForLinks[lnk.codArt][1] = (decimal)valForLinks[lnk.codArt][1] + soloart.QuantitaVenduta;
                            QRestanti = QRestanti - soloart.QuantitaVenduta;
                        }
                        else
                        {
                            // A partly covered line is valued at its unit price rounded to two
                            // decimals, times the quantity still covered; once QRestanti reaches
                            // zero, later lines with a positive quantity add nothing.
                            valForLinks[lnk.codArt][0] = (decimal)valForLinks[lnk.codArt][0] + (Math.Round(soloart.PrezzoFinale / soloart.QuantitaVenduta, 2) * QRestanti);
                            valForLinks[lnk.codArt][1] = (decimal)valForLinks[lnk.codArt][1] + QRestanti;
                            QRestanti = 0;
                        }
                    }
                }
            }

            return valForLinks;
        }

        /// <summary>
        /// valida i link per valore
        /// </summary>
        /// <param name="LinkedArt">la lista dei codice articoli linkabili</param>
        /// <param name="pagmDB">l'intera carta che gestisce i link</param>
        /// <returns></returns>
        private Dictionary<string, object[]> CPLinkValArt(List<string> LinkedArt, CartePrepagate pagmDB)
        {
            // The result for each product holds the covered value at index 0 and the quantity sold
            // at index 1, both as boxed decimals.
            Dictionary<string, object[]> valForLinks = new Dictionary<string, object[]>();

            var q = (from art in _IA.Scontrino.Articoli.Where(sa => LinkedArt.Contains(sa.CodiceProdotto))
                     group art by art.CodiceProdotto into grps
                     select new
                     {
                         codArt = grps.Key,
                         SumQ = grps.Sum(g => g.QuantitaVenduta),
                         Value = grps.Sum(g => g.PrezzoFinale)   // mi genera il foreach quindi prendo tutto
                     }).ToList();

            // Every link type other than quantity, with a positive residual, is treated as a value
            // link.
            var linkss = (from lnk in pagmDB.LinkCartePrepagate_Articoli.Where(lq => lq.TipoLegame != (int)CartePrepagate.TipoLinkResiduo.Quantita && lq.Residuo > 0)
                          select new { CodiceArticolo = lnk.CodiceArticolo, Residuo = lnk.Residuo }
                  ).ToList();


            // The covered value is the smaller of the product's total final price and the
            // residual, so lines totalling 10.00 against a residual of 6 give 6, while the
            // quantity stays the full amount sold.
            var lnks = from LnQ in q
                       join lnk in linkss on LnQ.codArt equals lnk.CodiceArticolo
                       select new
                       {
                           codArt = LnQ.codArt,
                           SumQ = LnQ.Value > (decimal)lnk.Residuo ? (decimal)lnk.Residuo : LnQ.Value,
                           vendprec = LnQ.SumQ
                       };

            // Each joined link adds its value and quantity to the entry for its product code.
            foreach (var lnk in lnks)
            {
                if (!valForLinks.ContainsKey(lnk.codArt))
                    valForLinks.Add(lnk.codArt, new object[] { 0m, 0m });

                valForLinks[lnk.codArt][0] = (decimal)valForLinks[lnk.codArt][0] + lnk.SumQ;
                valForLinks[lnk.codArt][1] = (decimal)valForLinks[lnk.codArt][1] + lnk.vendprec;

            }

            return valForLinks;
        }
        #endregion
    }
}
