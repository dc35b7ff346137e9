/*
 * Prints the non-fiscal documents of a sale: the pre-bill (preconto) on the slip printer, a coupon
 * listing VAT-exempt articles, a purchase voucher for change owed on ticket payments, and a
 * receipt for a sale to be invoiced, the last three on the FPU's non-fiscal channel. Each printing
 * method opens a document, writes it line by line through the driver and stops at the first
 * nonzero return code. It closes the document only when every line succeeded. The header and
 * pre-bill footer helpers must be called between opening and closing a document. Two file helpers
 * empty and fill the invoicing working folder under the application base directory, and one picks
 * the customer whose receipt should be saved.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using VisualRetail.DriverPeriferiche.FPU;
using VisualRetail.DriverPeriferiche;
using StruttureDati;
using System.IO;
using VisualRetail.DriverPeriferiche.Display;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;

namespace SaleEngineLibrary
{
    /// <summary>
    /// Classe per la gestione di uno scontrino di vendita
    /// </summary>
    public partial class TransactionActivity
    {

        /// <summary>
        /// Stampa a video o su SlipPrinter del preconto
        /// </summary>
        /// <param name="MsgErr"></param>
        /// <returns></returns>
        private int PrecontoSuSlipPrinter(out string MsgErr)
        {
            //Variabile che rileva il risultato del tentativo di stampa. Se compreso tra 1 e -20 allora nella stringa MsgErr
            //viene riportato il messaggio riportato dal driver che può riportare una particolare dizione in funzion eell'errore stesso.
            //Se viceversa non comrpesi nell'intervallo 1 e -20 allora il messaggio è di competenza di VisualRetail la stringa MsgErr 
            // deve essere interpretato come codice di errore e quindi da matchare con quanto letto sulla tabella MESSAGGI.
            //Può assumere anche valori fuori dagli intervalli citati, in questo caso il margigne di azione è molto ristretto e nella fase di 
            //gestione dell'errore viene presa per buona la stringa di errore in output
            int result = 0;
            // MsgErr is an out parameter, so it must be assigned before any return; every driver
            // call below receives it by ref and may overwrite it with the driver's own text.
            MsgErr = String.Empty;
            //Questa variabile è utilizza per costruire la riga da stampare
            StringBuilder sbRiga = new StringBuilder(String.Empty, 100);
            //Questa variabile è utilizza per costruire la riga da scrivere sul file RIC###.REP
            StringBuilder ric_tmp = new StringBuilder(String.Empty, 100);

            
            // Every later step is guarded by result == 0, so if opening the slip document fails
            // nothing else is printed, the document is not closed and the driver's code is
            // returned unchanged.
            result = _sf.Output.driverSlipPrinter.AperuraDocumento(ref MsgErr);
            
            // The shop header is printed only when the configuration asks for it; its return code
            // replaces result, so a header failure also skips the body, the footer and the
            // closing.
            if (result == 0 && _tcfg.StampaIntestazioneSuPreconto)
                result = StampaIntestazioneSCTSuSlipPriinter(out MsgErr);

            if (result == 0)
            {
                // Recall items are selected by exact runtime type, so subclasses of RichiamoSct
                // would not match; the query is lazy and is enumerated again by Count() and by
                // Last().
                var richiami = from r in _IA.Scontrino.ElementiScontrino where r.GetType() == typeof(RichiamoSct) select r;
                // When the receipt holds at least one recall item, a dashed rule and a reason line
                // are printed above the body; the reason line passes true to the driver, unlike
                // the plain item lines.
                if (richiami.Count() > 0)
                {
                    sbRiga.Clear();
                    sbRiga.AppendLine("-".PadLeft(_sf.Output.driverSlipPrinter.ColonneDiStampa, '-'));
                    result = _sf.Output.driverSlipPrinter.RigaDaStampare(sbRiga.ToString(), false, ref MsgErr);
                    sbRiga.Clear();
                    // Only the Motivazione of the last recall element in list order is printed,
                    // even when several are present.
                    sbRiga.AppendLine(((RichiamoSct)richiami.Last()).Motivazione);
                    result = _sf.Output.driverSlipPrinter.RigaDaStampare(sbRiga.ToString(), true, ref MsgErr);
                }
                // The rule is "-" left-padded with '-' to the printer width, so with 40 columns it
                // is 40 dashes; AppendLine adds a newline after it.
                sbRiga.Clear();
                sbRiga.AppendLine("-".PadLeft(_sf.Output.driverSlipPrinter.ColonneDiStampa, '-'));
                result = _sf.Output.driverSlipPrinter.RigaDaStampare(sbRiga.ToString(), false, ref MsgErr);

                // At this point result holds only the return code of the rule just printed, so
                // this check alone decides whether the "EURO" caption and the item lines follow.
                if (result == 0)
                {
                    sbRiga.Clear();
                    // "EURO" is right-aligned to the full width so it sits above the amount
                    // column, which occupies the last ColonneDiStampa - 26 characters of every
                    // item line.
                    sbRiga.Append(("EURO").PadLeft(_sf.Output.driverSlipPrinter.ColonneDiStampa));
                    result = _sf.Output.driverSlipPrinter.RigaDaStampare(sbRiga.ToString(), false, ref MsgErr);
                }
                else
                {
                    //Se la stampa non è andata a buon fine controllo se devo proseguire o se devo bloccare tutto
                    //Dentro alla funzione viene anche visualizzato l'errore a video o loggato a seconda dei casi
                    VisualizzaErrore((IDMsg)result, true);
                }

                if (result == 0)
                {
                    // Items are walked in receipt order; only sold items not yet marked as printed
                    // produce output, and the loop stops at the first failing line after showing
                    // the error.
                    for (int giro = 0; giro < _IA.Scontrino.ElementiScontrino.Count; giro++)
                    {
                        sbRiga.Clear();
                        ItemSct i = _IA.Scontrino.ElementiScontrino[giro];
                        if (i.Validita == FlagValidita.Vendita && i.Stampato == false)
                        {
                            int lun;
                            // The case is chosen by the item's Tipo string, so an item whose Tipo
                            // matches no label, such as header and trailer items, falls to default
                            // and prints nothing.
                            switch (i.Tipo)
                            {
                                case "ArticoloSct":
                                    // Each item line is a 26-character description field followed
                                    // by the amount right-aligned in the remaining columns; a
                                    // quantity prefix takes space from those 26 characters.
                                    lun = 26;
                                    ArticoloSct a = (ArticoloSct)i;
                                    if (a.QuantitaVenduta > 1)
                                    {
                                        // The quantity is left-padded to 3 characters, so quantity
                                        // 3 gives "  3 x " (6 characters) and lun drops from 26 to
                                        // 20; a quantity of 1234 is not truncated, giving a
                                        // 7-character prefix and lun 19.
                                        sbRiga.Append(String.Format("{0} x ", a.QuantitaVenduta.ToString().PadLeft(3, ' ')));
                                        lun = lun - sbRiga.Length;
                                    }
                                    // The description is cut or space-padded to exactly lun
                                    // characters so the amount always starts after column 26; for
                                    // example a 30-character description with quantity 3 keeps
                                    // only its first 20 characters.
                                    if (a.DescrizioneArticolo.Length > lun)
                                        sbRiga.Append(a.DescrizioneArticolo.Substring(0, lun));
                                    else
                                        sbRiga.Append(a.DescrizioneArticolo.PadRight(lun));
                                    // The "###,##0.00" format always shows two decimals and groups
                                    // thousands with the current culture's separators, so 1234.5
                                    // becomes 1,234.50 in an English culture; padding to
                                    // ColonneDiStampa - 26 right-aligns it, in 14 characters with
                                    // 40 columns.
                                    sbRiga.Append(a.PrezzoFinale.ToString("###,##0.00").PadLeft(_sf.Output.driverSlipPrinter.ColonneDiStampa - 26));
                                    result = _sf.Output.driverSlipPrinter.RigaDaStampare(sbRiga.ToString(), false, ref MsgErr);

                                    //Stampo anche le righe delle variazioni dell'articolo
                                    foreach (string rigaVariante in StruttureDati.CommonElements.RigheCommentoVariazione(
                                        _sf.Output.driverFPU.ColonneFPUSctFiscale,
                                        StruttureDati.CommonElements.CaricaDescrizioneVarianti(a, _IA.Scontrino)))
                                    {
                                        // Variant description lines follow the article line, each
                                        // printed only while every previous line succeeded, so the
                                        // first failure leaves the remaining variants out and
                                        // result nonzero for the check after the switch.
                                        if (result == 0)
                                            result = _sf.Output.driverSlipPrinter.RigaDaStampare(rigaVariante, false, ref MsgErr);
                                    }
                                    
                                    break;
                                case "VuotoSct":
                                    lun = 26;
                                    VuotoSct v = (VuotoSct)i;
                                    // Empty containers use Quantita rather than QuantitaVenduta
                                    // but follow the same prefix rule and 26-column layout as
                                    // articles.
                                    if (v.Quantita > 1)
                                    {
                                        sbRiga.Append(String.Format("{0} x ", v.Quantita.ToString().PadLeft(3, ' ')));
                                        lun = lun - sbRiga.Length;
                                    }
                                    if (v.DescrizioneVuoto.Length > lun)
                                        sbRiga.Append(v.DescrizioneVuoto.Substring(0, lun));
                                    else
                                        sbRiga.Append(v.DescrizioneVuoto.PadRight(lun));
                                    // A container flagged as a return is printed with its value
                                    // negated; otherwise ValoreFinale is printed with its sign
                                    // unchanged.
                                    if (v.Validita == FlagValidita.Reso)
                                        sbRiga.Append(((-1) * v.ValoreFinale).ToString("###,##0.00").PadLeft(_sf.Output.driverSlipPrinter.ColonneDiStampa - 26));
                                    else
                                        sbRiga.Append(v.ValoreFinale.ToString("###,##0.00").PadLeft(_sf.Output.driverSlipPrinter.ColonneDiStampa - 26));
                                    result = _sf.Output.driverSlipPrinter.RigaDaStampare(sbRiga.ToString(), false, ref MsgErr);
                                    break;
                                case "ResomerceSct":
                                    ResomerceSct rs = (ResomerceSct)i;
                                    // Returned goods show the quantity negated, so 2 returned
                                    // pieces give " -2 x "; the prefix is added only above 1, and
                                    // lun is computed after it, so a single piece keeps all 26
                                    // characters.
                                    if (rs.QuantitaVenduta > 1)
                                        sbRiga.Append(String.Format("{0} x ", ((-1) * rs.QuantitaVenduta).ToString().PadLeft(3, ' ')));
                                    lun = 26 - sbRiga.Length;
                                    if (rs.DescrizioneArticolo.Length > lun)
                                        sbRiga.Append(rs.DescrizioneArticolo.Substring(0, lun));
                                    else
                                        sbRiga.Append(rs.DescrizioneArticolo.PadRight(lun));
                                    // The returned price is negated so it reads as a deduction,
                                    // for example a PrezzoFinale of 9.90 prints as -9.90.
                                    sbRiga.Append(((-1) * rs.PrezzoFinale).ToString("###,##0.00").PadLeft(_sf.Output.driverSlipPrinter.ColonneDiStampa - 26));
                                    result = _sf.Output.driverSlipPrinter.RigaDaStampare(sbRiga.ToString(), false, ref MsgErr);
                                    break;
                                case "PagamentoSct":
                                    PagamentoSct p = (PagamentoSct)i;
                                    // Payments, discounts and surcharges have no quantity, so
                                    // their description always takes the full 26 characters before
                                    // the amount.
                                    if (p.DescrizionePagamento.Length > 26)
                                        sbRiga.Append(p.DescrizionePagamento.Substring(0, 26));
                                    else
                                        sbRiga.Append(p.DescrizionePagamento.PadRight(26));
                                    sbRiga.Append(p.AmmontarePagamento.ToString("###,##0.00").PadLeft(_sf.Output.driverSlipPrinter.ColonneDiStampa - 26));
                                    result = _sf.Output.driverSlipPrinter.RigaDaStampare(sbRiga.ToString(), false, ref MsgErr);
                                    break;
                                case "ScontoSct":
                                    ScontoSct s = (ScontoSct)i;
                                    if (s.DescrizioneSconto.Length > 26)
                                        sbRiga.Append(s.DescrizioneSconto.Substring(0, 26));
                                    else
                                        sbRiga.Append(s.DescrizioneSconto.PadRight(26));
                                    // Discounts are stored as a positive TotaleSconto and printed
                                    // negated, whereas surcharges below keep the sign of
                                    // TotaleMaggiorazione.
                                    sbRiga.Append(((-1) * s.TotaleSconto).ToString("###,##0.00").PadLeft(_sf.Output.driverSlipPrinter.ColonneDiStampa - 26));
                                    result = _sf.Output.driverSlipPrinter.RigaDaStampare(sbRiga.ToString(), false, ref MsgErr);
                                    break;
                                case "MaggiorazioneSct":
                                    MaggiorazioneSct mag = (MaggiorazioneSct)i;
                                    if (mag.DescrizioneMaggiorazione.Length > 26)
                                        sbRiga.Append(mag.DescrizioneMaggiorazione.Substring(0, 26));
                                    else
                                        sbRiga.Append(mag.DescrizioneMaggiorazione.PadRight(26));
                                    sbRiga.Append(mag.TotaleMaggiorazione.ToString("###,##0.00").PadLeft(_sf.Output.driverSlipPrinter.ColonneDiStampa - 26));
                                    result = _sf.Output.driverSlipPrinter.RigaDaStampare(sbRiga.ToString(), false, ref MsgErr);
                                    break;
                                default:
                                    break;
                            }
                        }
                        // This check runs for every item, printed or skipped, on the last driver
                        // return code of the case; break here leaves the for loop, while the
                        // breaks inside the switch only leave the switch.
                        if (result != 0)
                        {
                            VisualizzaErrore((IDMsg)result, true);
                            break;
                        }
                    }
                }

                // The closing block prints a rule and the amount still to pay, so it is reached
                // only when the rule, the caption and every item line succeeded.
                if (result == 0)
                {
                    sbRiga.Clear();
                    sbRiga.AppendLine("-".PadLeft(_sf.Output.driverSlipPrinter.ColonneDiStampa, '-'));
                    result = _sf.Output.driverSlipPrinter.RigaDaStampare(sbRiga.ToString(), false, ref MsgErr);
                    if (result == 0)
                    {
                        sbRiga.Clear();
                        // The label is the localized message for IDMsg.DaPagare plus a colon,
                        // padded to 26 characters; a longer label is not cut and pushes the amount
                        // to the right.
                        sbRiga.Append((_messaggi.Messaggio(IDMsg.DaPagare) + ":").PadRight(26));
                        sbRiga.Append(_IA.Scontrino.RimanenzaDaPagare.ToString("###,##0.00").PadLeft(_sf.Output.driverSlipPrinter.ColonneDiStampa - 26));
                        result = _sf.Output.driverSlipPrinter.RigaDaStampare(sbRiga.ToString(), true, ref MsgErr);
                    }
                }
            }
            // The footer is printed only after the whole body succeeded, and its out parameter
            // replaces MsgErr.
            if (result == 0)
            {
                result = StampaFooterPrecontoSuSlipPriinter(out MsgErr);
            }
            // The slip document is closed only on full success; after any earlier failure result
            // carries that failing code back to the caller and no closing is sent.
            if (result == 0)
                result = _sf.Output.driverSlipPrinter.ChiusuraDocumento(ref MsgErr);
            return result;
        }

        /// <summary>
        /// Stampa lo scontrino inserendo anche gli articoli in esenzione
        /// </summary>
        /// <param name="MsgErr"></param>
        /// <returns></returns>
        private int StampaArticoliInEsenzione(out string MsgErr)
        {
            //Variabile che rileva il risultato del tentativo di stampa. Se compreso tra 1 e -20 allora nella stringa MsgErr
            //viene riportato il messaggio riportato dal driver che può riportare una particolare dizione in funzion eell'errore stesso.
            //Se viceversa non comrpesi nell'intervallo 1 e -20 allora il messaggio è di competenza di VisualRetail la stringa MsgErr 
            // deve essere interpretato come codice di errore e quindi da matchare con quanto letto sulla tabella MESSAGGI.
            //Può assumere anche valori fuori dagli intervalli citati, in questo caso il margigne di azione è molto ristretto e nella fase di 
            //gestione dell'errore viene presa per buona la stringa di errore in output
            int result = 0;
            // When the configuration, exemption or transaction-type checks below fail, the method
            // returns 0 without touching the printer, the same value as a successful print.
            MsgErr = String.Empty;

            //Stampo solo se la configurazione prevede la stampa in esenzione
            if (_tcfg.StampaScontrinoArticoliInEsenzione && _IA.Scontrino.EsenzioniPresenti
                && _IA.Scontrino.Header.TipologiaTransazione != TipoTransazione.PrimoPaccoNegativo
                && _IA.Scontrino.Header.TipologiaTransazione != TipoTransazione.SecondoPaccoNegativo)
            {
                //Come in una vera cassa di questo subtotale divideremo solo il primo subtotale in
                //quanto la parte nonfiscale conterrà tutto l'acquisto se c'è un resto.
                bool esegui_sub = true;
                //Questa variabile è utilizza per costruire la riga da stampare
                StringBuilder sbRiga = new StringBuilder(String.Empty, 100);
                //Questa variabile è utilizza per costruire la riga da scrivere sul file RIC###.REP
                StringBuilder ric_tmp = new StringBuilder(String.Empty, 100);

                // The document is opened only when exempt-article printing is enabled, the receipt
                // holds exemptions and the transaction is neither a first nor a second negative
                // parcel; all lines use the non-fiscal width ColonneFPUSctNonFiscale.
                result = _sf.Output.driverFPU.AperturaDocumentoNonFiscale(ref MsgErr);
                if (result == 0)

                    result = StampaIntestazioneSCT(out MsgErr);
                if (result == 0)
                {
                    if (result == 0)
                    {
                        // Every item is visited once in list order, but only those with Validita
                        // Vendita are handled; unlike the pre-bill, the Stampato flag is not
                        // checked here.
                        for (int giro = 0; giro < _IA.Scontrino.ElementiScontrino.Count; giro++)
                        {
                            sbRiga.Clear();
                            ItemSct i = _IA.Scontrino.ElementiScontrino[giro];
                            if (i.Validita == FlagValidita.Vendita)
                            {
                                // The printer status is queried before every sold item; a nonzero
                                // status breaks out of the for loop directly, without calling
                                // VisualizzaErrore, and the document is then not closed.
                                result = _sf.Output.driverFPU.StatusRequest(ref MsgErr);
                                if (result != 0)
                                    break;
                                switch (i.Tipo)
                                {
                                    // The header item triggers a three-line banner: a row of
                                    // asterisks, the centred title framed by asterisks within the
                                    // width minus 2, and another row of asterisks.
                                    case "HeaderSct":
                                        if (result == 0)
                                        {
                                            sbRiga.Clear();
                                            sbRiga.AppendLine("*".PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale, '*'));
                                            result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                                        }

                                        if (result == 0)
                                        {
                                            sbRiga.Clear();
                                            sbRiga.Append(
                                                String.Format("*{0}*",
                                                StruttureDati.CommonElements.Centratura("ARTICOLI ESENTI IVA", _sf.Output.driverFPU.ColonneFPUSctNonFiscale - 2)));
                                            result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                                        }

                                        // A failure in the first two banner lines leaves the
                                        // switch here; the check after the switch then shows the
                                        // error and ends the loop.
                                        if (result != 0)
                                            break;

                                        sbRiga.Clear();
                                        sbRiga.AppendLine("*".PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale, '*'));
                                        result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                                        break;
                                    case "ArticoloSct":
                                        ArticoloSct a = (ArticoloSct)i;

                                        //Stampo solo se è il caso di esenzione
                                        if (StruttureDati.CommonElements.EsenzioneIVA(a.AliquotaIva) == false) break;

                                        // Only articles whose VAT rate CommonElements.EsenzioneIVA
                                        // reports as exempt reach this point; the others leave the
                                        // switch without printing.
                                        int lun = 26;
                                        sbRiga.Clear();
                                        if (a.QuantitaVenduta > 1)
                                        {
                                            sbRiga.Append(String.Format("{0} x ", a.QuantitaVenduta.ToString().PadLeft(3, ' ')));
                                        }
                                        // lun is reduced whether or not a prefix was added; with
                                        // quantity 1 or less the builder is empty, so lun stays 26
                                        // and the layout matches the pre-bill.
                                        lun -= sbRiga.Length;
                                        if (a.DescrizioneArticolo.Length > lun)
                                            sbRiga.Append(a.DescrizioneArticolo.Substring(0, lun));
                                        else
                                            sbRiga.Append(a.DescrizioneArticolo.PadRight(lun));
                                        sbRiga.Append(a.PrezzoFinale.ToString("###,##0.00").PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale - 26));
                                        result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                                        break;
                                    case "PagamentoSct":
                                        // esegui_sub makes the boxed "PAGAMENTI" heading appear
                                        // once, before the first payment line; it is cleared only
                                        // when all three heading lines printed, and a heading
                                        // failure also skips that payment line.
                                        if (esegui_sub)
                                        {
                                            if (result == 0)
                                            {
                                                sbRiga.Clear();
                                                sbRiga.AppendLine("-".PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale, '-'));
                                                result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                                            }

                                            if (result == 0)
                                            {
                                                sbRiga.Clear();
                                                sbRiga.AppendLine(
                                                    "|" +
                                                    StruttureDati.CommonElements.Centratura("PAGAMENTI", _sf.Output.driverFPU.ColonneFPUSctNonFiscale - 2) +
                                                    "|");
                                                result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                                            }

                                            if (result == 0)
                                            {
                                                sbRiga.Clear();
                                                sbRiga.AppendLine("-".PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale, '-'));
                                                result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                                            }

                                            if (result == 0) esegui_sub = false;
                                        }

                                        if (result != 0) break;

                                        sbRiga.Clear();
                                        PagamentoSct p = (PagamentoSct)i;
                                        if (p.DescrizionePagamento.Length > 26)
                                            sbRiga.Append(p.DescrizionePagamento.Substring(0, 26));
                                        else
                                            sbRiga.Append(p.DescrizionePagamento.PadRight(26));
                                        sbRiga.Append(p.AmmontarePagamento.ToString("###,##0.00").PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale - 26));
                                        result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                                        break;
                                    case "TrailerSct":
                                        TrailerSct t = (TrailerSct)i;

                                        // The trailer prints a rule and four totals, exempt
                                        // subtotal, fiscal subtotal, transaction total and change,
                                        // each as a 26-character label and a right-aligned amount,
                                        // each attempted only if all previous lines succeeded.
                                        if (result == 0)
                                        {
                                            sbRiga.Clear();
                                            sbRiga.AppendLine("-".PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale, '-'));
                                            result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                                        }

                                        if (result == 0)
                                        {
                                            sbRiga.Clear();
                                            sbRiga.Append("TOT.ESENTE".PadRight(26));
                                            // The two subtotals come from the receipt, while the
                                            // global total and the change come from the trailer
                                            // item being printed.
                                            sbRiga.Append(this._IA.Scontrino.SubTotaleNONFiscale.ToString("###,##0.00")
                                                .PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale - 26));
                                            result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                                        }

                                        if (result == 0)
                                        {
                                            sbRiga.Clear();
                                            sbRiga.Append("TOT.FISCALE".PadRight(26));
                                            sbRiga.Append(this._IA.Scontrino.SubTotaleFiscale.ToString("###,##0.00")
                                                .PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale - 26));
                                            result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                                        }

                                        if (result == 0)
                                        {
                                            sbRiga.Clear();
                                            sbRiga.Append("TOT.GLOBALE".PadRight(26));
                                            sbRiga.Append(t.TotaleTransazione.ToString("###,##0.00")
                                                .PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale - 26));
                                            result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                                        }
                                        
                                        if (result == 0)
                                        {
                                            sbRiga.Clear();
                                            sbRiga.Append("RESTO".PadRight(26));
                                            sbRiga.Append(t.Resto.ToString("###,##0.00")
                                                .PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale - 26));
                                            result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                                        }
                                        break;
                                    default:
                                        break;
                                }
                            }

                            // Any nonzero code from a case is shown through VisualizzaErrore and
                            // stops the loop; the result check that follows then skips closing the
                            // document.
                            if (result != 0)
                            {
                                VisualizzaErrore((IDMsg)result, true);
                                break;
                            }
                        }
                    }
                    
                    //Se tutte le precedenti operazioni sono andate a buon fine tento di effettuare la chiusura fiscale effettiva
                    if (result == 0)
                    {
                        // The non-fiscal document is closed only when every line and every status
                        // request succeeded.
                        result = _sf.Output.driverFPU.ChiusuraDocumentoNonFiscale(ref MsgErr);

                        // The cash drawer is opened after closing only when the driver's runtime
                        // type is exactly DriverFPUSky; the return code of that call is not stored
                        // in result.
                        if (
                            result == 0 
                            && 
                            _sf.Output.driverFPU.GetType() == typeof(VisualRetail.DriverPeriferiche.FPU.DriverFPUSky)
                           )
                            _sf.Output.driverFPU.AperturaCassetto(ref MsgErr);
                    }
                }
            }
            // Returns 0 on success or when nothing had to be printed, otherwise the first failing
            // code from the driver or from the header helper.
            return result;
        }

        /// <summary>
        /// Verifica se il resto dovuto su un pagamento con ticket deve essere stampato come buono acquisto
        /// </summary>
        /// <returns></returns>
        private bool EsegiStampaRestoTicket()
        {
            // All conditions must hold: the option is enabled, the fiscal receipt is closed, the
            // transaction is not a negative parcel, change is positive, cash paid is less than the
            // change and ticket payments cover it. Example: change 5.00, cash 2.00, tickets 10.00
            // gives true; with cash 5.00 it gives false.
            bool result = false;
            // Trailer != null is tested before Trailer.Resto, and && short-circuits, so a receipt
            // without a trailer yields false instead of an exception.
            if (_tcfg.ConvertiRestoTicketInBuonoAcquisto
                && _IA.Scontrino.StatoScontrinoFiscale == StatiScontrino.Chiuso
                && _IA.Scontrino.Header.TipologiaTransazione != TipoTransazione.PrimoPaccoNegativo
                && _IA.Scontrino.Header.TipologiaTransazione != TipoTransazione.SecondoPaccoNegativo
                && _IA.Scontrino.Trailer != null
                && _IA.Scontrino.Trailer.Resto > 0
                && _IA.Scontrino.TotalePagamentiContanti < _IA.Scontrino.Trailer.Resto
                && _IA.Scontrino.TotalePagamentiTicket >= _IA.Scontrino.Trailer.Resto)
            {
                result = true;
            }
            return result;
        }
        
        /// <summary>
        /// Stampa l'intestazione dello scontrino
        /// anche su fiscale
        /// </summary>
        /// <param name="MsgErr"></param>
        /// <returns></returns>
        private int StampaIntestazioneSCT(out string MsgErr)
        {
            // Returns 0 when every header row printed, the driver code of the first failing row,
            // or -1 with the exception text in MsgErr.
            int res = 0;
            MsgErr = string.Empty;
            try
            {

                //Questa variabile è utilizza per costruire la riga da stampare
                StringBuilder sbRiga = new StringBuilder(string.Empty, 100);

                //Variabile utilizzata per costruire la riga da trascrivere su file RIC###.REP
                StringBuilder ric_tmp = new StringBuilder(string.Empty, 100);



                //Recupero tutti dati inerenti l'intestazione
                RagSocCfg rag = new RagSocCfg(true);
                //Stampo ognuna delle righe di testata

                foreach (RigaIntestazione ri in rag.RigheIntestazione)
                {
                    // The header rows come from a RagSocCfg built with true; each row becomes one
                    // non-fiscal line, and an empty list prints nothing and returns 0.
                    sbRiga.Clear();
                    // Both branches centre the text on the non-fiscal width; the only difference
                    // is that rows flagged Centrato are trimmed first, so the other rows keep
                    // their leading and trailing spaces inside the centring.
                    if (ri.Centrato)
                        sbRiga.AppendLine(StruttureDati.CommonElements.Centratura(
                            ri.Testo.Trim(),
                            _sf.
                                Output.
                                driverFPU.
                                ColonneFPUSctNonFiscale));
                    else
                        sbRiga.AppendLine(StruttureDati.CommonElements.Centratura(
                            ri.Testo,
                            _sf.
                                Output.
                                driverFPU.
                                ColonneFPUSctNonFiscale));

                    res = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);

                    // The first failing row stops the loop and its code is returned; the document
                    // opened by the caller is not closed here.
                    if (res != 0)
                        break;
                }
            }
            catch (Exception ex)
            {
                // Any exception, for example while loading the header rows, is reported as -1 with
                // the full exception text, stack trace included, in MsgErr.
                res = -1;
                MsgErr = ex.ToString();
            }

            return res;
        }

        /// <summary>
        /// Stampa il footer del preconto
        /// </summary>
        /// <param name="MsgErr"></param>
        /// <returns></returns>
        private int StampaFooterPreconto(out string MsgErr)
        {
            // Follows the same return convention as the header helper: 0, the first failing driver
            // code, or -1 with the exception text.
            int res = 0;
            MsgErr = string.Empty;
            try
            {

                //Questa variabile è utilizza per costruire la riga da stampare
                StringBuilder sbRiga = new StringBuilder(string.Empty, 100);

                //Variabile utilizzata per costruire la riga da trascrivere su file RIC###.REP
                StringBuilder ric_tmp = new StringBuilder(string.Empty, 100);

                //Recupero tutti dati inerenti l'intestazione
                RigheFissePreconto rag = new RigheFissePreconto(true);
                //Stampo ognuna delle righe di testata

                foreach (RigaIntestazione ri in rag.Righe)
                {
                    // Rows with null or empty text are skipped entirely and add no blank line;
                    // rows made only of spaces are still printed.
                    if (!string.IsNullOrEmpty(ri.Testo))
                    {
                        sbRiga.Clear();
                        // Centred rows are trimmed and centred, the others are left-aligned and
                        // padded with spaces to the full width.
                        if (ri.Centrato)
                            sbRiga.AppendLine(StruttureDati.CommonElements.Centratura(
                                ri.Testo.Trim(),
                                _sf.
                                    Output.
                                    driverFPU.
                                    ColonneFPUSctNonFiscale));
                        else
                            sbRiga.AppendLine(ri.Testo.PadRight(
                                _sf.
                                    Output.
                                    driverFPU.
                                    ColonneFPUSctNonFiscale, ' '));

                        res = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);

                        if (res != 0)
                            break;
                    }
                }

                // When DivisioneAllaRomana is set, one share is printed: the fiscal subtotal
                // divided by the divisor, rounded to 2 decimals with Math.Round's default
                // midpoint-to-even rule, so 100.00 over 3 gives 33.33.
                if (_IA.Scontrino.DivisioneAllaRomana != null)
                {
                    // Decimal division by a divisor of 0 throws DivideByZeroException, which the
                    // catch below turns into res = -1.
                    decimal valore_tmp = Math.Round((this._IA.Scontrino.SubTotaleFiscale / (Decimal)this._IA.Scontrino.DivisioneAllaRomana.Divisore), 2);
                    string tmp = string.Format("DIVISIONE CONTO: {0} x {1}", _IA.Scontrino.DivisioneAllaRomana.Divisore, valore_tmp.ToString("#0.00"));
                    // The line "DIVISIONE CONTO: 3 x 33.33" is 26 characters; it is printed whole
                    // when it fits the width, otherwise split after the label into two lines. The
                    // return codes of these calls do not change res.
                    if (tmp.Length <= _sf.Output.driverFPU.ColonneFPUSctNonFiscale)
                        _sf.Output.driverFPU.RigaSctNonFiscale(tmp, ref MsgErr);
                    else
                    {
                        _sf.Output.driverFPU.RigaSctNonFiscale("DIVISIONE CONTO: ", ref MsgErr);
                        _sf.Output.driverFPU.RigaSctNonFiscale(string.Format("{0} x {1}", _IA.Scontrino.DivisioneAllaRomana.Divisore, valore_tmp.ToString("#0.00")), ref MsgErr);
                    }
                }
            }
            catch (Exception ex)
            {
                res = -1;
                MsgErr = ex.ToString();
            }

            return res;
        }

        /// <summary>
        /// Programmo la stampa del ticket restaurant in apertura
        /// </summary>
        private void StampaRestoSuTicketResourant()
        {
            // result and MsgErr are local, so the outcome of this printout is neither returned nor
            // shown; each step below runs only while result is 0.
            int result = 0;
            string MsgErr = string.Empty;
            // Nothing is printed unless EsegiStampaRestoTicket confirms that the change must
            // become a purchase voucher.
            if (EsegiStampaRestoTicket())
            {
                // The voucher value is read from RestoScontrino, not from the trailer's Resto used
                // in the eligibility check.
                decimal restor = _IA.Scontrino.RestoScontrino;

                //Questa variabile è utilizza per costruire la riga da stampare
                StringBuilder sbRiga = new StringBuilder(string.Empty, 100);

                //Variabile utilizzata per costruire la riga da trascrivere su file RIC###.REP
                StringBuilder ric_tmp = new StringBuilder(string.Empty, 100);

                // The voucher is a non-fiscal document: open, shop header, a three-line asterisk
                // banner with "BUONO ACQUISTO", a blank line, the centred value, another blank
                // line, then close.
                result = _sf.Output.driverFPU.AperturaDocumentoNonFiscale(ref MsgErr);
                if (result == 0)
                    result = StampaIntestazioneSCT(out MsgErr);
                if (result == 0)
                {

                    sbRiga.Clear();
                    sbRiga.AppendLine("*".PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale, '*'));
                    //Scrivo la riga sul file di stampa
                    result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);

                }

                if (result == 0)
                {
                    sbRiga.Clear();
                    sbRiga.Append(
                        String.Format("*{0}*",
                        StruttureDati.CommonElements.Centratura("BUONO ACQUISTO", _sf.Output.driverFPU.ColonneFPUSctNonFiscale - 2)));
                    result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                }
               
                if (result == 0)
                {
                    sbRiga.Clear();
                    sbRiga.AppendLine("*".PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale, '*'));
                    result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                }

                // The loop body runs exactly once, printing one line of spaces as wide as the
                // paper.
                for (int giro4 = 0; giro4 < 1; giro4++)
                {
                    if (result == 0)
                    {
                        sbRiga.Clear();
                        result = _sf.Output.driverFPU.RigaSctNonFiscale((" ".PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale, ' ')), ref MsgErr);
                    }
                }
                // The value line, for example "VALORE BUONO: 12.50", is centred on the full
                // non-fiscal width.
                if (result == 0)
                {
                    sbRiga.Clear();
                    sbRiga.Append(
                        StruttureDati.CommonElements.Centratura("VALORE BUONO: " + restor.ToString("###,##0.00"),
                        _sf.Output.driverFPU.ColonneFPUSctNonFiscale)
                        );
                    result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                }
                for (int giro4 = 0; giro4 < 1; giro4++)
                {
                    if (result == 0)
                    {
                        sbRiga.Clear();
                        result = _sf.Output.driverFPU.RigaSctNonFiscale((" ".PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale, ' ')), ref MsgErr);
                    }
                }
                // The voucher is closed only when every line succeeded; otherwise no closing is
                // sent.
                if (result == 0)
                {
                    result = _sf.Output.driverFPU.ChiusuraDocumentoNonFiscale(ref MsgErr);
                }
            }

        }


        /// <summary>
        /// In ogni modo pulisco la cartella delle fatture
        /// </summary>
        private void PulisciWorkingDirFattura()
        {
            try
            {
                // The working folder is BaseDirectory\Fatturazione\WORKING; it is created when
                // missing so that GetFiles does not throw on a fresh install.
                string srcDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Fatturazione", "WORKING");
                if (!Directory.Exists(srcDir))
                    Directory.CreateDirectory(srcDir);
                // Files are listed once before deleting; only top-level files are removed, and
                // subfolders and their contents are left in place.
                List<string> fileList = new List<string>(Directory.GetFiles(srcDir, "*.*"));
                foreach (string filePath in fileList)
                {
                    // A file that cannot be deleted throws and ends the loop, so the files after
                    // it remain; the exception is only logged.
                    File.Delete(filePath);
                }
            }
            catch (Exception ex)
            {
                // Errors are written to the error log and not rethrown, so the caller carries on
                // whatever happened.
                StruttureDati.CommonElements.LogErrori("PulisciWorkingDirFattura: " + ex.ToString());
            }
        }

        /// <summary>
        /// Copio il file da fatturare nella cartella di lavoro
        /// </summary>
        private int CaricaFileFatturaInWorkingDir(string FileDaFatturare, out string msgErr)
        {
            //Copio il file di fattura all'interno della cartella di lavoro in quanto devo manipolarlo!
            int result = 0;
            // Returns 0 when the file was copied, -1 with the exception text in msgErr otherwise.
            msgErr = string.Empty;
            try
            {

                //La cartella dove devono essere esportati i file di fattura
                string srcDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Fatturazione", "WORKING");
                if (!Directory.Exists(srcDir))
                    Directory.CreateDirectory(srcDir);

                // The copy keeps the source file name and overwrites a file of the same name in
                // the folder; the source stays where it is. A null or missing source throws and
                // becomes -1.
                File.Copy(FileDaFatturare, Path.Combine(srcDir, Path.GetFileName(FileDaFatturare)), true);
            }
            catch (Exception ex)
            {
                result = -1;
                msgErr = ex.ToString();
            }
            return result;
        }

        /// <summary>
        /// Carico il cliente che potrebbe salvare i dati fattura secondo le configurazioni
        /// 1 = da salvare, 0 se non lo è, -1 in caso di errore
        /// </summary>
        /// <returns></returns>
        private int RicercaClienteSalvataggioFattura(out ClienteSct dati, out string msgErr)
        {
            // The result is 1 when the chosen customer must have its receipt saved, 0 otherwise
            // and -1 on exception.
            int result = 0;
            msgErr = string.Empty;
            // dati is never null on return: it stays a fresh ClienteSct unless a saving customer
            // is found.
            dati = new ClienteSct();
            try
            {

                // Only fiscal customers that can be invoiced are considered; the query is lazy and
                // is evaluated by both Count() and Last().
                var fatturabili = from cli in _IA.Scontrino.ClientiFiscali
                             where cli.CanFattura == true
                             select cli;

                // Only the last invoiceable customer in list order counts; if its SalvaScontrino
                // is false the result is 0 even when an earlier customer has it true.
                if (fatturabili.Count() > 0 && fatturabili.Last().SalvaScontrino)
                {
                    result++;
                    dati = fatturabili.Last();
                }
            }
            catch (Exception ex)
            {
                result = -1;
                msgErr = ex.ToString();
            }
            return result;
        }

        /// <summary>
        /// Stampa la ricevuta di avvenuta chiusura di uno scontrino da fatturare
        /// 
        /// </summary>
        /// <param name="dati"></param>
        private void StampaRicevutaScontrinoSospeso(ClienteSct dati)
        {
            // Failures are logged rather than returned, since the method has no return value.
            int result = 0;
            string MsgErr = string.Empty;
            try
            {
                
                //Variabile che rileva il risultato del tentativo di stampa. Se compreso tra 1 e -20 allora nella stringa MsgErr
                //viene riportato il messaggio riportato dal driver che può riportare una particolare dizione in funzion eell'errore stesso.
                //Se viceversa non comrpesi nell'intervallo 1 e -20 allora il messaggio è di competenza di VisualRetail la stringa MsgErr 
                // deve essere interpretato come codice di errore e quindi da matchare con quanto letto sulla tabella MESSAGGI.
                //Può assumere anche valori fuori dagli intervalli citati, in questo caso il margigne di azione è molto ristretto e nella fase di 
                //gestione dell'errore viene presa per buona la stringa di errore in output
                //Questa variabile è utilizza per costruire la riga da stampare
                StringBuilder sbRiga = new StringBuilder(String.Empty, 100);
                //Questa variabile è utilizza per costruire la riga da scrivere sul file RIC###.REP
                StringBuilder ric_tmp = new StringBuilder(String.Empty, 100);


                // The receipt follows the voucher layout: open, shop header, asterisk banner with
                // the centred title, a blank line, then customer and receipt details, signature
                // and closing.
                result = _sf.Output.driverFPU.AperturaDocumentoNonFiscale(ref MsgErr);
                if (result == 0)
                    result = StampaIntestazioneSCT(out MsgErr);
                if (result == 0)
                {
                    sbRiga.Clear();
                    sbRiga.AppendLine("*".PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale, '*'));
                    result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                }

                if (result == 0)
                {
                    sbRiga.Clear();
                    sbRiga.Append(
                        String.Format("*{0}*",
                        StruttureDati.CommonElements.Centratura("RICEVUTA SCONTRINO DA FATTURARE", _sf.Output.driverFPU.ColonneFPUSctNonFiscale - 2)));
                    result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                }

                if (result == 0)
                {
                    sbRiga.Clear();
                    sbRiga.AppendLine("*".PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale, '*'));
                    result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                }

                for (int giro4 = 0; giro4 < 1; giro4++)
                {
                    if (result == 0)
                    {
                        sbRiga.Clear();
                        result = _sf.Output.driverFPU.RigaSctNonFiscale((" ".PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale, ' ')), ref MsgErr);
                    }
                }

                // Company name, VAT number and tax code are each centred on their own line behind
                // a fixed label; the values are appended as they are.
                if (result == 0)
                {
                    sbRiga.Clear();
                    sbRiga.Append(
                        StruttureDati.CommonElements.Centratura("RAGIONE SOCIALE: " + dati.RagSoc,
                        _sf.Output.driverFPU.ColonneFPUSctNonFiscale)
                        );
                    result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                }
                if (result == 0)
                {
                    sbRiga.Clear();
                    sbRiga.Append(
                        StruttureDati.CommonElements.Centratura("P.IVA: " + dati.PartitaIVA,
                        _sf.Output.driverFPU.ColonneFPUSctNonFiscale)
                        );
                    result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                }
                if (result == 0)
                {
                    sbRiga.Clear();
                    sbRiga.Append(
                        StruttureDati.CommonElements.Centratura("C.F.: " + dati.CodiceFiscale,
                        _sf.Output.driverFPU.ColonneFPUSctNonFiscale)
                        );
                    result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                }
                // The receipt number and the sale date and time are printed on one centred line,
                // the timestamp with the format dd-MM-yy HH:mm:ss.
                if (result == 0)
                {
                    sbRiga.Clear();
                    sbRiga.Append(
                    String.Format(
                        StruttureDati.CommonElements.Centratura("SCT. " + _IA.Scontrino.Header.NumeroScontrino.ToString() + " DEL " +  _IA.Scontrino.Header.DataOraVendita.ToString("dd-MM-yy HH:mm:ss"),
                        _sf.Output.driverFPU.ColonneFPUSctNonFiscale)
                        ));
                    result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                }

                // The value is the fiscal subtotal with two decimals and no thousands grouping, so
                // 1234.5 prints as 1234.50.
                if (result == 0)
                {
                    sbRiga.Clear();
                    sbRiga.Append(
                    String.Format(
                        StruttureDati.CommonElements.Centratura("VALORE SCONTRINO " + _IA.Scontrino.SubTotaleFiscale.ToString("#0.00"),
                        _sf.Output.driverFPU.ColonneFPUSctNonFiscale)
                        ));
                    result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                }
                if (result == 0)
                {
                    sbRiga.Clear();
                    sbRiga.Append(
                    String.Format(
                        StruttureDati.CommonElements.Centratura("FIRMA",
                        _sf.Output.driverFPU.ColonneFPUSctNonFiscale)
                        ));
                    result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                }
                // The signature line is a row of dots as wide as the paper, passed through
                // Centratura at that same width.
                if (result == 0)
                {
                    sbRiga.Clear();
                    sbRiga.Append(
                    String.Format(
                        StruttureDati.CommonElements.Centratura(".".PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale, '.'),
                        _sf.Output.driverFPU.ColonneFPUSctNonFiscale)
                        ));
                    result = _sf.Output.driverFPU.RigaSctNonFiscale(sbRiga.ToString(), ref MsgErr);
                }
                
                // On success the document is closed; after a failed line the driver message is
                // logged and no closing is sent.
                if (result == 0) result = _sf.Output.driverFPU.ChiusuraDocumentoNonFiscale(ref MsgErr);
                else StruttureDati.CommonElements.LogErrori(MsgErr);
            }
            catch (Exception ex)
            {
                // Exceptions are logged with their full text and not rethrown.
                StruttureDati.CommonElements.LogErrori(ex.ToString());
            }
        }
    }
}
