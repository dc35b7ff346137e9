/*
 * Prints operator documents on the fiscal printer through the driver reached as
 * _sf.Output.driverFPU: a receipt for credit repayments, sales reports by article and by
 * department, payment, summary and per-transaction-type reports, and lines added to a receipt for
 * referenced receipts, prepaid card balances and an invoice heading. The report methods share one
 * pattern: run initFP when _FpuNeedReset is set, open a non-fiscal document, query status, print
 * lines with RigaCommento and close. Each driver result travels in Res, where zero means success
 * and any other value is shown as an IDMsg. Stampato flags mark what was printed. AttivaDB creates
 * the object held in _db.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Text;
using VisualRetail.DriverPeriferiche;
using System.Runtime;
using VisualRetail.DriverPeriferiche.FPU;
using StruttureDati;


namespace SaleEngineLibrary
{
    public partial class TransactionActivity
    {
        /// <summary>
        /// Stampa la ricevuta di rimborso credito
        /// </summary>
        /// <param name="RicevuteDaStampare">Indica il numero delle ricevute da stampare</param>
        private void StampaRecuperoCrediti(int RicevuteDaStampare)
        {
            // Res carries the last driver result across both loops; once it is nonzero, no later
            // element is printed.
            int Res = 0;
            string sMsg = string.Empty;
            // _InStampa is cleared only at the end, after a run with no errors; a failed print or
            // a printer that cannot be reset leaves it true.
            this._InStampa = true;
            // One builder is reused for every element and cleared at the top of each iteration.
            StringBuilder strDato = new StringBuilder(string.Empty, 100);
            // Lets the credit movement be stored once, on the first copy whose trailer closes
            // without error, even when several copies are printed.
            bool CreditoStampato = true;

            // After initFP the flag is tested again: if it is still set, nothing is printed, no
            // error is shown here and _InStampa stays true.
            if (this._FpuNeedReset == true)
            {
                this.initFP();
            }
            if (this._FpuNeedReset == false)
            {
                // The whole receipt prints once per copy; with RicevuteDaStampare equal to 2 every
                // pending element prints twice, and with zero or less the loop does not run and
                // the state flags are reset at once.
                for (int NumeroCopia = 1; NumeroCopia <= RicevuteDaStampare; NumeroCopia++)
                {
                    for (int i = 0; i < this._IA.Scontrino.ElementiScontrino.Count; i++)
                    {
                        // After a failure this check makes each later copy stop at its first
                        // element, so the error is shown only once.
                        if (Res != 0)
                        {
                            break;
                        }

                        strDato.Clear();
                        StruttureDati.ItemSct esct = this._IA.Scontrino.ElementiScontrino[i];
                        // Only active elements not yet printed reach the printer; since Stampato
                        // is set only on the last copy, earlier copies still see it false.
                        if (esct.Validita == StruttureDati.FlagValidita.AttivoEliminabile && esct.Stampato == false)
                        {
                            // The printer status is asked before every element; a nonzero status
                            // skips the element and is reported below.
                            Res = this._sf.Output.driverFPU.StatusRequest(ref sMsg);
                            if (Res == 0)
                            {
                                // The switch is on the Tipo string; other element types print
                                // nothing but still go through the marking step below.
                                switch (esct.Tipo)
                                {
                                    case "HeaderSct":
                                        // The header element opens the non-fiscal document that
                                        // the payment lines and the trailer's close belong to, so
                                        // in ElementiScontrino it has to come before them.
                                        Res = this._sf.Output.driverFPU.AperturaDocumentoNonFiscale(ref sMsg);
                                        if (Res == 0)
                                        {
                                            // The 32-dash separator matches the 32-character width
                                            // used for the centred title and for each payment
                                            // line.
                                            this._sf.Output.driverFPU.RigaCommento("-".PadLeft(32, '-'), ref sMsg);
                                            this._sf.Output.driverFPU.RigaCommento(StruttureDati.CommonElements.Centratura("RICEVUTA DI AVVENUTO PAGAMENTO", 32), ref sMsg);
                                            // strDato was cleared at the top of this iteration, so
                                            // this prints an empty line; Res takes this call's
                                            // result, while the separator calls around it leave
                                            // Res unchanged.
                                            Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                                            this._sf.Output.driverFPU.RigaCommento("-".PadLeft(32, '-'), ref sMsg);
                                        }
                                        break;
                                    case "PagamentoSct":
                                        // The cast relies on an element whose Tipo is
                                        // "PagamentoSct" being a PagamentoSct at runtime; any
                                        // other type throws InvalidCastException.
                                        StruttureDati.PagamentoSct pg = (StruttureDati.PagamentoSct)esct; // Dichiaro un appoggio tipizzato
                                        // The description is cut or padded to exactly 26
                                        // characters so every amount starts in the same column.
                                        if (pg.DescrizionePagamento.Length > 26)
                                        {
                                            strDato.Append(pg.DescrizionePagamento.Substring(0, 26));
                                        }
                                        else
                                        {
                                            strDato.Append(pg.DescrizionePagamento.PadRight(26));
                                        }
                                        // The amount is padded to 6 characters, giving 26 + 6 = 32
                                        // columns: 50 formats as "50.00" with a dot separator and
                                        // becomes " 50.00". The pattern uses the current culture's
                                        // separators, and longer amounts such as 1,234.56 are not
                                        // cut.
                                        strDato.Append(pg.AmmontarePagamento.ToString("###,##0.00").PadLeft(6));
                                        Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                                        break;
                                    case "TrailerSct":
                                        // The separator and the close run in sequence, each only
                                        // if the previous call returned zero.
                                        Res = this._sf.Output.driverFPU.RigaCommento("-".PadLeft(32, '-'), ref sMsg);
                                        if (Res == 0)
                                        {
                                            Res = this._sf.Output.driverFPU.ChiusuraDocumentoNonFiscale(ref sMsg);
                                            if (Res == 0)
                                            {
                                                // Only the first successful close stores the credit;
                                                // later copies reprint the receipt without writing a
                                                // second movement.
                                                if (CreditoStampato == true)
                                                {
                                                    CreditoStampato = false;
                                                    // SalvaDATACollection runs before the credit total
                                                    // is computed and stored.
                                                    this.SalvaDATACollection();
                                                    decimal TotaleCredito = 0m;
                                                    // With a null Pagamenti list the total stays zero
                                                    // and no movement is written.
                                                    if (this._IA.Scontrino.Pagamenti != null)
                                                    {
                                                        // Only active payments count: active payments of
                                                        // 30.00 and 20.00 give 50.00, while a payment with
                                                        // any other validity flag is left out.
                                                        TotaleCredito = (from StruttureDati.PagamentoSct p in this._IA.Scontrino.Pagamenti where p.Validita == StruttureDati.FlagValidita.AttivoEliminabile select p.AmmontarePagamento).Sum();
                                                    }
                                                    // A zero total writes no credit movement.
                                                    if (TotaleCredito != 0m)
                                                    {
                                                        string Errore = string.Empty;
                                                        // The sum of active payments is stored with the sign
                                                        // flipped, so a receipt showing a paid total of
                                                        // 50.00 records a credit movement of -50.00.
                                                        // The receipt is already printed: a failed write is
                                                        // logged and shown to the operator.
                                                        if (this._db.MemorizzaCredito(-1m * TotaleCredito, ref Errore) != vrdbInterface.InterfacciaDB.RisultatiDB.OK)
                                                        {
                                                            StruttureDati.CommonElements.LogErrori("Movimento di credito non registrato: " + Errore);
                                                            this.VisualizzaErrore(IDMsg.ImpossibileScriverRecord, true);
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                        break;
                                }
                            }
                        }
                        // Res is zero here also for skipped elements (inactive or already
                        // printed), so they too get Stampato set on the last copy.
                        if (Res == 0)
                        {
                            // Marking only on the last copy lets every copy reprint the same
                            // elements; an element is marked only once all its copies printed
                            // without error.
                            if (NumeroCopia >= RicevuteDaStampare)     // Marco come stampato
                            {
                                esct.Stampato = true;
                            }
                        }
                        else
                        {
                            // The nonzero driver code is cast directly to IDMsg to pick the
                            // message shown, and the inner loop stops.
                            this.VisualizzaErrore((IDMsg)Res, true);
                            break;
                        }
                    }
                }
                // Se non ci sono stati errori reimposto tutte le variabili di stato
                if (Res == 0)
                {
                    // Both flags change only after an error-free run; after a failure the
                    // unprinted elements keep Stampato false.
                    this._InStampa = false;
                    this._NeedInit = true;
                }
            }
        }

        /// <summary>
        /// Stampa il report del venduto per articoli
        /// </summary>
        /// <param name="sva"></param>
        private void StampaReportArticoli(StruttureDati.StatisticaVendutoArticolo sva)
        {
            // After the open, Res carries the open result into the loop, so a failed open is
            // reported at the first unprinted record.
            int Res = 0;
            string sMsg = string.Empty;

            StringBuilder strDato = new StringBuilder(string.Empty, 40);
            // The driver's non-fiscal line width sets both the separator length and the width of
            // the product name line.
            int ColonneFpuNonFiscale = this._sf.Output.driverFPU.ColonneFPUSctNonFiscale;

            if (this._FpuNeedReset == true)
            {
                this.initFP();
            }
            if (this._FpuNeedReset == false)
            {
                // The open result flows into Res, and every printing step below runs only while
                // Res is zero.
                Res = this._sf.Output.driverFPU.AperturaDocumentoNonFiscale(ref sMsg);
                for (int i = 0; i < sva.Vendite.Count; i++)
                {
                    strDato.Clear();
                    StruttureDati.RecordVendutoArticoli r = (StruttureDati.RecordVendutoArticoli)sva.Vendite[i];
                    // Records already printed are skipped but still reach the check below, so
                    // calling again after an error continues from the first unprinted record
                    // inside a new document.
                    if (r.Stampato == false)
                    {
                        if (Res == 0)
                        {
                            // Printer status is asked before each record's block of lines.
                            Res = this._sf.Output.driverFPU.StatusRequest(ref sMsg);
                        }
                        if (Res == 0)
                        {
                            Res = this._sf.Output.driverFPU.RigaCommento("-".PadLeft(ColonneFpuNonFiscale, '-'), ref sMsg);
                        }
                        if (Res == 0)
                        {
                            strDato.Clear();
                            // The name is cut or padded to exactly the column count: with 32
                            // columns a 40-character name keeps its first 32 characters.
                            if (r.AlfaProdotto.Length > ColonneFpuNonFiscale)
                            {
                                strDato.Append(r.AlfaProdotto.Substring(0, ColonneFpuNonFiscale));
                            }
                            else
                            {
                                strDato.Append(r.AlfaProdotto.PadRight(ColonneFpuNonFiscale));
                            }
                            Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                        }
                        if (Res == 0)
                        {
                            strDato.Clear();
                            // The piece count uses the default ToString of its type, with no
                            // padding.
                            strDato.Append("PEZZI: " + r.Pezzi.ToString());
                            Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                        }
                        if (Res == 0)
                        {
                            strDato.Clear();
                            // "#0.00" has no group separator, so the replace only turns a decimal
                            // comma into a dot: in a comma culture 1234.5 becomes "1234,50",
                            // printed as "1234.50".
                            strDato.Append("VAL.VENDITE: " + r.Valore.ToString("#0.00").Replace(",", "."));
                            Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                        }
                        if (Res == 0)
                        {
                            strDato.Clear();
                            strDato.Append("% VAL.VENDITE: " + r.PercentualeSuValoreTotale.ToString("#0.00").Replace(",", "."));
                            Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                            // Both calls assign Res, so the record's result is the one of the
                            // closing separator.
                            Res = this._sf.Output.driverFPU.RigaCommento("-".PadLeft(ColonneFpuNonFiscale, '-'), ref sMsg);
                        }
                    }
                    // A record is marked only when its lines printed; on failure the error is
                    // shown, the loop stops and the close below is skipped.
                    if (Res == 0)
                    {
                        r.Stampato = true;
                    }
                    else
                    {
                        this.VisualizzaErrore((IDMsg)Res, true);
                        break;
                    }
                }
                if (Res == 0)
                {
                    // The document is closed only when every record printed without error.
                    Res = this._sf.Output.driverFPU.ChiusuraDocumentoNonFiscale(ref sMsg);
                }
            }
        }

        /// <summary>
        /// Stampa il report del venduto per reparto
        /// </summary>
        /// <param name="svr"></param>
        private void StampaReportReparti(StruttureDati.StatisticaVendutoReparti svr)
        {
            // Same flow as the article report, over department records, each printed as name,
            // pieces, value and share of the total between two separators.
            int Res = 0;
            string sMsg = string.Empty;

            StringBuilder strDato = new StringBuilder(string.Empty, 40);
            int ColonneFpuNonFiscale = this._sf.Output.driverFPU.ColonneFPUSctNonFiscale;

            if (this._FpuNeedReset == true)
            {
                this.initFP();
            }
            if (this._FpuNeedReset == false)
            {
                // The open result flows into Res; a failed open is shown at the first unprinted
                // department.
                Res = this._sf.Output.driverFPU.AperturaDocumentoNonFiscale(ref sMsg);
                for (int i = 0; i < svr.Vendite.Count; i++)
                {
                    strDato.Clear();
                    StruttureDati.RecordVendutoReparto r = (StruttureDati.RecordVendutoReparto)svr.Vendite[i];
                    // Departments already printed are skipped, so a repeated call resumes after
                    // the last one printed.
                    if (r.Stampato == false)
                    {
                        if (Res == 0)
                        {
                            Res = this._sf.Output.driverFPU.StatusRequest(ref sMsg);
                        }
                        if (Res == 0)
                        {
                            Res = this._sf.Output.driverFPU.RigaCommento("-".PadLeft(ColonneFpuNonFiscale, '-'), ref sMsg);
                        }
                        if (Res == 0)
                        {
                            strDato.Clear();
                            // The department name is cut or padded to exactly the non-fiscal
                            // column count.
                            if (r.AlfaReparto.Length > ColonneFpuNonFiscale)
                            {
                                strDato.Append(r.AlfaReparto.Substring(0, ColonneFpuNonFiscale));
                            }
                            else
                            {
                                strDato.Append(r.AlfaReparto.PadRight(ColonneFpuNonFiscale));
                            }
                            Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                        }
                        if (Res == 0)
                        {
                            strDato.Clear();
                            strDato.Append("PEZZI: " + r.Pezzi.ToString());
                            Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                        }
                        if (Res == 0)
                        {
                            strDato.Clear();
                            // The comma-to-dot replace gives a dot decimal separator whatever the
                            // current culture, e.g. "87,30" becomes "87.30".
                            strDato.Append("VAL.VENDITE: " + r.Valore.ToString("#0.00").Replace(",", "."));
                            Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                        }
                        if (Res == 0)
                        {
                            strDato.Clear();
                            strDato.Append("% VAL.VENDITE: " + r.PercentualeSuValoreTotale.ToString("#0.00").Replace(",", "."));
                            Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                            // Res ends up with the closing separator's result, the second of these
                            // two calls.
                            Res = this._sf.Output.driverFPU.RigaCommento("-".PadLeft(ColonneFpuNonFiscale, '-'), ref sMsg);
                        }
                    }
                    // On failure the error is shown, the loop stops, Stampato stays false and the
                    // document stays open.
                    if (Res == 0)
                    {
                        r.Stampato = true;
                    }
                    else
                    {
                        this.VisualizzaErrore((IDMsg)Res, true);
                        break;
                    }
                }
                if (Res == 0)
                {
                    // Close runs only after every department printed without error.
                    Res = this._sf.Output.driverFPU.ChiusuraDocumentoNonFiscale(ref sMsg);
                }
            }
        }

        /// <summary>
        /// Stampa il report dei pagamenti
        /// </summary>
        /// <param name="svp"></param>
        private void StampaReportPagamenti(StruttureDati.StatisticaPagamenti svp)
        {
            // Payments are printed first, then credit collections, then the remaining credit
            // footer, each step only while Res is zero.
            int Res = 0;
            string sMsg = string.Empty;

            StringBuilder strDato = new StringBuilder(string.Empty, 40);
            int ColonneFpuNonFiscale = this._sf.Output.driverFPU.ColonneFPUSctNonFiscale;

            if (this._FpuNeedReset == true)
            {
                this.initFP();
            }
            if (this._FpuNeedReset == false)
            {
                // Unlike the sales reports, the whole body depends on a successful open; a failed
                // open prints nothing and shows no error here.
                Res = this._sf.Output.driverFPU.AperturaDocumentoNonFiscale(ref sMsg);
                if (Res == 0)
                {
                    // With no payments the section, including its three-line header, is skipped.
                    if (svp.Pagamenti.Count > 0)
                    {
                        // Each of the three header calls assigns Res, so only the third one's
                        // result decides whether the first record's steps run.
                        Res = this._sf.Output.driverFPU.RigaCommento("*".PadLeft(ColonneFpuNonFiscale, '*'), ref sMsg);
                        Res = this._sf.Output.driverFPU.RigaCommento(StruttureDati.CommonElements.Centratura("PAGAMENTI INCASSATI", ColonneFpuNonFiscale), ref sMsg);
                        Res = this._sf.Output.driverFPU.RigaCommento("*".PadLeft(ColonneFpuNonFiscale, '*'), ref sMsg);

                        for (int i = 0; i < svp.Pagamenti.Count; i++)
                        {
                            strDato.Clear();
                            StruttureDati.RecordPagamento r = (StruttureDati.RecordPagamento)svp.Pagamenti[i];
                            // Already printed payments are skipped but still pass the marking
                            // check, which keeps Res unchanged.
                            if (r.Stampato == false)
                            {
                                if (Res == 0)
                                {
                                    Res = this._sf.Output.driverFPU.StatusRequest(ref sMsg);
                                }
                                if (Res == 0)
                                {
                                    Res = this._sf.Output.driverFPU.RigaCommento("-".PadLeft(ColonneFpuNonFiscale, '-'), ref sMsg);
                                }
                                if (Res == 0)
                                {
                                    strDato.Clear();
                                    if (r.AlfaPagamento.Length > ColonneFpuNonFiscale)
                                    {
                                        strDato.Append(r.AlfaPagamento.Substring(0, ColonneFpuNonFiscale));
                                    }
                                    else
                                    {
                                        strDato.Append(r.AlfaPagamento.PadRight(ColonneFpuNonFiscale));
                                    }
                                    Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                                }
                                if (Res == 0)
                                {
                                    strDato.Clear();
                                    // Utilizzi prints how many times this payment type was used.
                                    strDato.Append("Utilizzi: " + r.NumeroUtilizzi.ToString());
                                    Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                                }
                                if (Res == 0)
                                {
                                    strDato.Clear();
                                    // The value uses "#0.00" with the comma replaced, so a culture
                                    // with decimal commas still prints a dot.
                                    strDato.Append("Val.Pagamento: " + r.Valore.ToString("#0.00").Replace(",", "."));
                                    Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                                }
                                if (Res == 0)
                                {
                                    strDato.Clear();
                                    // The percentage on usage count is printed before the
                                    // percentage on value.
                                    strDato.Append("% QTA.VENDITE: " + r.PercentualeSuUtilizziTotali.ToString("#0.00").Replace(",", "."));
                                    Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                                }
                                if (Res == 0)
                                {
                                    strDato.Clear();
                                    strDato.Append("% Val.Pagamento: " + r.PercentualeSuValoreTotale.ToString("#0.00").Replace(",", "."));
                                    Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                                    // This separator's result overwrites the one of the percentage
                                    // line.
                                    Res = this._sf.Output.driverFPU.RigaCommento("-".PadLeft(ColonneFpuNonFiscale, '-'), ref sMsg);
                                }
                            }
                            // A failure shows the error and stops the loop; the following sections
                            // then see a nonzero Res and are skipped.
                            if (Res == 0)
                            {
                                r.Stampato = true;
                            }
                            else
                            {
                                this.VisualizzaErrore((IDMsg)Res, true);
                                break;
                            }
                        }
                    }
                    // Credit collections get their own section, printed with the same layout as
                    // collected payments, only if the collected payments printed without errors.
                    if (Res == 0 && svp.RiscossioneCrediti.Count > 0)
                    {
                        Res = this._sf.Output.driverFPU.RigaCommento("*".PadLeft(ColonneFpuNonFiscale, '*'), ref sMsg);
                        Res = this._sf.Output.driverFPU.RigaCommento(StruttureDati.CommonElements.Centratura("PAGAMENTI DEI CREDITI", ColonneFpuNonFiscale), ref sMsg);
                        Res = this._sf.Output.driverFPU.RigaCommento("*".PadLeft(ColonneFpuNonFiscale, '*'), ref sMsg);
                        for (int i = 0; i < svp.RiscossioneCrediti.Count; i++)
                        {
                            strDato.Clear();
                            // Credit collections use the same record type as payments, so the
                            // casts and fields match.
                            StruttureDati.RecordPagamento r = (StruttureDati.RecordPagamento)svp.RiscossioneCrediti[i];
                            if (r.Stampato == false)
                            {
                                if (Res == 0)
                                {
                                    Res = this._sf.Output.driverFPU.StatusRequest(ref sMsg);
                                }
                                if (Res == 0)
                                {
                                    Res = this._sf.Output.driverFPU.RigaCommento("-".PadLeft(ColonneFpuNonFiscale, '-'), ref sMsg);
                                }
                                if (Res == 0)
                                {
                                    strDato.Clear();
                                    if (r.AlfaPagamento.Length > ColonneFpuNonFiscale)
                                    {
                                        strDato.Append(r.AlfaPagamento.Substring(0, ColonneFpuNonFiscale));
                                    }
                                    else
                                    {
                                        strDato.Append(r.AlfaPagamento.PadRight(ColonneFpuNonFiscale));
                                    }
                                    Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                                }
                                if (Res == 0)
                                {
                                    strDato.Clear();
                                    strDato.Append("Utilizzi: " + r.NumeroUtilizzi.ToString());
                                    Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                                }
                                if (Res == 0)
                                {
                                    strDato.Clear();
                                    strDato.Append("Val.Pagamento: " + r.Valore.ToString("#0.00").Replace(",", "."));
                                    Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                                }
                                if (Res == 0)
                                {
                                    strDato.Clear();
                                    strDato.Append("% QTA.VENDITE: " + r.PercentualeSuUtilizziTotali.ToString("#0.00").Replace(",", "."));
                                    Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                                }
                                if (Res == 0)
                                {
                                    strDato.Clear();
                                    strDato.Append("% Val.Pagamento: " + r.PercentualeSuValoreTotale.ToString("#0.00").Replace(",", "."));
                                    Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                                    Res = this._sf.Output.driverFPU.RigaCommento("-".PadLeft(ColonneFpuNonFiscale, '-'), ref sMsg);
                                }
                            }
                            if (Res == 0)
                            {
                                r.Stampato = true;
                            }
                            else
                            {
                                this.VisualizzaErrore((IDMsg)Res, true);
                                break;
                            }
                        }
                    }
                    // The remaining credit footer appears, after sections printed without errors,
                    // when there is any payment or collection, or a positive remaining credit, so it
                    // still prints with empty lists if credit remains.
                    if (Res == 0 && (svp.Pagamenti.Count > 0 || svp.RiscossioneCrediti.Count > 0 || svp.CreditoResiduo > 0))
                    {
                        // The footer prints between two star lines; the closing star line runs
                        // even if the middle line fails, and its result replaces Res.
                        Res = this._sf.Output.driverFPU.RigaCommento("*".PadLeft(ColonneFpuNonFiscale, '*'), ref sMsg);
                        if (Res == 0)
                        {
                            strDato.Clear();
                            // A negative remaining credit still prints here when payments or
                            // collections exist, e.g. "-12.00".
                            strDato.Append("CREDITO RESIDUO: " + svp.CreditoResiduo.ToString("#0.00").Replace(",", "."));
                            Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                        }
                        Res = this._sf.Output.driverFPU.RigaCommento("*".PadLeft(ColonneFpuNonFiscale, '*'), ref sMsg);
                    }
                    // Closing depends on every earlier step in this document having returned zero.
                    if (Res == 0)
                    {
                        Res = this._sf.Output.driverFPU.ChiusuraDocumentoNonFiscale(ref sMsg);
                    }
                }
            }
        }

        /// <summary>
        /// Stampa il riepilogo per casse aperte
        /// </summary>
        /// <param name="svr"></param>
        private void StampaReportRiepilogativo(StruttureDati.StatisticaRiepilogativa svr)
        {
            int Res = 0;
            string sMsg = string.Empty;

            // The summary prints a fixed block of totals and, only when drawer movements exist, a
            // drawer section, then closes or shows the first error.
            StringBuilder strDato = new StringBuilder(string.Empty, 40);
            int ColonneFpuNonFiscale = this._sf.Output.driverFPU.ColonneFPUSctNonFiscale;

            if (this._FpuNeedReset == true)
            {
                this.initFP();
            }
            if (this._FpuNeedReset == false)
            {
                // The status is asked only if the document opened, so an open error stops the
                // report and is shown at the end.
                Res = this._sf.Output.driverFPU.AperturaDocumentoNonFiscale(ref sMsg);
                strDato.Clear();
                if (Res == 0)
                {
                    Res = this._sf.Output.driverFPU.StatusRequest(ref sMsg);
                }
                if (Res == 0)
                {
                    Res = this._sf.Output.driverFPU.RigaCommento("*".PadLeft(ColonneFpuNonFiscale, '*'), ref sMsg);
                }
                if (Res == 0)
                {
                    Res = this._sf.Output.driverFPU.RigaCommento(StruttureDati.CommonElements.Centratura("RIEPILOGO INCASSI", ColonneFpuNonFiscale), ref sMsg);
                }
                if (Res == 0)
                {
                    Res = this._sf.Output.driverFPU.RigaCommento("*".PadLeft(ColonneFpuNonFiscale, '*'), ref sMsg);
                }
                if (Res == 0)
                {
                    strDato.Clear();
                    // Each label is padded to 18 characters before its value, and the label plus
                    // value is padded to the column count after a three-character prefix; a blank
                    // prefix marks the first amount.
                    strDato.Append("   " + ("VAL.ART.FISCALI: ".PadRight(18) + svr.TotaleArticoliFiscali.ToString("0.00")).PadRight(ColonneFpuNonFiscale));
                    Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                }
                if (Res == 0)
                {
                    strDato.Clear();
                    // The plus and minus prefixes show how each amount enters the collected total
                    // printed below the dash line.
                    strDato.Append(" + " + ("VAL.ART.IVA 0: ".PadRight(18) + svr.TotaleArticoliEsenzione.ToString("0.00")).PadRight(ColonneFpuNonFiscale));
                    Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                }
                if (Res == 0)
                {
                    strDato.Clear();
                    // For a TotaleResi of 12.5 the line reads " - " then "VAL.RESI:" padded to 18,
                    // then "12.50"; "0.00" uses the current culture's decimal separator, with no
                    // replace here.
                    strDato.Append(" - " + ("VAL.RESI:".PadRight(18) + svr.TotaleResi.ToString("0.00")).PadRight(ColonneFpuNonFiscale));
                    Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                }
                if (Res == 0)
                {
                    strDato.Clear();
                    strDato.Append(" - " + ("VAL.SCONTI:".PadRight(18) + svr.TotaleSconti.ToString("0.00")).PadRight(ColonneFpuNonFiscale));
                    Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                }
                if (Res == 0)
                {
                    strDato.Clear();
                    strDato.Append(" + " + ("VAL.MAGGIORAZIONI:".PadRight(18) + svr.TotaleMaggiorazioni.ToString("0.00")).PadRight(ColonneFpuNonFiscale));
                    Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                }
                if (Res == 0)
                {
                    Res = this._sf.Output.driverFPU.RigaCommento("-".PadLeft(ColonneFpuNonFiscale, '-'), ref sMsg);
                }
                if (Res == 0)
                {
                    strDato.Clear();
                    // The equals prefix marks the result line.
                    strDato.Append(" = " + ("VALORE INCASSATO:".PadRight(18) + svr.TotaleIncasso.ToString("0.00")).PadRight(ColonneFpuNonFiscale));
                    Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                }
                // The drawer section, header included, is printed only when there is at least one
                // withdrawal or deposit.
                if ((svr.PrelieviCassetto.Keys.Count > 0) || (svr.VersamentiCassetto.Keys.Count > 0))
                {
                    if (Res == 0)
                    {
                        strDato.Clear();
                        // Three header lines each assign Res; only the last result decides whether
                        // the movements print.
                        Res = this._sf.Output.driverFPU.RigaCommento("*".PadLeft(ColonneFpuNonFiscale, '*'), ref sMsg);
                        Res = this._sf.Output.driverFPU.RigaCommento(StruttureDati.CommonElements.Centratura("MOVIMENTI CASSETTO", ColonneFpuNonFiscale), ref sMsg);
                        Res = this._sf.Output.driverFPU.RigaCommento("*".PadLeft(ColonneFpuNonFiscale, '*'), ref sMsg);
                    }
                    if (Res == 0)
                    {
                        // Each withdrawal key is printed as its label with a colon; the loop stops
                        // at the first failed line.
                        foreach (string tp in svr.PrelieviCassetto.Keys)
                        {
                            if (Res != 0)
                            {
                                break;
                            }

                            strDato.Clear();
                            // Withdrawals carry a minus prefix, deposits a plus prefix, and the
                            // drawer content line an equals prefix.
                            strDato.Append(" - " + ((tp + ":").PadRight(18) + svr.PrelieviCassetto[tp].ToString("0.00")).PadRight(ColonneFpuNonFiscale));
                            Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                        }
                    }
                    if (Res == 0)
                    {
                        foreach (string tp in svr.VersamentiCassetto.Keys)
                        {
                            if (Res != 0)
                            {
                                break;
                            }

                            strDato.Clear();
                            // Deposits print after all withdrawals, only if those printed without
                            // error.
                            strDato.Append(" + " + ((tp + ":").PadRight(18) + svr.VersamentiCassetto[tp].ToString("0.00")).PadRight(ColonneFpuNonFiscale));
                            Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                        }
                    }
                    if (Res == 0)
                    {
                        Res = this._sf.Output.driverFPU.RigaCommento("-".PadLeft(ColonneFpuNonFiscale, '-'), ref sMsg);
                    }
                    if (Res == 0)
                    {
                        strDato.Clear();
                        // "CONTENUTO CASSETTO:" is 19 characters, longer than the 18-character
                        // label width, so PadRight leaves it as is and the value follows straight
                        // after the colon.
                        strDato.Append(" = " + ("CONTENUTO CASSETTO:".PadRight(18) + svr.TotaleCassetto.ToString("0.00")).PadRight(ColonneFpuNonFiscale));
                        Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                    }
                }
                // Any failure, including a failed open, is shown once here, and the document is
                // closed only after an error-free run.
                if (Res == 0)
                {
                    Res = this._sf.Output.driverFPU.ChiusuraDocumentoNonFiscale(ref sMsg);
                }
                else
                {
                    this.VisualizzaErrore((IDMsg)Res, true);
                }
            }
        }

        /// <summary>
        /// Prints, for each transaction type in DatiDiVendita, a centred title underlined above and
        /// below, then receipt count and sales value, within one non-fiscal document.
        /// </summary>
        private void StampaStatisticaSuddivisioneIncassi(StruttureDati.StatisticaSuddivisioneIncassi svi)
        {
            int Res = 0;
            string sMsg = string.Empty;

            StringBuilder strDato = new StringBuilder(string.Empty, 40);
            int ColonneFpuNonFiscale = this._sf.Output.driverFPU.ColonneFPUSctNonFiscale;

            if (this._FpuNeedReset == true)
            {
                this.initFP();
            }
            if (this._FpuNeedReset == false)
            {
                // A failed open skips the status check and header; the error is shown at the end.
                Res = this._sf.Output.driverFPU.AperturaDocumentoNonFiscale(ref sMsg);
                strDato.Clear();
                if (Res == 0)
                {
                    Res = this._sf.Output.driverFPU.StatusRequest(ref sMsg);
                }
                if (Res == 0)
                {
                    Res = this._sf.Output.driverFPU.RigaCommento("*".PadLeft(ColonneFpuNonFiscale, '*'), ref sMsg);
                }
                if (Res == 0)
                {
                    Res = this._sf.Output.driverFPU.RigaCommento(StruttureDati.CommonElements.Centratura("INCASSI PER TIPO SCONTRINO", ColonneFpuNonFiscale), ref sMsg);
                }
                if (Res == 0)
                {
                    Res = this._sf.Output.driverFPU.RigaCommento("*".PadLeft(ColonneFpuNonFiscale, '*'), ref sMsg);
                }

                // Groups print in the enumeration order of DatiDiVendita's values.
                foreach (StatisticaSuddivisioneIncassi.Raggruppamento r in svi.DatiDiVendita.Values)
                {
                    // Groups with an empty type name are skipped; Res is checked once per group,
                    // so a failure inside a group still lets the rest of that group's calls run.
                    if ((Res == 0) && (r.AlfaTipoTransazione.Length > 0))
                    {
                        strDato.Clear();

                        // The dash line is as long as the type name and centred the same way, so
                        // "VENDITA" gets a 7-dash line above and below.
                        Res = this._sf.Output.driverFPU.RigaCommento(StruttureDati.CommonElements.Centratura("-".PadRight(r.AlfaTipoTransazione.Length, '-'), ColonneFpuNonFiscale), ref sMsg);
                        Res = this._sf.Output.driverFPU.RigaCommento(StruttureDati.CommonElements.Centratura(r.AlfaTipoTransazione, ColonneFpuNonFiscale), ref sMsg);
                        Res = this._sf.Output.driverFPU.RigaCommento(StruttureDati.CommonElements.Centratura("-".PadRight(r.AlfaTipoTransazione.Length, '-'), ColonneFpuNonFiscale), ref sMsg);

                        strDato.Clear();
                        // Receipt count formats with "0", so no decimals; the label is padded to
                        // 18 characters like the summary report.
                        strDato.Append("   " + ("NUM.SCONTRINI: ".PadRight(18) + r.NumeroScontrini.ToString("0")).PadRight(ColonneFpuNonFiscale));
                        Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                        strDato.Clear();
                        // The sales value uses "0.00" with the current culture's decimal
                        // separator.
                        strDato.Append("   " + ("VAL.SCONTRINI: ".PadRight(18) + r.TotaleVendite.ToString("0.00")).PadRight(ColonneFpuNonFiscale));
                        Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                    }
                }
                // Res holds the last call's result; nonzero shows the error and leaves the
                // document open.
                if (Res == 0)
                {
                    Res = this._sf.Output.driverFPU.ChiusuraDocumentoNonFiscale(ref sMsg);
                }
                else
                {
                    this.VisualizzaErrore((IDMsg)Res, true);
                }
            }
        }

        /// <summary>
        /// Driver emissione commmenti, stampa anche le informazioni dello scontrino collegato se necessario
        /// </summary>
        /// <returns>Valore di ritorno, a zero se tutto OK</returns> 
        private int StampaCommenti()
        {
            int Res = 0;
            StringBuilder strDato = new StringBuilder(string.Empty, 40);
            string sMsg = string.Empty;
            // The query is deferred: Count() below runs it once, and the loop re-applies the same
            // filter; the exact-type test leaves out subclasses of RiferimentoASct.
            IEnumerable<ItemSct> ics = from item in this._IA.Scontrino.ElementiScontrino where item.Validita == FlagValidita.AttivoEliminabile && (item.GetType() == typeof(RiferimentoASct)) && (item.Stampato == false) select item;

            // Stampa l'avviso se ci sono riferimenti da stampare
            if (ics.Count() > 0)
            {
                strDato.Clear();
                // The header uses the fiscal receipt width, not the non-fiscal one, and opens no
                // document; its results overwrite each other, so only the last star line decides
                // whether references print.
                strDato.Append("*".PadLeft(this._sf.Output.driverFPU.ColonneFPUSctFiscale, '*'));
                Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                strDato.Clear();
                // The title is 29 characters, "SCONTRINO" 9, five spaces, "DATA DI VENDITA" 15,
                // matching the column layout of each reference line.
                strDato.Append(StruttureDati.CommonElements.Centratura("SCONTRINO     DATA DI VENDITA", this._sf.Output.driverFPU.ColonneFPUSctFiscale));
                Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                strDato.Clear();
                strDato.Append("*".PadLeft(this._sf.Output.driverFPU.ColonneFPUSctFiscale, '*'));
                Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
            }
            for (int i = 0; i < this._IA.Scontrino.ElementiScontrino.Count; i++)
            {
                strDato.Clear();
                StruttureDati.ItemSct esct = this._IA.Scontrino.ElementiScontrino[i];
                // Same filter as the query above, so the header is printed only when at least one
                // line follows.
                if ((esct.Validita == StruttureDati.FlagValidita.AttivoEliminabile) && (esct.GetType() == typeof(StruttureDati.RiferimentoASct)) && (esct.Stampato == false))
                {
                    StruttureDati.RiferimentoASct rdi = (StruttureDati.RiferimentoASct)esct;
                    if (Res == 0)
                    {
                        strDato.Clear();
                        // The receipt number is left-padded to 9 and the short date, in current
                        // culture format, right-padded to 15; receipt 1234 gives five spaces,
                        // "1234", five spaces, then the date, centred as one 29-character block.
                        strDato.Append(StruttureDati.CommonElements.Centratura(rdi.NumeroScontrino.ToString().PadLeft(9, ' ') + "     " + rdi.DataOraVendita.ToShortDateString().PadRight(15, ' '), this._sf.Output.driverFPU.ColonneFPUSctFiscale));
                        Res = this._sf.Output.driverFPU.RigaCommento(strDato.ToString(), ref sMsg);
                    }
                    // Stampato is set before Res is checked, so an element whose line failed or
                    // was skipped by an earlier failure is also marked and is not printed again.
                    esct.Stampato = true;
                    if (Res != 0)
                    {
                        break;
                    }
                }
            }
            // The caller gets the driver result; this method shows no error itself.
            return Res;
        }

        /// <summary>
        /// Stampa del riepilogo per carte prepagate
        /// </summary>
        /// <returns>Valore di ritorno, a zero se tutto OK</returns> 
        private int StampaRiepilogoPrepagate()
        {
            int Res = 0;
            string sMsg = string.Empty;

            // Returns skip the prepaid summary entirely, and Res stays zero.
            if (this._IA.Scontrino.Header.TipologiaTransazione != StruttureDati.TipoTransazione.Reso)
            {
                for (int i = 0; i < this._IA.Scontrino.ElementiScontrino.Count; i++)
                {
                    StruttureDati.ItemSct esct = this._IA.Scontrino.ElementiScontrino[i];
                    // Only active, unprinted items whose runtime type is exactly CartaPrepagataSct
                    // are handled.
                    if ((esct.Validita == StruttureDati.FlagValidita.AttivoEliminabile) && (esct.GetType() == typeof(StruttureDati.CartaPrepagataSct)) && (esct.Stampato == false))
                    {
                        StruttureDati.CartaPrepagataSct cpart = (StruttureDati.CartaPrepagataSct)esct;

                        // Richiamo la procedura di aggiornamento movimenti sulla carta
                        IDMsg Err = 0;
                        // The balances are filled by LeggiSaldiCartaPrepagata through ref
                        // parameters, along with Err.
                        Decimal SaldoScalare = 0;
                        Dictionary<string, decimal> Giacenza = new Dictionary<string, decimal>();
                        Dictionary<string, decimal> Residuo = new Dictionary<string, decimal>();
                        // This read runs for every matching card, before anything for it is
                        // printed.
                        this._db.LeggiSaldiCartaPrepagata(cpart, ref SaldoScalare, ref Giacenza, ref Residuo, ref Err);

                        List<string> Righe = new List<string>();
                        // When Err is nonzero, Righe stays empty, nothing is printed and Res stays
                        // zero, yet the card is still marked printed below.
                        if (Err == 0)
                        {
                            Righe.Add("*".PadLeft(this._sf.Output.driverFPU.ColonneFPUSctNonFiscale, '*'));
                            Righe.Add(StruttureDati.CommonElements.Centratura("CARTA PREPAGATA: " + cpart.CodiceCarta, this._sf.Output.driverFPU.ColonneFPUSctNonFiscale));
                            // TipologiaCarta 0 prints one residual amount; any other value prints
                            // the item list with quantities and values.
                            if (cpart.TipologiaCarta == 0)
                            {
                                Righe.Add(StruttureDati.CommonElements.Centratura("VALORE RESIDUO: " + SaldoScalare.ToString("#,##0.00"), this._sf.Output.driverFPU.ColonneFPUSctNonFiscale));
                            }
                            else
                            {
                                Righe.Add(StruttureDati.CommonElements.Centratura("LISTA ARTICOLI", this._sf.Output.driverFPU.ColonneFPUSctNonFiscale));
                                Righe.Add(StruttureDati.CommonElements.Centratura("--------------", this._sf.Output.driverFPU.ColonneFPUSctNonFiscale));
                                Righe.Add(" ");
                                Righe.Add("ARTICOLO            RESIDUO");
                                // MaxZeri is the name column width: names are cut or padded to 20
                                // characters, so the amounts start at the 21st character.
                                int MaxZeri = 20;
                                foreach (string k in Giacenza.Keys)
                                {
                                    if (Giacenza[k] > 0)
                                    {
                                        // Each key must contain a space, since the second
                                        // space-separated piece is taken as the name; a key
                                        // without one throws IndexOutOfRangeException. For a key
                                        // "12 PANE" the printed name is "PANE".
                                        string ArtForStampa = k.Split(' ')[1].Trim();
                                        string GiAr = Giacenza[k].ToString();

                                        // Only positive stock lines print, as "Qta." followed by
                                        // the quantity in its default format.
                                        Righe.Add(((ArtForStampa.Length > MaxZeri) ? ArtForStampa.Substring(0, MaxZeri) : ArtForStampa).PadRight(MaxZeri, ' ') + "Qta." + GiAr);
                                    }
                                }
                                foreach (string k in Residuo.Keys)
                                {
                                    if (Residuo[k] > 0)
                                    {
                                        string ArtForStampa = k.Split(' ')[1].Trim();
                                        // Residual values print with "#,##0.00" after "Val.", so
                                        // 1234.5 shows as 1,234.50 with a dot culture.
                                        string GiAr = Residuo[k].ToString("#,##0.00");
                                        Righe.Add(((ArtForStampa.Length > MaxZeri) ? ArtForStampa.Substring(0, MaxZeri) : ArtForStampa).PadRight(MaxZeri, ' ') + "Val." + GiAr);
                                    }
                                }
                            }
                            Righe.Add("*".PadLeft(this._sf.Output.driverFPU.ColonneFPUSctNonFiscale, '*'));
                        }
                        // Res is zero whenever this point is reached, since a failure leaves the
                        // card loop.
                        if (Res == 0)
                        {
                            foreach (string s in Righe)
                            {
                                Res = this._sf.Output.driverFPU.RigaCommento(s, ref sMsg);
                                if (Res != 0)
                                {
                                    break;
                                }
                            }
                        }
                        // The card is marked even if one of its lines failed, and the loop then
                        // stops.
                        esct.Stampato = true;
                        if (Res != 0)
                        {
                            break;
                        }
                    }
                }
            }
            // Returns the first nonzero driver result, or zero; errors are not shown here.
            return Res;
        }

        /// <summary>
        /// Effettua l'intestazione di fattura se c'è l'esigenza
        /// </summary>
        private void IntestazioneFattura()
        {
            string Errore = string.Empty;

            // Heading is only printed for sales and returns.
            if ((this._IA.Scontrino.Header.TipologiaTransazione == StruttureDati.TipoTransazione.Vendita) || (this._IA.Scontrino.Header.TipologiaTransazione == StruttureDati.TipoTransazione.Reso))
            {
                // The exact-type test means only DriverFPUSky gets an invoice heading, and
                // subclasses do not.
                if (this._sf.Output.driverFPU.GetType() == typeof(VisualRetail.DriverPeriferiche.FPU.DriverFPUSky))
                {
                    StruttureDati.ClienteSct Cliente = new StruttureDati.ClienteSct();
                    // PreparaClienteFattura fills the customer data; a nonzero result skips the
                    // heading.
                    int Res = this.PreparaClienteFattura(out Cliente, out Errore);

                    // A receipt that is completely VAT-exempt gets no invoice heading.
                    if ((this._IA.Scontrino.CompletamenteIVAEsente == false) && (Res == 0))
                    {
                        List<string> Note = new List<string>();
                        // Note lines are passed only when NoteSct exists; otherwise an empty array
                        // is sent.
                        if (this._IA.Scontrino.NoteSct != null)
                        {
                            Note.AddRange(this._IA.Scontrino.NoteSct.Testo);
                        }
                        ((VisualRetail.DriverPeriferiche.FPU.DriverFPUSky)this._sf.Output.driverFPU).IntestazioneFattura(Note.ToArray(), Cliente.PartitaIVA,Cliente.CodiceFiscale, Cliente.RagSoc, Cliente.Indirizzo, Cliente.CAP, Cliente.Citta, Cliente.Provincia, Cliente.Nazionalita, ref Errore);
                    }
                }
            }
        }


        #region Attivazione DB

        /// <summary>
        /// Creates the database if needed and runs first reads to open the connection; the
        /// database object is set first, and any exception is logged.
        /// </summary>
        private void AttivaDB()
        {
            List<vrcorelib.Reparti> ListaReparti;
            StruttureDati.IDMsg rVal = new IDMsg();
            try
            {
                // _db is assigned first, so it exists even if a later step throws.
                this._db = new vrdbInterface.InterfacciaDB();
                // CreaDB runs after the interface object is built and before any read.
                vrdbInterface.appoWorkDB.CreaDB();
                ListaReparti = new List<vrcorelib.Reparti>();
                // The department list read is the first query on the new database; rVal is not
                // inspected afterwards.
                this._db.ListaReparti(ref ListaReparti, ref rVal);
                // Lettura articoli da DB per inizializzare la connessione
                List<vrcorelib.Articoli> ListaArticoli = new List<vrcorelib.Articoli>();
                this._db.ListaArticoli(ref ListaArticoli, ref rVal);
                // The single-article read runs only when the list has at least one article, using
                // the last one's code.
                if (ListaArticoli.Count > 0)
                {
                    vrcorelib.Articoli ArticoloTempo = new vrcorelib.Articoli();
                    this._db.LeggiArticolo(ListaArticoli.Last<vrcorelib.Articoli>().CodiceArticolo, ref ArticoloTempo, ref rVal);
                }
            }
            catch (Exception ex)
            {
                // Any exception is logged with its full text and not rethrown, so the caller
                // carries on with whatever _db holds.
                StruttureDati.CommonElements.LogErrori(ex.ToString());
            }
        }

        #endregion
    }
}
