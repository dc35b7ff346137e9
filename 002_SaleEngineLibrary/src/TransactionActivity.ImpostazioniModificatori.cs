/*
 * Runs keypad-driven operations on the current receipt: prepaid card payments, quantity, price,
 * percentage and modifier entry, discounts and surcharges, cash drawer movements, operator sign-in
 * by barcode, and printed sales reports. The entry methods read the digits keyed so far through
 * ElaboraSequenzaNumerica and check them. The operations then build a receipt item, pass it to
 * _IA.OperazioneFIscale, and refresh the display with VisualizzaOutput, or show the error through
 * VisualizzaErrore. Quantity, price and modifier values are kept in shared fields (_qtaImpostata,
 * _PrezzoImpostato, _ModificatoreImpostato), and later operations here read them, so the value has
 * to be keyed before the operation that uses it. _sequenzaAttiva records the sequence in progress;
 * Correzione turns discounts and surcharges into correction operations. The report methods return
 * 0 on success, or an error code together with a message.
 */
namespace SaleEngineLibrary
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using StruttureDati;
    using vrcorelib;
    using vrdbInterface;
    using CommonLibrary;
    using System.Text;
    using VisualRetail.DriverPeriferiche.Tastiere;

    public partial class TransactionActivity
    {
        /// <summary>
        /// Pays part of the receipt with a prepaid card. A card with linked articles pays the
        /// amounts worked out for those articles. A card without linked articles pays its balance,
        /// capped at what is still to be paid. The card is then added to the receipt as an item.
        /// </summary>
        private void EffettuaPagamentoConCartaPrepagata(string codcarta)
        {
            IDMsg idmsg;
            string codice = string.Empty;
            // The code comes from the keyed digits unless codcarta is given. The status of this
            // read is kept either way, so a failed read still stops the payment even when codcarta
            // supplies the code.
            idmsg = this.ElaboraSequenzaNumerica(out codice);
            // A codcarta made only of whitespace is ignored and the keyed code is used.
            if (!string.IsNullOrEmpty(codcarta) && !string.IsNullOrWhiteSpace(codcarta))
            {
                codice = codcarta;
            }
            CartePrepagate cartePrepagate = new CartePrepagate();
            Dictionary<string, object[]> linkPerQta = new Dictionary<string, object[]>();
            Dictionary<string, object[]> linkPerValore = new Dictionary<string, object[]>();
            // Quantity and price are cleared before the card is checked. _PrezzoImpostato is then
            // reused as the payment amount, so any price keyed earlier is discarded even if the
            // card is rejected.
            this._qtaImpostata = 0m;
            this._PrezzoImpostato = 0m;
            if (codice == string.Empty)
            {
                idmsg = IDMsg.OperazioneNonConsentita;
            }
            // A card whose code already appears on a prepaid card item of this receipt is refused,
            // so one card cannot pay the same receipt twice.
            if (idmsg == IDMsg.OK && this._IA.Scontrino.ElementiScontrino.Where((ItemSct p) => p.GetType() == typeof(CartaPrepagataSct)).Where((ItemSct i) => ((CartaPrepagataSct)i).CodiceCarta == codice).Count<ItemSct>() > 0)
            {
                idmsg = IDMsg.CartaPrepagataGiaUtilizzata;
            }
            if (idmsg == IDMsg.OK)
            {
                // The read reports its outcome through idmsg; cartePrepagate is filled only for
                // use in the branches that follow on OK.
                this._db.LeggiCartaPrepagata(codice, ref cartePrepagate, ref idmsg);
                if (idmsg == IDMsg.OK)
                {
                    List<string> articoliCollegati = (from s in cartePrepagate.LinkCartePrepagate_Articoli
                                         select s.CodiceArticolo).ToList<string>();
                    // When articles are linked, the card's credit is the sum of the per-article
                    // residuals and not Saldo. When no articles are linked, Saldo alone decides.
                    if (articoliCollegati.Count > 0)
                    {
                        if ((from s in cartePrepagate.LinkCartePrepagate_Articoli
                             select (decimal)s.Residuo).Sum() <= 0m)
                        {
                            idmsg = IDMsg.CartaPrepagataSenzaCredito;
                        }
                        else if (this._IA.Scontrino.Articoli != null)
                        {
                            // Element 0 of every entry in both link dictionaries is summed as the
                            // amount to pay. When the receipt has no articles, the amount stays 0
                            // and is refused further down as nothing to pay.
                            linkPerQta = this.CPLinkQtaArt(articoliCollegati, cartePrepagate);
                            linkPerValore = this.CPLinkValArt(articoliCollegati, cartePrepagate);
                            this._PrezzoImpostato = 0m;
                            this._PrezzoImpostato += (from l in linkPerQta.Values
                                                      select (decimal)l[0]).Sum();
                            this._PrezzoImpostato += (from l in linkPerValore.Values
                                                      select (decimal)l[0]).Sum();
                        }
                    }
                    else if (cartePrepagate.Saldo <= 0m)
                    {
                        idmsg = IDMsg.CartaPrepagataSenzaCredito;
                    }
                    else
                    {
                        // Pays the smaller of balance and remainder: a balance of 50.00 against
                        // 32.40 still due pays 32.40, and a balance of 20.00 pays 20.00.
                        this._PrezzoImpostato = ((cartePrepagate.Saldo >= this._IA.Scontrino.RimanenzaDaPagare) ? this._IA.Scontrino.RimanenzaDaPagare : cartePrepagate.Saldo);
                    }
                    if (idmsg == IDMsg.OK)
                    {
                        // A zero amount can come from linked articles not present on the receipt,
                        // or from a receipt with nothing left to pay.
                        if (this._PrezzoImpostato == 0m)
                        {
                            idmsg = IDMsg.NessunImportoDaPagareConCarta;
                        }
                        else
                        {
                            PagamentoSct pagamentoSct = new PagamentoSct
                            {
                                CodicePagamento = "PREPAY",
                                DescrizionePagamento = "CARTA PREPAGATA",
                                AmmontarePagamento = this._PrezzoImpostato,
                                TipoPagamento = TipologiaPagamento.PrePay
                            };
                            // The payment goes to the fiscal layer first. The card item is added
                            // afterwards only if that call succeeded; a failure surfaces through
                            // idmsg at the end.
                            ItemActivity.TipoOperazioneFiscale tipoOperazioneFiscale = this.OperazionePagamento();
                            idmsg = this._IA.OperazioneFIscale(tipoOperazioneFiscale, pagamentoSct);
                            // TipologiaCarta is 0 for a balance card and 1 for a card with linked
                            // articles. The item takes the next progressive number after the
                            // receipt's current one.
                            CartaPrepagataSct cartaPrepagataSct = new CartaPrepagataSct
                            {
                                CodiceCarta = cartePrepagate.Barcode,
                                ImportoPagato = pagamentoSct.AmmontarePagamento,
                                RagSocTitolare = (cartePrepagate.Cognome_Ragsoc + " " + cartePrepagate.Nome).Trim(),
                                TipologiaCarta = ((articoliCollegati.Count == 0) ? 0 : 1),
                                DataOraVendita = DateTime.Now,
                                ProgressivoNelloScontrino = this._IA.Scontrino.ProgressivoSCTAttuale + 1,
                                Validita = FlagValidita.Valido
                            };
                            // Each linked article is stored as "code|1|value0|value1" for
                            // quantity-based links, and as "code|0|…" for value-based links.
                            // The second element must be a decimal, or the cast throws.
                            cartaPrepagataSct.ElencoArticoli.AddRange(linkPerQta.Keys.Select((string item) => string.Concat(new object[]
                            {
                        item,
                        "|1|",
                        linkPerQta[item][0].ToString(),
                        "|",
                        ((decimal)linkPerQta[item][1]).ToString()
                            })).ToList<string>());
                            cartaPrepagataSct.ElencoArticoli.AddRange(linkPerValore.Keys.Select((string item) => string.Concat(new object[]
                            {
                        item,
                        "|0|",
                        linkPerValore[item][0].ToString(),
                        "|",
                        ((decimal)linkPerValore[item][1]).ToString()
                            })).ToList<string>());
                            if (idmsg == IDMsg.OK && !this._IA.Scontrino.ElementiScontrino.Contains(cartaPrepagataSct))
                            {
                                this._IA.Scontrino.AddItemSct(cartaPrepagataSct);
                            }
                            // The display is refreshed even when the fiscal call failed. The
                            // fiscal receipt is printed as soon as the payment leaves it in the
                            // StampaPossibile state.
                            this.VisualizzaOutput();
                            if (this._IA.Scontrino.StatoScontrinoFiscale == StatiScontrino.StampaPossibile)
                            {
                                this.StampaScontrinoFiscale();
                            }
                        }
                    }
                }
            }
            // Every failure path in this method ends here, so an error is shown once, whatever
            // step produced it.
            if (idmsg != IDMsg.OK)
            {
                this.VisualizzaErrore(idmsg, true);
            }
        }

        /// <summary>
        /// Starts a cash-out. It is accepted only when the receipt is in the Fiscalizzato_ECF,
        /// NumeratoPerReso or NumeratoPerAnnullo state; any other state shows "function not
        /// available" and leaves the sequence unchanged.
        /// </summary>
        private void IniziaPrelievo()
        {
            this.Clear(ElencoTastiComando.CommandX);
            if (this._IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.Fiscalizzato_ECF && this._IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.NumeratoPerReso && this._IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.NumeratoPerAnnullo)
            {
                this.VisualizzaErrore(IDMsg.MSG_FUNZIONE_NON_DISPONIBILE, true);
                return;
            }
            // Sends a false flag to the touch screen before the sequence switches to cash-out.
            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(EnumTipo.CRITICO, 3, BitConverter.GetBytes(false));
            this._sequenzaAttiva = Sequenze.CashOUT;
            this.VisualizzaMsg(new string[] { this._messaggi.Messaggio(IDMsg.Uscita_Cassa) }, true, false);
        }

        /// <summary>
        /// Starts a cash-in under the same receipt-state rule as IniziaPrelievo, then prompts for
        /// the entry.
        /// </summary>
        private void IniziaVersamento()
        {
            this.Clear(ElencoTastiComando.CommandX);
            if (this._IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.Fiscalizzato_ECF && this._IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.NumeratoPerReso && this._IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.NumeratoPerAnnullo)
            {
                this.VisualizzaErrore(IDMsg.MSG_FUNZIONE_NON_DISPONIBILE, true);
                return;
            }
            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(EnumTipo.CRITICO, 3, BitConverter.GetBytes(false));
            this._sequenzaAttiva = Sequenze.CashIN;
            this.VisualizzaMsg(new string[] { this._messaggi.Messaggio(IDMsg.Entrata_Cassa) }, true, false);
        }

        /// <summary>
        /// Starts credit recovery under the same receipt-state rule as IniziaPrelievo and
        /// IniziaVersamento.
        /// </summary>
        private void IniziaRecuperoCrediti()
        {
            this.Clear(ElencoTastiComando.CommandX);
            if (this._IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.Fiscalizzato_ECF && this._IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.NumeratoPerReso && this._IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.NumeratoPerAnnullo)
            {
                this.VisualizzaErrore(IDMsg.MSG_FUNZIONE_NON_DISPONIBILE, true);
                return;
            }
            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(EnumTipo.CRITICO, 3, BitConverter.GetBytes(false));
            this._sequenzaAttiva = Sequenze.Recupero_crediti;
            this.VisualizzaMsg(new string[] { this._messaggi.Messaggio(IDMsg.Recupero_credito) }, true, false);
        }

        /// <summary>
        /// Switches to correction mode with no prompt. While it is active, EffettuaModificatore,
        /// ScontoManualeAlSubtotale and MaggiorazioneManualeAlSubtotale send their items as
        /// Correzione operations.
        /// </summary>
        private void AttivaCorrezione()
        {
            this.Clear(ElencoTastiComando.CommandX);
            this._sequenzaAttiva = Sequenze.Correzione;
        }

        /// <summary>
        /// Switches to the return sequence and prompts with the return message followed by a colon.
        /// No receipt-state check is made here.
        /// </summary>
        private void AttivaReso()
        {
            this.Clear(ElencoTastiComando.CommandX);
            this._sequenzaAttiva = Sequenze.Reso;
            this.VisualizzaMsg(new string[] { this._messaggi.Messaggio(IDMsg.Reso) + ":" }, true, false);
        }

        /// <summary>
        /// Stores the keyed quantity for the next operation. ImpostaValoreModificatore,
        /// EffettuaModificatore and EffettuaMovimentoCassetto multiply their values by it when it
        /// is not zero.
        /// </summary>
        private void Moltiplica(bool Visualizza)
        {
            string quantita = string.Empty;
            IDMsg idmsg = this.ElaboraSequenzaNumerica(out quantita);
            if (idmsg == IDMsg.OK)
            {
                // Empty or non-positive input is a format error; for example "3" passes, while "0"
                // is rejected.
                if (quantita == string.Empty || int.Parse(quantita) <= 0)
                {
                    idmsg = IDMsg.Formato_dati_errato;
                }
            }
            if (idmsg != IDMsg.OK)
            {
                this.VisualizzaErrore(idmsg, true);
                return;
            }
            // The quantity is stored as a whole number, for example "3" becomes 3, and it stays
            // set until something here resets it.
            this._qtaImpostata = Convert.ToDecimal(quantita);
            if (Visualizza)
            {
                this.VisualizzaMoltiplicazione();
            }
        }

        /// <summary>
        /// Stores a keyed price for later operations; EffettuaMovimentoCassetto refuses to run
        /// while this price is zero.
        /// </summary>
        private void ImpostaPrezzo(bool AccettaValoreZero, bool Visualizza)
        {
            string prezzo = string.Empty;
            IDMsg idmsg = this.ElaboraSequenzaNumerica(out prezzo);
            if (idmsg == IDMsg.OK)
            {
                if (prezzo == string.Empty || int.Parse(prezzo) <= 0)
                {
                    idmsg = IDMsg.Formato_dati_errato;
                }
            }
            if (idmsg == IDMsg.OK)
            {
                // The digits are read as cents: "1250" becomes 12.50.
                this._PrezzoImpostato = Convert.ToDecimal(prezzo) / 100m;
                if (Visualizza)
                {
                    this.VisualizzaImpostazionePrezzo();
                    return;
                }
            }
            else if (AccettaValoreZero && idmsg == IDMsg.Formato_dati_errato)
            {
                // With AccettaValoreZero, an empty or non-positive entry shows no error and leaves
                // _PrezzoImpostato as it was. Other read failures are still shown.
                idmsg = IDMsg.OK;
            }
            else
            {
                this.VisualizzaErrore(idmsg, true);
            }
        }

        /// <summary>
        /// Only records the flag for later sale handling; nothing else in this method depends on
        /// it.
        /// </summary>
        private void ImpostaFlagVenditaDaListino(bool VendutoDaListino)
        {
            this._VenditaDaListino = VendutoDaListino;
        }

        /// <summary>
        /// Stores a keyed discount rate; it is only displayed here and not applied.
        /// </summary>
        private void ImpostaPercSconto(bool Visualizza)
        {
            string percentuale = string.Empty;
            IDMsg idmsg = this.ElaboraSequenzaNumerica(out percentuale);
            if (idmsg == IDMsg.OK)
            {
                if (percentuale == string.Empty || int.Parse(percentuale) <= 0)
                {
                    idmsg = IDMsg.Formato_dati_errato;
                }
            }
            if (idmsg == IDMsg.OK)
            {
                // Digits are divided by 100, then raised back when the result is below 1. Both
                // "1000" (10.00) and "10" (0.10 becomes 10) give 10%, while "150" gives 1.50%.
                this._PercScontoImpostata = Convert.ToDecimal(percentuale) / 100m;
                if (this._PercScontoImpostata < 1m)
                {
                    this._PercScontoImpostata *= 100m;
                }
                if (Visualizza)
                {
                    this.VisualizzaImpostazioneScontoPerc();
                    return;
                }
            }
            else
            {
                this.VisualizzaErrore(idmsg, true);
            }
        }

        /// <summary>
        /// Stores the operator's modifier value, scaled by any quantity set, for
        /// EffettuaModificatore. No confirmation is displayed.
        /// </summary>
        private void ImpostaValoreModificatore()
        {
            string valore = string.Empty;
            IDMsg idmsg = this.ElaboraSequenzaNumerica(out valore);
            if (idmsg == IDMsg.OK)
            {
                if (valore == string.Empty || int.Parse(valore) <= 0)
                {
                    idmsg = IDMsg.Formato_dati_errato;
                }
            }
            if (idmsg == IDMsg.OK)
            {
                this._ModificatoreImpostato = Convert.ToDecimal(valore) / 100m;
                // With "250" keyed and a quantity of 3, the value is 2.50 × 3 = 7.50.
                if (this._qtaImpostata != 0m)
                {
                    this._ModificatoreImpostato *= this._qtaImpostata;
                    return;
                }
            }
            else
            {
                this.VisualizzaErrore(idmsg, true);
            }
        }

        /// <summary>
        /// Applies the modifier whose code was keyed. It computes an amount from the modifier's
        /// type and sign, then posts it as a discount or a surcharge item.
        /// </summary>
        private void EffettuaModificatore()
        {
            string codiceModificatore = string.Empty;
            IDMsg idmsg = this.ElaboraSequenzaNumerica(out codiceModificatore);
            Modificatori modificatori = new Modificatori();
            if (codiceModificatore == string.Empty)
            {
                idmsg = IDMsg.OperazioneNonConsentita;
            }
            else
            {
                // The read fills modificatori and reports through idmsg; the checks below run
                // whatever the outcome of the read.
                this._db.LeggiModificatore(codiceModificatore, ref modificatori, ref idmsg);
                // This is rejected only when neither a default value nor an operator value exists.
                // The zero check below also catches a value that is still zero after the later
                // scaling.
                if (modificatori.ValorePredefinito == 0m && this._ModificatoreImpostato == 0m)
                {
                    idmsg = IDMsg.MSG_SCONTRINO_FORCE_PRC;
                }
                // A default value on the modifier replaces whatever the operator keyed, and only
                // the quantity is applied to it.
                if (modificatori.ValorePredefinito != 0m)
                {
                    this._ModificatoreImpostato = modificatori.ValorePredefinito;
                    if (this._qtaImpostata != 0m)
                    {
                        this._ModificatoreImpostato *= this._qtaImpostata;
                    }
                }
                else if (this._ModificatoreImpostato < 1m && CommonElements.TipoScontoInPercentuale((TipologiaSconto)modificatori.Tipologia))
                {
                    // This only applies to operator values: a percentage keyed as 0.10 becomes 10,
                    // matching the scaling in ImpostaPercSconto.
                    this._ModificatoreImpostato *= 100m;
                }
                if (this._ModificatoreImpostato == 0m)
                {
                    idmsg = IDMsg.Formato_dati_errato;
                }
            }
            if (idmsg == IDMsg.OK)
            {
                // A correction sequence turns the modifier into a correction instead of a positive
                // operation.
                ItemActivity.TipoOperazioneFiscale tipoOperazioneFiscale = ItemActivity.TipoOperazioneFiscale.OperazionePositiva;
                if (this._sequenzaAttiva == Sequenze.Correzione)
                {
                    tipoOperazioneFiscale = ItemActivity.TipoOperazioneFiscale.Correzione;
                }
                ItemSct itemSct = new ItemSct();
                decimal importo = 0m;
                switch ((TipologiaSconto)modificatori.Tipologia)
                {
                    case TipologiaSconto.Sconto_a_percentuale:
                        // The percentage is applied to the fiscal subtotal and cut to whole cents:
                        // 10% of 37.45 gives 374.5 hundredths, truncated to 374, so the amount is
                        // 3.74.
                        importo = Math.Truncate(this._IA.Scontrino.SubTotaleFiscale / 100m * this._ModificatoreImpostato * 100m) / 100m;
                        break;
                    case (TipologiaSconto)2:
                    case (TipologiaSconto)4:
                        // Types 2 and 4 act on the last article of the receipt. They fail when
                        // there is no article, when the article is VAT-exempt, or when its final
                        // price is zero.
                        if (this._IA.Scontrino.Articoli == null || this._IA.Scontrino.Articoli.Length == 0)
                        {
                            idmsg = IDMsg.NessunArticoloNelloScontrino;
                        }
                        else
                        {
                            ArticoloSct articoloSct = this._IA.Scontrino.Articoli.Last<ArticoloSct>();
                            if (CommonElements.EsenzioneIVA(articoloSct.AliquotaIva))
                            {
                                idmsg = IDMsg.ArticoloEsenteIva;
                            }
                            else if (articoloSct.PrezzoFinale == 0m)
                            {
                                idmsg = IDMsg.ValoreModificatoreNonValido;
                            }
                            else if (modificatori.Tipologia == 2)
                            {
                                // Type 2 applies the value as a percentage of the last article's
                                // final price, truncated to cents as in the subtotal case.
                                importo = Math.Truncate(articoloSct.PrezzoFinale / 100m * this._ModificatoreImpostato * 100m) / 100m;
                            }
                            else if (this._ModificatoreImpostato > articoloSct.PrezzoFinale && modificatori.Segno == "-")
                            {
                                // Type 4 uses the value itself as the amount. A discount larger
                                // than the article's price is refused, while a surcharge of any
                                // size is accepted.
                                idmsg = IDMsg.ValoreModificatoreNonValido;
                            }
                            else
                            {
                                importo = this._ModificatoreImpostato;
                            }
                        }
                        break;
                    case TipologiaSconto.Sconto_a_importo:
                        if (modificatori.Segno == "-")
                        {
                            // A discount by amount cannot exceed the fiscal subtotal; a surcharge
                            // by amount has no upper limit here.
                            if (this._ModificatoreImpostato > this._IA.Scontrino.SubTotaleFiscale)
                            {
                                idmsg = IDMsg.ValoreModificatoreNonValido;
                            }
                            else
                            {
                                importo = this._ModificatoreImpostato;
                            }
                        }
                        else
                        {
                            importo = this._ModificatoreImpostato;
                        }
                        break;
                }
                if (idmsg == IDMsg.OK)
                {
                    // A "-" sign, after trimming, builds a discount item; any other sign builds a
                    // surcharge item with the same code, type, description and amount.
                    if (modificatori.Segno.Trim().CompareTo("-") == 0)
                    {
                        itemSct = new ScontoSct
                        {
                            CodiceSconto = modificatori.Codice,
                            DataOraVendita = DateTime.Now,
                            NumeroScatti = 1,
                            TipoSconto = (TipologiaSconto)modificatori.Tipologia,
                            DescrizioneSconto = modificatori.Descrizione,
                            TotaleSconto = importo
                        };
                    }
                    else
                    {
                        itemSct = new MaggiorazioneSct
                        {
                            CodiceMaggiorazione = modificatori.Codice,
                            DataOraVendita = DateTime.Now,
                            NumeroScatti = 1,
                            TipoMaggiorazione = (TipologiaSconto)modificatori.Tipologia,
                            DescrizioneMaggiorazione = modificatori.Descrizione,
                            TotaleMaggiorazione = importo
                        };
                    }
                    // The fiscal layer's answer becomes the final status, so a refused item is
                    // reported by the error check at the end.
                    idmsg = this._IA.OperazioneFIscale(tipoOperazioneFiscale, itemSct);
                    this.VisualizzaOutput();
                }
            }
            if (idmsg != IDMsg.OK)
            {
                this.VisualizzaErrore(idmsg, true);
            }
        }

        /// <summary>
        /// Applies a discount keyed by the operator to the subtotal, either as a percentage or as
        /// an amount. Any other type is refused.
        /// </summary>
        private void ScontoManualeAlSubtotale(TipologiaSconto tipo)
        {
            string valore = string.Empty;
            IDMsg idmsg = this.ElaboraSequenzaNumerica(out valore);
            // The checks run in this order and each overrides the status from the keypad read:
            // unsupported type first, then a percentage with nothing left to pay, then empty
            // input.
            if (tipo != TipologiaSconto.Sconto_a_importo && tipo != TipologiaSconto.Sconto_a_percentuale)
            {
                idmsg = IDMsg.MSG_FUNZIONE_NON_DISPONIBILE;
            }
            else if (tipo == TipologiaSconto.Sconto_a_percentuale && this._IA.Scontrino.RimanenzaDaPagare <= 0m)
            {
                idmsg = IDMsg.OperazioneNonConsentita;
            }
            else if (valore == string.Empty)
            {
                idmsg = IDMsg.MSG_SCONTRINO_FORCE_PRC;
            }
            if (idmsg == IDMsg.OK)
            {
                // Every manual subtotal discount carries the same fixed code, whatever its type or
                // amount.
                ScontoSct scontoSct = new ScontoSct
                {
                    CodiceSconto = "MODIFICATORESUBTOT",
                    DataOraVendita = DateTime.Now,
                    NumeroScatti = 1,
                    TipoSconto = tipo
                };
                decimal importo = 0m;
                // 40 is only the starting capacity; the description can grow longer.
                StringBuilder stringBuilder = new StringBuilder(string.Empty, 40);
                if (tipo != TipologiaSconto.Sconto_a_importo)
                {
                    if (tipo == TipologiaSconto.Sconto_a_percentuale)
                    {
                        // Scaled as in ImpostaPercSconto: "1000" and "10" both give 10, and the
                        // label then reads as the discount message followed by ": 10%".
                        importo = Convert.ToDecimal(valore) / 100m;
                        if (importo < 1m)
                        {
                            importo *= 100m;
                        }
                        stringBuilder.Append(this._messaggi.Messaggio(IDMsg.Sconto) + ": " + importo.ToString() + "%");
                        // The rate becomes the amount, truncated to cents: 10% of 80.00 gives
                        // 8.00, and 10% of 37.45 gives 3.74.
                        importo = Math.Truncate(this._IA.Scontrino.SubTotaleFiscale / 100m * importo * 100m) / 100m;
                    }
                }
                else
                {
                    // For an amount, the digits are cents ("1250" is 12.50). The description is
                    // just the discount message with no value.
                    importo = Convert.ToDecimal(valore) / 100m;
                    stringBuilder.Append(this._messaggi.Messaggio(IDMsg.Sconto));
                }
                scontoSct.DescrizioneSconto = stringBuilder.ToString();
                scontoSct.TotaleSconto = importo;
                ItemActivity.TipoOperazioneFiscale tipoOperazioneFiscale = ItemActivity.TipoOperazioneFiscale.OperazionePositiva;
                if (this._sequenzaAttiva == Sequenze.Correzione)
                {
                    tipoOperazioneFiscale = ItemActivity.TipoOperazioneFiscale.Correzione;
                }
                idmsg = this._IA.OperazioneFIscale(tipoOperazioneFiscale, scontoSct);
                this.VisualizzaOutput();
            }
            if (idmsg != IDMsg.OK)
            {
                this.VisualizzaErrore(idmsg, true);
            }
        }

        /// <summary>
        /// Mirrors ScontoManualeAlSubtotale, with the same checks, scaling and truncation, but it
        /// builds a surcharge item under the same fixed code.
        /// </summary>
        private void MaggiorazioneManualeAlSubtotale(TipologiaSconto tipo)
        {
            string valore = string.Empty;
            IDMsg idmsg = this.ElaboraSequenzaNumerica(out valore);
            // The surcharge follows the same rule as the discount: a percentage needs something
            // still to pay, and an amount does not.
            if (tipo != TipologiaSconto.Sconto_a_importo && tipo != TipologiaSconto.Sconto_a_percentuale)
            {
                idmsg = IDMsg.MSG_FUNZIONE_NON_DISPONIBILE;
            }
            else if (tipo == TipologiaSconto.Sconto_a_percentuale && this._IA.Scontrino.RimanenzaDaPagare <= 0m)
            {
                idmsg = IDMsg.OperazioneNonConsentita;
            }
            else if (valore == string.Empty)
            {
                idmsg = IDMsg.MSG_SCONTRINO_FORCE_PRC;
            }
            if (idmsg == IDMsg.OK)
            {
                MaggiorazioneSct maggiorazioneSct = new MaggiorazioneSct
                {
                    CodiceMaggiorazione = "MODIFICATORESUBTOT",
                    DataOraVendita = DateTime.Now,
                    NumeroScatti = 1,
                    TipoMaggiorazione = tipo
                };
                decimal importo = 0m;
                StringBuilder stringBuilder = new StringBuilder(string.Empty, 40);
                if (tipo != TipologiaSconto.Sconto_a_importo)
                {
                    if (tipo == TipologiaSconto.Sconto_a_percentuale)
                    {
                        importo = Convert.ToDecimal(valore) / 100m;
                        if (importo < 1m)
                        {
                            importo *= 100m;
                        }
                        stringBuilder.Append(this._messaggi.Messaggio(IDMsg.Maggiorazione) + ": " + importo.ToString() + "%");
                        // This uses the same two-step scaling and truncation as the manual
                        // subtotal discount. The label text is built before importo is overwritten, so
                        // the printed percentage is the rate and not the amount.
                        importo = Math.Truncate(this._IA.Scontrino.SubTotaleFiscale / 100m * importo * 100m) / 100m;
                    }
                }
                else
                {
                    importo = Convert.ToDecimal(valore) / 100m;
                    stringBuilder.Append(this._messaggi.Messaggio(IDMsg.Maggiorazione));
                }
                maggiorazioneSct.DescrizioneMaggiorazione = stringBuilder.ToString();
                maggiorazioneSct.TotaleMaggiorazione = importo;
                ItemActivity.TipoOperazioneFiscale tipoOperazioneFiscale = ItemActivity.TipoOperazioneFiscale.OperazionePositiva;
                if (this._sequenzaAttiva == Sequenze.Correzione)
                {
                    tipoOperazioneFiscale = ItemActivity.TipoOperazioneFiscale.Correzione;
                }
                idmsg = this._IA.OperazioneFIscale(tipoOperazioneFiscale, maggiorazioneSct);
                this.VisualizzaOutput();
            }
            if (idmsg != IDMsg.OK)
            {
                this.VisualizzaErrore(idmsg, true);
            }
        }

        /// <summary>
        /// Records a cash drawer movement. It uses the price keyed earlier and a reason code keyed
        /// now, then prints a receipt for cash-in or cash-out movements.
        /// </summary>
        private void EffettuaMovimentoCassetto()
        {
            string codiceCausale = string.Empty;
            IDMsg idmsg = this.ElaboraSequenzaNumerica(out codiceCausale);
            CausaliCassetto causaliCassetto = new CausaliCassetto();
            // The amount must have been keyed first through ImpostaPrezzo; the empty reason code
            // is only checked after that.
            if (this._PrezzoImpostato == 0m)
            {
                idmsg = IDMsg.MSG_SCONTRINO_FORCE_PRC;
            }
            else if (codiceCausale == string.Empty)
            {
                idmsg = IDMsg.OperazioneNonConsentita;
            }
            else
            {
                // The reason code is converted to an integer before the lookup; the lookup reports
                // through idmsg.
                this._db.LeggiCausaleMovimento(Convert.ToInt32(codiceCausale), ref causaliCassetto, ref idmsg);
            }
            if (idmsg == IDMsg.OK)
            {
                // With cents disabled, a value below 1 is read as having been keyed in whole units
                // and is scaled up: 0.05 becomes 5.00. The factor is only 10 when a remaining
                // amount to pay is below 0.09.
                if (this._PrezzoImpostato < 1m && !this._tcfg.CentesimiAttivi)
                {
                    if (this._IA.Scontrino.RimanenzaDaPagare > 0m && this._IA.Scontrino.RimanenzaDaPagare < 0.09m)
                    {
                        this._PrezzoImpostato *= 10m;
                    }
                    else
                    {
                        this._PrezzoImpostato *= 100m;
                    }
                }
                // The quantity multiplies the amount after the cents scaling: 12.50 with a
                // quantity of 2 records 25.00.
                if (this._qtaImpostata != 0m)
                {
                    this._PrezzoImpostato *= this._qtaImpostata;
                }
            }
            if (idmsg == IDMsg.OK)
            {
                // Reason id, tender code, movement type and description all come from the reason
                // record; only the amount comes from the keyed entries.
                MovimentoCassettoSct movimentoCassettoSct = new MovimentoCassettoSct
                {
                    Causale = causaliCassetto.id.ToString(),
                    CodicePagamento = causaliCassetto.CodiceTender,
                    AmmontarePagamento = this._PrezzoImpostato,
                    TipoMCC = (TipologiaMCC)causaliCassetto.TipoCausale,
                    DescrizioneCausale = causaliCassetto.AlfaCausale
                };
                ItemActivity.TipoOperazioneFiscale tipoOperazioneFiscale = this.OperazionePagamento();
                idmsg = this._IA.OperazioneFIscale(tipoOperazioneFiscale, movimentoCassettoSct);
                this.VisualizzaOutput();
                // A receipt is printed only for cash-in and cash-out; other operation kinds print
                // nothing here. A movement refused by the fiscal call prints nothing.
                if (idmsg == IDMsg.OK)
                    switch (tipoOperazioneFiscale)
                    {
                        case ItemActivity.TipoOperazioneFiscale.CashIN:
                            this.StampaVersamento();
                            break;
                        case ItemActivity.TipoOperazioneFiscale.CashOUT:
                            this.StampaPrelievo();
                            break;
                    }
            }
            if (idmsg != IDMsg.OK)
            {
                this.VisualizzaErrore(idmsg, true);
            }
        }

        /// <summary>
        /// Signs an operator in or out by barcode. It is allowed only in the Fiscalizzato_ECF,
        /// NumeratoPerReso or NumeratoPerAnnullo receipt states and only while no sequence is
        /// active.
        /// </summary>
        private void AttivaOperatoreDaBarCode(string CodiceOperatore)
        {
            if (this._IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.NumeratoPerReso && this._IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.Fiscalizzato_ECF && this._IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.NumeratoPerAnnullo)
            {
                this.VisualizzaErrore(IDMsg.OperazioneNonConsentita, true);
                return;
            }
            Operatori operatoreLetto = this._operatore;
            IDMsg idmsg = IDMsg.OK;
            Operatori operatori;
            // Any active sequence, for example a cash-out still open, blocks the operator change.
            if (this._sequenzaAttiva == Sequenze.Nessuna)
            {
                // With no operator active, the barcode signs one in. With one already active, the
                // barcode can only sign that same operator out.
                if (!this._operatore.AttivoInTransazione)
                {
                    if (this._db.LeggiOperatore(CodiceOperatore, ref operatoreLetto, ref idmsg) != InterfacciaDB.RisultatiDB.OK)
                    {
                        // A failed read clears code and password of the current operator, so it no
                        // longer matches any later barcode. This read is judged only by the
                        // returned result; the later one also checks idmsg.
                        this._operatore.Codice = string.Empty;
                        this._operatore.PWD = string.Empty;
                        this.VisualizzaErrore(idmsg, true);
                        return;
                    }
                    // A new object replaces _operatore, copying every permission and marking it
                    // active in the transaction.
                    this._operatore = new OperatoreTransazione
                    {
                        Attivo = operatoreLetto.Attivo,
                        AttivoInTransazione = true,
                        AutorizzaAnnulloSct = operatoreLetto.AutorizzaAnnulloSct,
                        AutorizzaAperturaCassetto = operatoreLetto.AutorizzaAperturaCassetto,
                        AutorizzaCorrezione = operatoreLetto.AutorizzaCorrezione,
                        AutorizzaMaggManuali = operatoreLetto.AutorizzaMaggManuali,
                        AutorizzaPrezziAlternativi = operatoreLetto.AutorizzaPrezziAlternativi,
                        AutorizzaScontiManuali = operatoreLetto.AutorizzaScontiManuali,
                        AutorizzaSospensioneSct = operatoreLetto.AutorizzaSospensioneSct,
                        AutorizzaSupLimitiTender = operatoreLetto.AutorizzaSupLimitiTender,
                        Codice = operatoreLetto.Codice,
                        Descrizione = operatoreLetto.Descrizione,
                        Livello = operatoreLetto.Livello,
                        PWD = operatoreLetto.PWD
                    };
                    this.VisualizzaMsg(new string[]
                    {
                        this._messaggi.Messaggio(IDMsg.Attivoin) + ":",
                        this._operatore.Descrizione
                    }, true, false);
                    return;
                }
                operatori = new Operatori();
                if (this._db.LeggiOperatore(CodiceOperatore, ref operatori, ref idmsg) == InterfacciaDB.RisultatiDB.OK)
                {
                    if (idmsg != IDMsg.OK)
                    {
                        this.VisualizzaErrore(idmsg, true);
                        return;
                    }
                    // Sign-out needs both code and password to match the active operator; another
                    // operator's barcode is refused and the active one stays signed in.
                    if (operatori.Codice == this._operatore.Codice && operatori.PWD == this._operatore.PWD)
                    {
                        this._operatore.AttivoInTransazione = false;
                        this.VisualizzaMsg(new string[]
                        {
                    this._messaggi.Messaggio(IDMsg.TerminatoDa)}, true, false);
                        return;
                    }
                    else
                    {
                        this.VisualizzaErrore(IDMsg.OperazioneNonConsentita, true);
                        return;
                    }
                }
                // Reached only when the database read did not return OK; the status it set is
                // shown.
                this.VisualizzaErrore(idmsg, true);
            }
            else
            {
                this.VisualizzaErrore(IDMsg.MSG_FUNZIONE_NON_DISPONIBILE, true);
            }
        }

        /// <summary>
        /// Prints the article sales report from the receipts loaded by CaricaScontriniDCWORK.
        /// Returns 0 on success, the loader's own non-zero code, or 99999 after an exception.
        /// </summary>
        private int RapportoVenditeArticoli(out string msgErr)
        {
            int esito = 0;
            msgErr = string.Empty;
            try
            {
                StatisticaVendutoArticolo collectedStatistica = new StatisticaVendutoArticolo();
                DataCollection deviceScontriniDCToRead = new DataCollection();
                // Each step runs only if the one before returned 0, so a failed load prints
                // nothing and its message comes back through msgErr.
                esito = CommonElements.CaricaScontriniDCWORK(ref deviceScontriniDCToRead, ref msgErr);
                if (esito == 0)
                {
                    esito = collectedStatistica.CaricaDati(true, deviceScontriniDCToRead, ref msgErr);
                }
                if (esito == 0)
                {
                    this.StampaReportArticoli(collectedStatistica);
                }
            }
            catch (Exception ex)
            {
                // Exceptions do not reach the caller: the full exception text is logged and also
                // returned as the message.
                esito = 99999;
                msgErr = ex.ToString();
                CommonElements.LogErrori(ex.ToString());
            }
            return esito;
        }

        /// <summary>
        /// Same flow as RapportoVenditeArticoli, for department totals.
        /// </summary>
        private int RapportoVenditeReparti(out string msgErr)
        {
            int esito = 0;
            msgErr = string.Empty;
            try
            {
                StatisticaVendutoReparti collectedStatistica = new StatisticaVendutoReparti();
                DataCollection deviceScontriniDCToRead = new DataCollection();
                esito = CommonElements.CaricaScontriniDCWORK(ref deviceScontriniDCToRead, ref msgErr);
                if (esito == 0)
                {
                    esito = collectedStatistica.CaricaDati(true, deviceScontriniDCToRead, ref msgErr);
                }
                if (esito == 0)
                {
                    this.StampaReportReparti(collectedStatistica);
                }
            }
            catch (Exception ex)
            {
                esito = 99999;
                msgErr = ex.ToString();
                CommonElements.LogErrori(ex.ToString());
            }
            return esito;
        }

        /// <summary>
        /// Prints the payments report, adding the remaining credit read from the database. Unlike
        /// the other reports, every failure returns 99999.
        /// </summary>
        private int RapportoPagamenti(out string msgErr)
        {
            int esito = 0;
            msgErr = string.Empty;
            try
            {
                StatisticaPagamenti statisticaPagamenti = new StatisticaPagamenti();
                DataCollection deviceScontriniDCToRead = new DataCollection();
                esito = CommonElements.CaricaScontriniDCWORK(ref deviceScontriniDCToRead, ref msgErr);
                if (esito == 0)
                {
                    esito = statisticaPagamenti.CaricaDati(true, deviceScontriniDCToRead, ref msgErr);
                }
                if (esito == 0)
                {
                    decimal creditoResiduo = 0m;
                    // The credit is read only after the statistics loaded. A failed read returns
                    // 99999 with the database's message in msgErr.
                    if (this._db.LeggiCredito(ref creditoResiduo, ref msgErr) != InterfacciaDB.RisultatiDB.OK)
                    {
                        esito = 99999;
                    }
                    else
                    {
                        statisticaPagamenti.CreditoResiduo = creditoResiduo;
                    }
                }
                if (esito == 0)
                {
                    this.StampaReportPagamenti(statisticaPagamenti);
                }
                else
                {
                    // Any non-zero code from the loaders is replaced by 99999 here, so callers
                    // cannot tell which step failed from the code alone.
                    esito = 99999;
                }
            }
            catch (Exception ex)
            {
                esito = 99999;
                msgErr = ex.ToString();
                CommonElements.LogErrori(ex.ToString());
            }
            return esito;
        }
    }
}
