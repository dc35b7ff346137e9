/*
 * Turns cash-register key presses and scanner reads into actions on the current sale transaction.
 * RiceviTasti takes a batch of keys in order and checks each one against the active sequence and
 * the operator state. Digit keys are collected in _codaTasti, and command keys go to the matching
 * handler. RiceviDaScanner sorts a scanned string by its content (note marker, prepaid prefix,
 * free variant, Italian fiscal code or ordinary barcode), and PopolaCodaTasti turns its digits
 * into queued key entries before the sale handlers run. Most receipt operations first call
 * InizializzaSct, which checks the printer date against the control expiry and reinitialises the
 * receipt once whenever _NeedInit is set. After each key or scan, AzzeraImpostazioni clears the
 * pending quantity, price, discount and modifier, unless the handler cleared _AzzeraImpostazioni
 * so the values carry over to the next key.
 */
namespace SaleEngineLibrary
{
    using CommonLibrary;
    using StruttureDati;
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Text;
    using System.Threading;
    using vrcorelib;
    using vrdbInterface;
    using VisualRetail.DriverPeriferiche;
    using VisualRetail.DriverPeriferiche.Scanner;
    using VisualRetail.DriverPeriferiche.TOUCH;
    using VisualRetail.DriverPeriferiche.Tastiere;

    public partial class TransactionActivity
    {
        /// <summary>
        /// Handles a batch of keys in array order. For every key except the database-update key it
        /// goes through the error-sequence gate, AccettaTasto, the dispatch and AzzeraImpostazioni.
        /// After the loop, any digits still in _codaTasti are shown on the display. The queue is
        /// not emptied here.
        /// </summary>
        private void RiceviTasti(ElencoTastiComando[] tasti)
        {
            for (int i = 0; i < tasti.Length; i++)
            {
                ElencoTastiComando tasto = tasti[i];
                // The database-update key skips the error gate, AccettaTasto and the reset of
                // pending values, because continue jumps past AzzeraImpostazioni. It is handled
                // the same way whatever sequence is active.
                if (tasto == ElencoTastiComando.TslvAggiornaDB)
                {
                    this.VisualizzaMsg(new string[] { "Aggiornamento db..." }, true, false);
                    this._db.Aggiorna(string.Empty);
                    this.VisualizzaMsg(new string[] { "Aggiornamento completato" }, true, false);
                    continue;
                }
                // isLastTsl is true only for the final key of the batch. For a batch of digit 3
                // followed by Qta (length 2), Qta sits at index 1 and so reaches Moltiplica with
                // true. A Qta at index 0 of that batch would get false.
                bool isLastTsl = false;
                if (i == (tasti.Length - 1))
                {
                    isLastTsl = true;
                }
                // By default the pending quantity, price, discount and modifier are cleared after
                // this key. Digits and the handlers that build up an entry (Qta, price, discount,
                // modifier, reso, clear digits) set the flag back to false so those values survive
                // to the next key.
                this._AzzeraImpostazioni = true;
                // While the sequence is Errore, only the listed keys get through: clear, scanner
                // on/off, the cents toggles, restituto senza vendita and the four pairs of
                // configuration toggles. Any other key, digits included, shows the generic error,
                // and AzzeraImpostazioni still runs afterwards.
                if ((this._sequenzaAttiva == Sequenze.Errore)
                    && (tasto != ElencoTastiComando.TslClear)
                    && (tasto != ElencoTastiComando.TslvAttivaRicezioneScanner)
                    && (tasto != ElencoTastiComando.TslvDisattivaRicezioneScanner)
                    && (tasto != ElencoTastiComando.TslvCentesimiAttivi)
                    && (tasto != ElencoTastiComando.TslCentesimiDisattivi)
                    && (tasto != ElencoTastiComando.TslRestitutoSenzaVendita)
                    && (tasto != ElencoTastiComando.TslvStampaScontrinoArticoliInEsenzioneAttiva)
                    && (tasto != ElencoTastiComando.TslvStampaScontrinoArticoliInEsenzioneDisattiva)
                    && (tasto != ElencoTastiComando.TslvConvertiRestoTicketInBAAttiva)
                    && (tasto != ElencoTastiComando.TslvConvertiRestoTicketInBADisattiva)
                    && (tasto != ElencoTastiComando.TslvSospendiScontrinoDopoPrecontoAttiva)
                    && (tasto != ElencoTastiComando.TslvSospendiScontrinoDopoPrecontoDisattiva))
                {
                    this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
                }
                else
                {
                    // AccettaTasto decides whether the key is allowed now. A result other than OK
                    // is shown as an error and the key is not dispatched, so no handler below runs
                    // for it.
                    IDMsg risposta = this.AccettaTasto(tasto);
                    if (risposta != IDMsg.OK)
                    {
                        this.VisualizzaErrore(risposta, true);
                    }
                    else if ((tasto == ElencoTastiComando.TslCifra_0) || (tasto == ElencoTastiComando.TslCifra_1) || (tasto == ElencoTastiComando.TslCifra_2) || (tasto == ElencoTastiComando.TslCifra_3) || (tasto == ElencoTastiComando.TslCifra_4) || (tasto == ElencoTastiComando.TslCifra_5) || (tasto == ElencoTastiComando.TslCifra_6) || (tasto == ElencoTastiComando.TslCifra_7) || (tasto == ElencoTastiComando.TslCifra_8) || (tasto == ElencoTastiComando.TslCifra_9))
                    {
                        this._codaTasti.Enqueue(tasto);
                        this._AzzeraImpostazioni = false;
                    }
                    else
                    {
                        switch (tasto)
                        {
                            // Each configuration toggle sets one flag in _tcfg, saves it with
                            // Salva and shows a confirmation. The four price-entry limit toggles
                            // also copy _tcfg into _IA.Tcfg so the transaction object sees the new
                            // limit.
                            case ElencoTastiComando.TslvLimiteImpostaSuRepartiSi:
                                this._tcfg.LimiteImpostaPrezzoReparti = true;
                                this._tcfg.Salva();
                                this._IA.Tcfg = this._tcfg;
                                this.VisualizzaMsg(new string[] { this._messaggi.Messaggio(IDMsg.Utilizzo_modif_prezzo_repartoAttivo) }, true, false);
                                break;

                            case ElencoTastiComando.TslvLimiteImpostaSuRepartiNo:
                                this._tcfg.LimiteImpostaPrezzoReparti = false;
                                this._tcfg.Salva();
                                this._IA.Tcfg = this._tcfg;
                                this.VisualizzaMsg(new string[] { this._messaggi.Messaggio(IDMsg.Utilizzo_modif_prezzo_repartoDisattivo) }, true, false);
                                break;

                            case ElencoTastiComando.TslvLimiteImpostaSuLiberoSi:
                                this._tcfg.LimiteImpostaPrezzoLibero = true;
                                this._tcfg.Salva();
                                this._IA.Tcfg = this._tcfg;
                                this.VisualizzaMsg(new string[] { this._messaggi.Messaggio(IDMsg.Utilizzo_modif_prezzo_liberoAttivo) }, true, false);
                                break;

                            case ElencoTastiComando.TslvLimiteImpostaSuLiberoNo:
                                this._tcfg.LimiteImpostaPrezzoLibero = false;
                                this._tcfg.Salva();
                                this._IA.Tcfg = this._tcfg;
                                this.VisualizzaMsg(new string[] { this._messaggi.Messaggio(IDMsg.Utilizzo_modif_prezzo_liberoDisattivo) }, true, false);
                                break;

                            // The cents toggles save the setting but, unlike the price-limit
                            // toggles, do not copy _tcfg into _IA.Tcfg.
                            case ElencoTastiComando.TslvCentesimiAttivi:
                                this._tcfg.CentesimiAttivi = true;
                                this._tcfg.Salva();
                                this.VisualizzaMsg(new string[] { this._messaggi.Messaggio(IDMsg.Decimali_in_immissione_prezziAttivo) }, true, false);
                                break;

                            case ElencoTastiComando.TslCentesimiDisattivi:
                                this._tcfg.CentesimiAttivi = false;
                                this._tcfg.Salva();
                                this.VisualizzaMsg(new string[] { this._messaggi.Messaggio(IDMsg.Decimali_in_immissione_prezziDisattivo) }, true, false);
                                break;

                            // RiceviDaScanner reads this flag. While it is false, scanned data is
                            // not sold; it is only forwarded to the touch screen when a serial
                            // scanner is in use.
                            case ElencoTastiComando.TslvDisattivaRicezioneScanner:
                                this._AttivaRicezionedaScanner = false;
                                break;

                            case ElencoTastiComando.TslvAttivaRicezioneScanner:
                                this._AttivaRicezionedaScanner = true;
                                break;

                            // Receipt-level operations call InizializzaSct first, so the
                            // control-date check and any pending receipt reset happen before the
                            // operation starts.
                            case ElencoTastiComando.TslvNotaCredito:
                                this.InizializzaSct();
                                this.EffettuaNotaDiCredito();
                                break;

                            case ElencoTastiComando.TslvScaricoLibero:
                                this.InizializzaSct();
                                this.ScaricoLibero();
                                break;

                            case ElencoTastiComando.TslvDisattivaFpu:
                                this.InitFPU();
                                break;

                            case ElencoTastiComando.TslClear:
                                this.Clear(tasto);
                                break;

                            case ElencoTastiComando.TslvClearCifre:
                                this.Clear_cifre(tasto);
                                this._AzzeraImpostazioni = false;
                                break;

                            case ElencoTastiComando.TslGestTavolo:
                                this.InizializzaSct();
                                this.GestisciTavolo();
                                break;

                            case ElencoTastiComando.TslvPostazioneOmbrellone:
                                this.InizializzaSct();
                                this.GestisciOmbrellone();
                                break;

                            // Clears the cashier display and writes the start-of-receipt message
                            // on row 1. The receipt itself is not initialised here.
                            case ElencoTastiComando.TslvIniziaScontrino:
                                this._sf.Output.driverDplCassiere.Clear_All();
                                this._sf.Output.driverDplCassiere.SendToDisplay(1, this._messaggi.Messaggio(IDMsg.InizioSct), false);
                                break;

                            // Operator-gated entry keys: if the operator is not active in a
                            // transaction, the generic error is shown and pending values are reset
                            // at the end. Otherwise the handler runs and the values are kept for
                            // the next key.
                            case ElencoTastiComando.TslQta:
                                if (!this._operatore.AttivoInTransazione)
                                {
                                    this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
                                }
                                else
                                {
                                    this.Moltiplica(isLastTsl);
                                    this._AzzeraImpostazioni = false;
                                }
                                break;

                            case ElencoTastiComando.TslImpPrezzo:
                                if (!this._operatore.AttivoInTransazione)
                                {
                                    this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
                                }
                                else
                                {
                                    this.ImpostaPrezzo(false, isLastTsl);
                                    this._AzzeraImpostazioni = false;
                                }
                                break;

                            case ElencoTastiComando.TslvScansionePLU:
                                if (!this._operatore.AttivoInTransazione)
                                {
                                    this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
                                }
                                else
                                {
                                    this.ImpostaFlagVenditaDaListino(true);
                                    this._AzzeraImpostazioni = false;
                                }
                                break;

                            case ElencoTastiComando.TslvImpPrezzoNeg:
                                if (!this._operatore.AttivoInTransazione)
                                {
                                    this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
                                }
                                else
                                {
                                    this.ImpostaPrezzo(true, isLastTsl);
                                    this._AzzeraImpostazioni = false;
                                }
                                break;

                            case ElencoTastiComando.TslImpSconto:
                                if (!this._operatore.AttivoInTransazione)
                                {
                                    this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
                                }
                                else
                                {
                                    this.ImpostaPercSconto(isLastTsl);
                                    this._AzzeraImpostazioni = false;
                                }
                                break;

                            // For PayMax, Mult, Contanti and similar keys, the sequence is set
                            // back to Nessuna even when the operator check fails, so a refused
                            // payment still ends any active sequence.
                            case ElencoTastiComando.TslPayMax:
                                if (!this._operatore.AttivoInTransazione)
                                {
                                    this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
                                }
                                else
                                {
                                    this.InizializzaSct();
                                    // PayMax calls Vendi with (true, true) and Mult with (true,
                                    // false). A plain barcode sale goes through
                                    // UtilizzoScannerVendita with (false, false).
                                    this.Vendi(true, true);
                                }
                                this._sequenzaAttiva = Sequenze.Nessuna;
                                break;

                            case ElencoTastiComando.TslMult:
                                if (!this._operatore.AttivoInTransazione)
                                {
                                    this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
                                }
                                else
                                {
                                    this.InizializzaSct();
                                    this.Vendi(true, false);
                                }
                                this._sequenzaAttiva = Sequenze.Nessuna;
                                break;

                            case ElencoTastiComando.TslContanti:
                                if (!this._operatore.AttivoInTransazione)
                                {
                                    this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
                                }
                                else
                                {
                                    this.InizializzaSct();
                                    this.EffettuaPagamento();
                                }
                                this._sequenzaAttiva = Sequenze.Nessuna;
                                break;

                            case ElencoTastiComando.TslvAttivaClienteAFattura:
                                this.InizializzaSct();
                                this.AttivaClienteFattura(false);
                                break;

                            case ElencoTastiComando.TslvAttivaClienteAScontrino:
                                this.InizializzaSct();
                                this.AttivaClienteFattura(true);
                                break;

                            case ElencoTastiComando.TslvCaricaScontriniDaFatturare:
                                this.InizializzaSct();
                                this.CaricaScontriniDaFatturare();
                                break;

                            case ElencoTastiComando.TslCorrezione:
                                this.InizializzaSct();
                                this.AttivaCorrezione();
                                break;

                            // Reso keeps the pending values after activation, so a quantity or
                            // price entered before it is not lost.
                            case ElencoTastiComando.TslReso:
                                this.InizializzaSct();
                                this.AttivaReso();
                                this._AzzeraImpostazioni = false;
                                break;

                            case ElencoTastiComando.TslAnnullaScontrino:
                                this.InizializzaSct();
                                this._IA.Scontrino.AnnullaSct();
                                break;

                            case ElencoTastiComando.TslOperatore:
                                this.InizializzaSct();
                                this.GestisciOperatore();
                                break;

                            case ElencoTastiComando.TslPrelievo:
                                this.InizializzaSct();
                                this.IniziaPrelievo();
                                break;

                            case ElencoTastiComando.TslVersamento:
                                this.InizializzaSct();
                                this.IniziaVersamento();
                                break;

                            case ElencoTastiComando.TslvMovimentoCassetto:
                                if (!this._operatore.AttivoInTransazione)
                                {
                                    this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
                                }
                                else
                                {
                                    this.InizializzaSct();
                                    this.EffettuaMovimentoCassetto();
                                }
                                this._sequenzaAttiva = Sequenze.Nessuna;
                                break;

                            case ElencoTastiComando.TslRecuperoCrediti:
                                this.InizializzaSct();
                                this.IniziaRecuperoCrediti();
                                break;

                            case ElencoTastiComando.TslVisObiettivo:
                                this.InizializzaSct();
                                this.SubTotale();
                                break;

                            case ElencoTastiComando.TslMemoria:
                                this.RichiediRapporto();
                                this._sequenzaAttiva = Sequenze.Nessuna;
                                break;

                            case ElencoTastiComando.TslApreCassetto:
                                this.ApriCassetto();
                                this._sequenzaAttiva = Sequenze.Nessuna;
                                break;

                            case ElencoTastiComando.TslStrum:
                                this.StampaPreconto();
                                break;

                            // Discount A maps to ScontoSubTotMinusFlagB and discount B to
                            // ScontoSubTotMinusFlagC. The two maggiorazione keys use the same pair
                            // of enum values.
                            case ElencoTastiComando.Tsl_sconto_A:
                                if (!this._operatore.AttivoInTransazione)
                                {
                                    this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
                                }
                                else
                                {
                                    this.InizializzaSct();
                                    this.ScontoManualeAlSubtotale(TipologiaSconto.ScontoSubTotMinusFlagB);
                                }
                                this._sequenzaAttiva = Sequenze.Nessuna;
                                break;

                            case ElencoTastiComando.Tsl_sconto_B:
                                if (!this._operatore.AttivoInTransazione)
                                {
                                    this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
                                }
                                else
                                {
                                    this.InizializzaSct();
                                    this.ScontoManualeAlSubtotale(TipologiaSconto.ScontoSubTotMinusFlagC);
                                }
                                this._sequenzaAttiva = Sequenze.Nessuna;
                                break;

                            case ElencoTastiComando.Tsl_maggiorazione_A:
                                if (!this._operatore.AttivoInTransazione)
                                {
                                    this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
                                }
                                else
                                {
                                    this.InizializzaSct();
                                    this.MaggiorazioneManualeAlSubtotale(TipologiaSconto.ScontoSubTotMinusFlagB);
                                }
                                this._sequenzaAttiva = Sequenze.Nessuna;
                                break;

                            case ElencoTastiComando.Tsl_maggiorazione_B:
                                if (!this._operatore.AttivoInTransazione)
                                {
                                    this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
                                }
                                else
                                {
                                    this.InizializzaSct();
                                    this.MaggiorazioneManualeAlSubtotale(TipologiaSconto.ScontoSubTotMinusFlagC);
                                }
                                this._sequenzaAttiva = Sequenze.Nessuna;
                                break;

                            case ElencoTastiComando.TslvImpVoceButtonMod:
                                if (!this._operatore.AttivoInTransazione)
                                {
                                    this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
                                }
                                else
                                {
                                    this.ImpostaValoreModificatore();
                                    this._AzzeraImpostazioni = false;
                                }
                                break;

                            case ElencoTastiComando.TslvImpostaModificatore:
                                if (!this._operatore.AttivoInTransazione)
                                {
                                    this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
                                }
                                else
                                {
                                    this.EffettuaModificatore();
                                    this._AzzeraImpostazioni = false;
                                }
                                break;

                            // This key is also allowed during the Errore sequence, so
                            // AzzeraCredito can run and return the sequence to Nessuna from the
                            // error state.
                            case ElencoTastiComando.TslRestitutoSenzaVendita:
                                this.AzzeraCredito();
                                this._sequenzaAttiva = Sequenze.Nessuna;
                                break;

                            case ElencoTastiComando.TslvConvertiRestoTicketInBAAttiva:
                                this._tcfg.ConvertiRestoTicketInBuonoAcquisto = true;
                                this._tcfg.Salva();
                                this.VisualizzaMsg(new string[] { this._messaggi.Messaggio(IDMsg.ConvBuonoAcquistoResiduoAttiva) }, true, false);
                                break;

                            case ElencoTastiComando.TslvConvertiRestoTicketInBADisattiva:
                                this._tcfg.ConvertiRestoTicketInBuonoAcquisto = false;
                                this._tcfg.Salva();
                                this.VisualizzaMsg(new string[] { this._messaggi.Messaggio(IDMsg.ConvBuonoAcquistoResiduoDisattiva) }, true, false);
                                break;

                            case ElencoTastiComando.TslvStampaScontrinoArticoliInEsenzioneAttiva:
                                this._tcfg.StampaScontrinoArticoliInEsenzione = true;
                                this._tcfg.Salva();
                                this.VisualizzaMsg(new string[] { this._messaggi.Messaggio(IDMsg.StampaArticoliInEsenzioneAttiva) }, true, false);
                                break;

                            case ElencoTastiComando.TslvStampaScontrinoArticoliInEsenzioneDisattiva:
                                this._tcfg.StampaScontrinoArticoliInEsenzione = false;
                                this._tcfg.Salva();
                                this.VisualizzaMsg(new string[] { this._messaggi.Messaggio(IDMsg.StampaArticoliInEsenzioneDisattiva) }, true, false);
                                break;

                            case ElencoTastiComando.TslvSospendiScontrinoDopoPrecontoAttiva:
                                this._tcfg.SospendiScontrinoDopoPreconto = true;
                                this._tcfg.Salva();
                                this.VisualizzaMsg(new string[] { this._messaggi.Messaggio(IDMsg.SospendiScontrinoAttiva) }, true, false);
                                break;

                            case ElencoTastiComando.TslvSospendiScontrinoDopoPrecontoDisattiva:
                                this._tcfg.SospendiScontrinoDopoPreconto = false;
                                this._tcfg.Salva();
                                this.VisualizzaMsg(new string[] { this._messaggi.Messaggio(IDMsg.SospendiScontrinoDisattiva) }, true, false);
                                break;

                            case ElencoTastiComando.TslDividiConto:
                                this.InizializzaSct();
                                this.GestisciDivisioneConto();
                                break;

                            case ElencoTastiComando.TslForzaLogout:
                                this.InizializzaSct();
                                this.ForzaLogOut();
                                break;

                            case ElencoTastiComando.TslConto:
                                this.InizializzaSct();
                                this.ContoAllaRomana();
                                break;

                            // Only sets a flag for later use. It neither initialises the receipt
                            // nor changes the sequence.
                            case ElencoTastiComando.TslvInviaNuoviArticoliAlCentroDiProduzione:
                                this._InviaNuoviArticoliACentroDiProduzione = true;
                                break;

                            case ElencoTastiComando.TslPlu:
                                if (!this._operatore.AttivoInTransazione)
                                {
                                    this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
                                }
                                else
                                {
                                    this.InizializzaSct();
                                    this.VariantePlu();
                                }
                                this._sequenzaAttiva = Sequenze.Nessuna;
                                break;
                        }
                    }
                }
                // Runs after every key that reaches the gate, including refused ones. It clears
                // the pending values only when no handler set _AzzeraImpostazioni to false.
                this.AzzeraImpostazioni();
            }
            if (this._codaTasti.Count > 0)
            {
                // In Nessuna, CashIN, CashOUT and Recupero_crediti the queued digits are shown as
                // a plain number entry. Every other sequence shows them through
                // VisualizzaTastiSequenza.
                if (((this._sequenzaAttiva == Sequenze.Nessuna) || (this._sequenzaAttiva == Sequenze.CashIN)) || ((this._sequenzaAttiva == Sequenze.CashOUT) || (this._sequenzaAttiva == Sequenze.Recupero_crediti)))
                {
                    this.VisualizzaTastiSuDisplay(this._codaTasti.ToArray());
                }
                else
                {
                    this.VisualizzaTastiSequenza(this._codaTasti.ToArray());
                }
            }
        }

        /// <summary>
        /// The operator's Attivo must be true, and null counts as not active. The portion file must
        /// exist, and the current receipt file must read with result 0, before the divided bill is
        /// recalled. The first two failures show the generic error. A read failure is only logged,
        /// with its error text after the fixed prefix, and nothing appears on the display.
        /// </summary>
        private void GestisciDivisioneConto()
        {
            if (!(this._operatore.Attivo.HasValue && this._operatore.Attivo.GetValueOrDefault()))
            {
                this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
            }
            else if (!File.Exists(CommonElements.FilePorzioneConto))
            {
                this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
            }
            else
            {
                string errore = string.Empty;
                Scontrino sct = new Scontrino();
                if (Scontrino.LeggiFileScontrin(ref sct, ref errore) == 0)
                {
                    this.RichiamaScontrinoDivisoneConto();
                }
                else
                {
                    errore = "Errore nella lettura del file ScontrinCorrente.dat.\r\n" + errore;
                    CommonElements.LogErrori(errore);
                }
            }
        }

        /// <summary>
        /// Appends one digit key to _codaTasti for each character 0-9 in the input and ignores
        /// everything else. For example, "A12-3\r\n" queues 1, 2, 3. The queue is not emptied
        /// first, so digits already typed on the keyboard come before the scanned ones.
        /// </summary>
        private void PopolaCodaTasti(string dati)
        {
            foreach (char carattere in dati.ToCharArray())
            {
                switch (carattere)
                {
                    case '0':
                        this._codaTasti.Enqueue(ElencoTastiComando.TslCifra_0);
                        break;

                    case '1':
                        this._codaTasti.Enqueue(ElencoTastiComando.TslCifra_1);
                        break;

                    case '2':
                        this._codaTasti.Enqueue(ElencoTastiComando.TslCifra_2);
                        break;

                    case '3':
                        this._codaTasti.Enqueue(ElencoTastiComando.TslCifra_3);
                        break;

                    case '4':
                        this._codaTasti.Enqueue(ElencoTastiComando.TslCifra_4);
                        break;

                    case '5':
                        this._codaTasti.Enqueue(ElencoTastiComando.TslCifra_5);
                        break;

                    case '6':
                        this._codaTasti.Enqueue(ElencoTastiComando.TslCifra_6);
                        break;

                    case '7':
                        this._codaTasti.Enqueue(ElencoTastiComando.TslCifra_7);
                        break;

                    case '8':
                        this._codaTasti.Enqueue(ElencoTastiComando.TslCifra_8);
                        break;

                    case '9':
                        this._codaTasti.Enqueue(ElencoTastiComando.TslCifra_9);
                        break;
                }
            }
        }

        /// <summary>
        /// The card digits are queued before the operator check. On the error path they therefore
        /// stay in _codaTasti, and RiceviTasti can show them later.
        /// </summary>
        private void UtilizzoCartaPrepagata(string dati)
        {
            this.PopolaCodaTasti(dati);
            if (!this._operatore.AttivoInTransazione)
            {
                this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
            }
            else
            {
                this.InizializzaSct();
                this.EffettuaPagamentoConCartaPrepagata(dati);
            }
        }

        /// <summary>
        /// IdentificaBarcode returns a Type that classifies the code, and licence support for
        /// prepaid cards is passed in. An operator code logs that operator in. A prepaid code has
        /// its prefix removed and is handed to the card path. Any other code has its digits queued,
        /// but only an article code leads to a sale.
        /// </summary>
        private void UtilizzoScannerVendita(string dati)
        {
            Type tipoBarcode = this._db.IdentificaBarcode(dati, this.licenza.GestioneCartePrepagate);
            if (tipoBarcode == typeof(Operatori))
            {
                this.InizializzaSct();
                // Operator barcodes skip the operator-active check, since they are the way an
                // operator becomes active.
                this.AttivaOperatoreDaBarCode(dati);
            }
            else
            {
                if (tipoBarcode == typeof(vrcorelib.CartePrepagate))
                {
                    this.UtilizzoCartaPrepagata(dati.Replace("PREPAY", string.Empty));
                    return;
                }
                // For codes classified as neither operator, prepaid card nor article, the digits
                // stay queued and nothing else happens here.
                this.PopolaCodaTasti(dati);
                if (!this._operatore.AttivoInTransazione)
                {
                    this.VisualizzaErrore(IDMsg.ErroreGenerico, true);
                }
                else if (tipoBarcode == typeof(Articoli))
                {
                    this.InizializzaSct();
                    this.Vendi(false, false);
                }
            }
        }

        /// <summary>
        /// Does nothing with the scan unless scanner reception is enabled. Otherwise it tries the
        /// special formats in order: note marker, PREPAY prefix, vlibera prefix, 11- or
        /// 16-character fiscal code, and finally an ordinary sale barcode. Pending values are reset
        /// afterwards, subject to the flag.
        /// </summary>
        private void RiceviDaScanner(string dati)
        {
            if (this._AttivaRicezionedaScanner)
            {
                this._AzzeraImpostazioni = true;
                // Scans are refused in the Errore, CashOUT and CashIN sequences. Unlike keys, no
                // scan type is let through the Errore state.
                if (((this._sequenzaAttiva == Sequenze.Errore) || (this._sequenzaAttiva == Sequenze.CashOUT)) || (this._sequenzaAttiva == Sequenze.CashIN))
                {
                    this.VisualizzaErrore(IDMsg.EMAN_Errore_32_bit, true);
                }
                else if (dati.Contains("*[NSCT]*"))
                {
                    // Everything after the first marker is split into note lines on CRLF, and
                    // empty lines are removed. For example, "x*[NSCT]*A\r\nB\r\n" gives the lines
                    // "A" and "B". Text before the marker is discarded.
                    int startIndex = dati.IndexOf("*[NSCT]*");
                    startIndex += "*[NSCT]*".Length;
                    string[] DatiInput = dati.Substring(startIndex).Split(new string[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
                    this.AggiungiNoteScontrino(DatiInput);
                }
                else if (dati.StartsWith("PREPAY"))
                {
                    // Only a string that starts with PREPAY takes this branch, but Replace removes
                    // every occurrence of the prefix, not just the leading one.
                    this.UtilizzoCartaPrepagata(dati.Replace("PREPAY", string.Empty));
                }
                else if (dati.StartsWith("vlibera"))
                {
                    this.VariantePluLibera(dati.Replace("vlibera", string.Empty));
                }
                else
                {
                    // CRLF is removed only for the length and fiscal checks. The original string,
                    // CRLF included, is what goes to UtilizzoScannerVendita. For example, a
                    // 13-digit barcode followed by CRLF is 15 characters long, becomes 13 and
                    // skips the fiscal check.
                    string codice = dati.Replace("\r\n", string.Empty);
                    bool richiamaUtilizzoScannerVendita = true;
                    // Only codes of 11 or 16 characters are checked as Italian fiscal
                    // identifiers. Any other length, or a code of either length that DeterminaTipo
                    // does not classify as a person or a company, falls through to the normal
                    // barcode sale path.
                    if ((codice.Length == 11) || (codice.Length == 16))
                    {
                        switch (VerificaDatiFiscali.DeterminaTipo(codice, "IT"))
                        {
                            case VerificaDatiFiscali.Tipo.PersonaFisica:
                                richiamaUtilizzoScannerVendita = false;
                                this.InizializzaSct();
                                this.AttivaCodiceFiscaleCliente(false, codice);
                                break;

                            case VerificaDatiFiscali.Tipo.PersonaGiuridica:
                                richiamaUtilizzoScannerVendita = false;
                                this.InizializzaSct();
                                this.AttivaPartitaIvaCliente(codice, "IT");
                                break;
                        }
                    }
                    // Reached when the length does not match, or when DeterminaTipo gives a result
                    // other than the two handled cases, so such a code is treated as an ordinary
                    // barcode.
                    if (richiamaUtilizzoScannerVendita)
                    {
                        this.UtilizzoScannerVendita(dati);
                    }
                }
                this.AzzeraImpostazioni();
            }
            else if (this._sf.Input.Scanner.GetType() == typeof(VisualRetail.DriverPeriferiche.Scanner.ScannerSeriale))
            {
                TouchScreen.InviaAlTouch(EnumTipo.ScannerSeriale, 2, Encoding.ASCII.GetBytes(dati));
            }
        }

        /// <summary>
        /// Reads the fiscal printer date once and compares it with the periodic-verification expiry
        /// date. If the date is past expiry, the number of days overdue becomes a delay in seconds.
        /// If fewer than 10 days remain, a warning dialog is shown. Exceptions are caught, so a
        /// failure here never stops InizializzaSct.
        /// </summary>
        private void VerificaDataControllo()
        {
            try
            {
                if (!this._DatFPULetta)
                {
                    DateTime ddt = DateTime.Today;
                    string errore = string.Empty;
                    int esito = this._sf.Output.driverFPU.LeggiDataOra(ref ddt, ref errore);
                    if (esito == 0)
                    {
                        // The time of day is dropped so the date differences below count whole
                        // days only.
                        this._dtfp = new DateTime(ddt.Year, ddt.Month, ddt.Day);
                        dativerificaperiodica vp = new dativerificaperiodica();
                        VerificaPeriodica.ERRORCODE esitoVP = VerificaPeriodica.LeggiParametri(ref vp, ref errore);
                        // Results other than nessunErrore and -99 are logged, but the expiry check
                        // below still runs with whatever vp holds after the call.
                        if (!((esitoVP == VerificaPeriodica.ERRORCODE.nessunErrore) || (((int)esitoVP) == -99)))
                        {
                            CommonElements.LogErrori("Errore caricamento verifica periodica." + errore);
                        }
                        // With the printer date two days after expiry, ts.Days is 2, and
                        // DelaySoftwareScaduto sleeps 2 seconds on every later call that reads the
                        // same _SecondiDELAY.
                        if (this._dtfp.CompareTo(vp.DataScadenza) > 0)
                        {
                            TimeSpan ts = this._dtfp.Subtract(vp.DataScadenza);
                            this._SecondiDELAY = ts.Days;
                            this.DelaySoftwareScaduto(true);
                        }
                        else
                        {
                            TimeSpan tsgg = vp.DataScadenza.Subtract(this._dtfp);
                            // With 3 days left, the dialog text ends in ": 03" because of the "00"
                            // format. Exactly on the expiry day, 0 days remain and the warning is
                            // shown.
                            if (tsgg.Days < 10)
                            {
                                this.VisualizzaMsgDialog(this._messaggi.Messaggio(IDMsg.VISURESTO), MessageWindowStyle.MwsExclamation, this._messaggi.Messaggio(IDMsg.Giorni_) + ": " + tsgg.Days.ToString("00"));
                            }
                        }
                        // Set only after a successful date read. When LeggiDataOra fails, the
                        // check is tried again on the next InizializzaSct.
                        this._DatFPULetta = true;
                    }
                }
            }
            catch (Exception ex)
            {
                ex.ToString();
            }
        }

        /// <summary>
        /// Packs title, style and message into one pipe-separated ASCII string, in the form
        /// title|n|message where n is the style as an integer, and sends it to the touch screen as
        /// command 6. A pipe inside the title or the message would add extra fields.
        /// </summary>
        private void VisualizzaMsgDialog(string Titolo, MessageWindowStyle mws, string msg)
        {
            string dati = Titolo + "|" + ((int)mws).ToString() + "|" + msg;
            TouchScreen.InviaAlTouch(EnumTipo.ScannerSeriale, 6, Encoding.ASCII.GetBytes(dati));
        }

        /// <summary>
        /// Sends the fixed text APRI to the touch screen as command 7.
        /// </summary>
        private void VisualizzaLoginScreen()
        {
            TouchScreen.InviaAlTouch(EnumTipo.ScannerSeriale, 7, Encoding.ASCII.GetBytes("APRI"));
        }

        /// <summary>
        /// Blocks the calling thread for _SecondiDELAY seconds, so key and scan handling stops
        /// meanwhile. A zero or negative value does nothing. The dialog is optional, but the
        /// on-screen message always appears when there is a delay.
        /// </summary>
        private void DelaySoftwareScaduto(bool VisualizzaDialogBOX)
        {
            if (this._SecondiDELAY > 0)
            {
                if (VisualizzaDialogBOX)
                {
                    this.VisualizzaMsgDialog(this._messaggi.Messaggio(IDMsg.VISURESTO), MessageWindowStyle.MwsCritical, this._messaggi.Messaggio(IDMsg.VISURESTO) + "!!!");
                }
                this.VisualizzaMsg(new string[] { this._messaggi.Messaggio(IDMsg.VISURESTO) }, true, false);
                Thread.Sleep(this._SecondiDELAY * 1000);
            }
        }

        /// <summary>
        /// Runs the control-date check on every call. The receipt reset (delete the active-table
        /// file, Init the receipt, clear the last EAN) happens only while _NeedInit is true, and
        /// clearing the flag limits it to once per request.
        /// </summary>
        private void InizializzaSct()
        {
            this.VerificaDataControllo();
            if (this._NeedInit)
            {
                elementiGestioneTavoli.CancellaFileTavoloAttivo();
                this._IA.Scontrino.Init();
                this._NeedInit = false;
                this._UltimoEAN = string.Empty;
            }
        }

        /// <summary>
        /// Resets the pending quantity, price, discount percentage and modifier to zero and clears
        /// the price-list sale flag. It does nothing when a handler has set _AzzeraImpostazioni to
        /// false.
        /// </summary>
        private void AzzeraImpostazioni()
        {
            if (this._AzzeraImpostazioni)
            {
                this._qtaImpostata = 0M;
                this._PrezzoImpostato = 0M;
                this._VenditaDaListino = false;
                this._PercScontoImpostata = 0M;
                this._ModificatoreImpostato = 0M;
            }
        }

        /// <summary>
        /// Returns the transaction type of the last HeaderSct element in the receipt, or Vendita
        /// when there is none. The exact-type comparison skips any element whose runtime type is a
        /// subclass of HeaderSct.
        /// </summary>
        private TipoTransazione TipoSct()
        {
            TipoTransazione tipo = TipoTransazione.Vendita;
            List<HeaderSct> intestazioni = (from valore in this._IA.Scontrino.ElementiScontrino
                                  where (valore.GetType() == typeof(HeaderSct))
                                  select ((HeaderSct)valore)).ToList<HeaderSct>();
            foreach (HeaderSct h in intestazioni)
            {
                tipo = h.TipologiaTransazione;
            }
            return tipo;
        }
    }
}
