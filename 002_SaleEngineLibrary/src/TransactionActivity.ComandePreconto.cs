/*
 * Turns the current receipt (_IA.Scontrino) into output for the cash desk. It writes
 * production-station boxes as XML files when no table is active, prints a pre-bill either on the
 * slip printer or as a non-fiscal document on the fiscal printer, and prints a non-fiscal document
 * from MovimentoCassettoSct and PagamentoSct elements. StampaPreconto is the pre-bill entry: it
 * resets the fiscal printer if flagged, asks CanPreconto, connects the slip printer on demand and
 * prints. It then appends a PrecontoSct element and may suspend the receipt on its table or
 * umbrella. The element-printing routines walk ElementiScontrino in order, take only valid
 * elements not yet marked Stampato, and treat a driver result of 0 as success.
 */
using System;
using System.Collections.Generic;
using System.Text;
using CommonLibrary;
using VisualRetail.DriverPeriferiche;
using StruttureDati;
using Microsoft.Win32;
using vrdbInterface;
using vrcorelib;
using System.IO;
using System.Xml.Serialization;
using System.Linq;

namespace SaleEngineLibrary
{
    public partial class TransactionActivity
    {
        /// <summary>
        /// Groups the valid articles of the receipt by production station and, inside each station,
        /// by department. Every station box is then written once per configured copy as an XML file
        /// in the send folder. Articles whose record cannot be read, or whose department has no
        /// production station code, are left out. Nothing is written when the receipt has no
        /// article list.
        /// </summary>
        private void ProduciCPBoxDaScontrino_NO_Tavoli()
        {
            // Taken once, so every box and every copy carries the same timestamp line; the format
            // puts three spaces between the date and the time.
            String data = DateTime.Now.ToString("dd-MM-yyyy   HH:mm");
            string file = string.Empty;

            if (_IA.Scontrino.Articoli != null)
            {
                List<ArticoloSct> lstArt = new List<ArticoloSct>();
                // Only valid articles are routed, so lines with any other validity flag never
                // reach a production station.
                lstArt.AddRange((from item in _IA.Scontrino.Articoli where item.Validita == FlagValidita.VALIDO select item).ToList());

                List<Palmare.FromAndroid.CPBox> lstBox = new List<Palmare.FromAndroid.CPBox>();
                String ErrMsg = string.Empty;
                IDMsg vid = IDMsg.OK;

                // per ogni articolo
                foreach (ArticoloSct art in lstArt)
                {
                    Palmare.FromAndroid.Articolo nArt = new Palmare.FromAndroid.Articolo();
                    nArt.Codice = art.CodiceArticolo;
                    nArt.Alfa = art.DescrizioneArticolo;

                    // Only one leading asterisk is removed, so "**PIZZA" becomes "*PIZZA".
                    if (nArt.Alfa.StartsWith("*"))
                        nArt.Alfa = nArt.Alfa.Substring(1);

                    // For the unit "Pz" the quantity is cut to a whole number with no unit, e.g.
                    // 2.5 gives "2". Any other unit keeps the decimal quantity and appends the
                    // unit, e.g. 0.75 with "Kg" gives "0.75 Kg", with the decimal separator of the
                    // current culture. The unit comparison is case-sensitive, so "pz" takes the
                    // second branch.
                    nArt.Qta = (art.UM.CompareTo("Pz") == 0) ? Math.Truncate(art.QuantitaVenduta).ToString() : art.QuantitaVenduta.ToString() + " " + art.UM;

                    // Variants are the receipt elements of exactly type VarianteArtSct whose
                    // progressive number is listed in the article's LinkedItem. They keep the
                    // order of ElementiScontrino, and a progressive listed twice in LinkedItem
                    // yields that variant twice.
                    var query = (from va in _IA.Scontrino.ElementiScontrino
                                 where va.GetType() == typeof(VarianteArtSct)
                                 join lnk in art.LinkedItem
                                 on va.ProgressivoNelloScontrino equals lnk
                                 select va);

                    foreach (VarianteArtSct varianti in query)
                    {
                        // The price modifier is sent as a whole number of hundredths, truncated
                        // toward zero: 1.50 becomes "150", 0.255 becomes "25" and -0.255 becomes
                        // "-25".
                        nArt.varianti.ListaVarianti.Add(new Palmare.FromAndroid.Variante()
                        {
                            Codice = varianti.CodiceVariante,
                            AlfaVariante = varianti.DescrizioneVariante,
                            Prezzo = Math.Truncate(varianti.ModificatorePrezzo * 100).ToString()
                        });
                    }

                    // - da il codice alimentari faccio il lookp di tabella articoli per reperire il reparto
                    // - dal reparto ho le informazioni riguardanti il centro di produzione
                    Articoli art_app = new Articoli();
                    // The article record gives the department, and the department gives the
                    // production station. If the lookup fails, vid is not OK and the article
                    // is left out of every box.
                    _db.LeggiArticolo(art.CodiceArticolo, ref art_app, ref vid);

                    // se il reparto è abikitato alla centro di produzione
                    if (vid == IDMsg.OK && art_app.Reparti.CodiceCProd != null)
                    {
                        // preparo la CPBox
                        Palmare.FromAndroid.CPBox nCPBox = new Palmare.FromAndroid.CPBox()
                        {
                            Codice = art_app.Reparti.CentriDiProduzione.Codice,
                            Alfa = art_app.Reparti.CentriDiProduzione.Descrizione,
                            Ip = art_app.Reparti.CentriDiProduzione.IndirizzoIP,
                            Porta = art_app.Reparti.CentriDiProduzione.PortaTCP,
                            NumeroCopie = art_app.Reparti.CentriDiProduzione.NumCopie,
                        };

                        // The three operator lines appear only when the cashier description is not
                        // blank after trimming; the date line follows in every case.
                        if (_operatore.Descrizione.Trim() != string.Empty)
                        {
                            nCPBox.Intestazione.Add("OPERATORE IN CASSA");
                            nCPBox.Intestazione.Add(_operatore.Descrizione.Trim());
                            nCPBox.Intestazione.Add(" ");
                        }

                        nCPBox.Intestazione.Add(data);

                        // List.Contains and IndexOf use CPBox equality. An article whose station
                        // equals a box already listed therefore joins that box, and the header
                        // built for the new box is discarded.
                        if (!lstBox.Contains(nCPBox))
                        {
                            lstBox.Add(nCPBox);
                        }

                        // preparo il report
                        Palmare.FromAndroid.CPBoxRep nrep = new Palmare.FromAndroid.CPBoxRep()
                        {
                            Codice = (art.Validita == FlagValidita.VOID) ? "-VOID-" + art_app.Reparti.CodiceReparto :
                                                                            art_app.Reparti.CodiceReparto,
                            Alfa = art_app.Reparti.DescrizioneReparto,
                            Fincatura = art_app.Reparti.PreFincaSuCentroDiProduzione,
                            ElencoArt = new List<Palmare.FromAndroid.Articolo>()
                        };

                        // The same rule applies one level down: departments are matched by
                        // CPBoxRep equality inside the station's list. Articles of one department
                        // end up under one entry, and departments appear in the order they are
                        // first seen.
                        if (!lstBox[lstBox.IndexOf(nCPBox)].elencoReparti.Contains(nrep))
                        {
                            lstBox[lstBox.IndexOf(nCPBox)].elencoReparti.Add(nrep);
                        }

                        
                        // Indices are looked up again because nCPBox and nrep may only be equal
                        // to, not the same objects as, the stored entries; the article is appended
                        // to the stored entries.
                        int idOver = lstBox.IndexOf(nCPBox);
                        int idCur = lstBox[idOver].elencoReparti.IndexOf(nrep);

                        lstBox[idOver].elencoReparti[idCur].ElencoArt.Add(nArt);
                    }
                }

                // Each box is written NumeroCopie times, and a count of zero or less writes
                // nothing for that station. For a box named "BAR" with two copies the files are
                // C_PAGAM_BAR_001_<ticks> and C_PAGAM_BAR_002_<ticks>; the tick count keeps files
                // from successive calls apart.
                for (int i = 0; i < lstBox.Count; i++)
                {
                    for (int j = 0; j < lstBox[i].NumeroCopie; j++)
                    {
                        string tmpFile = "C_PAGAM_" + lstBox[i].Alfa + "_" + (j + 1).ToString("000");
                        file = Path.Combine(Palmare.FromAndroid.comanda.SendPath, tmpFile + "_" + DateTime.Now.Ticks.ToString());

                        Palmare.FromAndroid.CPBox.ToXmlFile(lstBox[i], file, out ErrMsg);
                    }
                }
            }
        }

        /// <summary>
        /// Sends the receipt's articles to the production stations only when that option is on. A
        /// nonzero active table number routes through the table-based routine with its second
        /// argument true; table number 0 means no table and uses the grouping routine above.
        /// </summary>
        private void ProduciCPBoxFineScontrino()
        {
            if (_InviaNuoviArticoliACentroDiProduzione)
            {
                Tavolo curTav = elementiGestioneTavoli.IdentificaTavoloAttivo;
                if (curTav.Numero != 0)
                    ProduciCPBoxDaScontrino(curTav, true);
                else
                {
                    ProduciCPBoxDaScontrino_NO_Tavoli();
                }

            }

        }

        #region SlipPrinter
        /// <summary>
        /// StampaIntestazioneSCTSuSlipPriinter
        /// </summary>
        private int StampaIntestazioneSCTSuSlipPriinter(out string MsgErr)
        {
            // Prints the header lines from RagSocCfg on the slip printer, one driver call per
            // line. Returns 0 when all lines print, the driver code of the first failing line, or
            // -1 with the exception text in MsgErr if anything throws.
            int res = 0;
            MsgErr = string.Empty;
            try
            {
                StringBuilder rigaslip = new StringBuilder(string.Empty, 100);
                RagSocCfg SysRscCfg = new RagSocCfg(true);
                for (int i = 0; i < SysRscCfg.RigheIntestazione.Count; i++)
                {
                    rigaslip.Clear();
                    // Both branches centre the text to the slip printer width. The Centrato flag
                    // only decides whether surrounding spaces are trimmed first, and each line
                    // carries its own newline from AppendLine.
                    if (SysRscCfg.RigheIntestazione[i].Centrato)
                        rigaslip.AppendLine(CommonElements.Centratura(SysRscCfg.RigheIntestazione[i].Testo.Trim(), _sf.Output.driverSlipPrinter.ColonneDiStampa));
                    else
                        rigaslip.AppendLine(CommonElements.Centratura(SysRscCfg.RigheIntestazione[i].Testo, _sf.Output.driverSlipPrinter.ColonneDiStampa));
                    res = _sf.Output.driverSlipPrinter.RigaDaStampare(rigaslip.ToString(), true, ref MsgErr);
                    if (res != 0)
                        break;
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
        /// StampaFooterPrecontoSuSlipPriinter
        /// </summary>
        private int StampaFooterPrecontoSuSlipPriinter(out string MsgErr)
        {
            // Prints the fixed pre-bill lines on the slip printer, then, when a split is set, the
            // per-person amount. It returns 0, the driver code of the first failure, or -1 with
            // the exception text.
            int res = 0;
            MsgErr = string.Empty;
            try
            {
                StringBuilder rigaslip = new StringBuilder(string.Empty, 100);
                RigheFissePreconto RigheFP = new RigheFissePreconto(true);
                for (int i = 0; i < RigheFP.Righe.Count; i++)
                {
                    // Null or empty lines are skipped instead of being printed as blank rows.
                    if (!String.IsNullOrEmpty(RigheFP.Righe[i].Testo))
                    {
                        rigaslip.Clear();
                        if (RigheFP.Righe[i].Centrato)
                            rigaslip.AppendLine(CommonElements.Centratura(RigheFP.Righe[i].Testo.Trim(), _sf.Output.driverSlipPrinter.ColonneDiStampa));
                        else
                            rigaslip.AppendLine(CommonElements.Centratura(RigheFP.Righe[i].Testo, _sf.Output.driverSlipPrinter.ColonneDiStampa));
                        res = _sf.Output.driverSlipPrinter.RigaDaStampare(rigaslip.ToString(), true, ref MsgErr);
                        if (res != 0)
                            break;
                    }
                }
                // The split line is attempted only if every fixed line printed, because both
                // branches below require res to be 0.
                if (_IA.Scontrino.DivisioneAllaRomana != null)
                {
                    // Each share is the fiscal subtotal divided by the divisor and rounded to two
                    // decimals: 100.00 over 3 gives 33.33, printed as "DIVISIONE CONTO: 3 x
                    // 33.33". Math.Round on decimal rounds half to even, so 0.125 gives 0.12. A
                    // divisor of zero throws, and the method returns -1.
                    decimal QuantoPagare = Math.Round(_IA.Scontrino.SubTotaleFiscale / _IA.Scontrino.DivisioneAllaRomana.Divisore, 2);
                    rigaslip.Clear();
                    // The "#.00" format drops the leading zero for shares below one, so 0.50
                    // prints as ".50".
                    rigaslip.Append("DIVISIONE CONTO: " + _IA.Scontrino.DivisioneAllaRomana.Divisore.ToString() + " x " + QuantoPagare.ToString("#.00"));

                    // The split line is measured against the slip printer width. When it does
                    // not fit, it is printed as two lines: the label, then "n x amount".
                    if (res == 0 && rigaslip.Length <= _sf.Output.driverSlipPrinter.ColonneDiStampa)
                        res = _sf.Output.driverSlipPrinter.RigaDaStampare(rigaslip.ToString(), true, ref MsgErr);
                    else if (res == 0)
                    {
                        // In the example above the full line is 26 characters. On a 24-column
                        // printer it prints as "DIVISIONE CONTO: " and then "3 x 33.33", the
                        // second line only if the first succeeded.
                        rigaslip.Clear();
                        rigaslip.Append("DIVISIONE CONTO: ");
                        res = _sf.Output.driverSlipPrinter.RigaDaStampare(rigaslip.ToString(), true, ref MsgErr);
                        rigaslip.Clear();
                        rigaslip.Append(_IA.Scontrino.DivisioneAllaRomana.Divisore.ToString() + " x " + QuantoPagare.ToString("#.00"));
                        if (res == 0)
                            res = _sf.Output.driverSlipPrinter.RigaDaStampare(rigaslip.ToString(), true, ref MsgErr);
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

        #endregion SlipPrinter

        /// <summary>
        /// StampaPrelievoVersamentoNONFiscale
        /// </summary>
        private void StampaPrelievoVersamentoNONFiscale()
        {
            // Prints the receipt's elements as a non-fiscal document on the fiscal printer. The
            // header opens the document, a MovimentoCassettoSct prints its description between two
            // dashed rules, payments print as amount lines and the trailer closes it. _InStampa
            // stays true unless the whole run succeeds.
            int res = 0;
            string MsgErr = string.Empty;
            _InStampa = true;
            StringBuilder rigafp = new StringBuilder(string.Empty, 100);
            // When the printer still needs a reset after initFP, nothing is printed and neither
            // flag is cleared.
            if (_FpuNeedReset) initFP();
            if (!_FpuNeedReset)
            {
                for (int i = 0; i < _IA.Scontrino.ElementiScontrino.Count; i++)
                {
                    rigafp.Clear();
                    ItemSct Item = _IA.Scontrino.ElementiScontrino[i];
                    if (Item.Validita == FlagValidita.VALIDO && !Item.Stampato)
                    {
                        // The printer status is checked before each element, and a nonzero status
                        // is handled below as a print failure.
                        res = _sf.Output.driverFPU.StatusRequest(ref MsgErr);
                        if (res == 0)
                        {
                            // Dispatch is on the Tipo string. An element whose Tipo matches no
                            // case prints nothing but is still marked printed below.
                            switch (Item.Tipo)
                            {
                                case "HeaderSct":
                                    res = _sf.Output.driverFPU.AperturaDocumentoNonFiscale(ref MsgErr);
                                    break;
                                case "MovimentoCassettoSct":
                                    MovimentoCassettoSct MovCass = (MovimentoCassettoSct)Item;
                                    // Only the result of the last of the three comment calls is
                                    // kept in res. The rules and the description use the fiscal
                                    // column width, while payment lines use the non-fiscal width.
                                    res = _sf.Output.driverFPU.RigaCommento("-".PadLeft(_sf.Output.driverFPU.ColonneFPUSctFiscale, '-'), ref MsgErr);
                                    res = _sf.Output.driverFPU.RigaCommento(CommonElements.Centratura(MovCass.DescrizioneCausale, _sf.Output.driverFPU.ColonneFPUSctFiscale), ref MsgErr);
                                    res = _sf.Output.driverFPU.RigaCommento("-".PadLeft(_sf.Output.driverFPU.ColonneFPUSctFiscale, '-'), ref MsgErr);
                                    break;
                                case "PagamentoSct":
                                    PagamentoSct Pag = (PagamentoSct)Item;
                                    // Payment lines use a fixed 26-column description, cut or
                                    // padded with spaces, and right-align the amount in the
                                    // remaining columns. With 40 columns, 1234.5 becomes
                                    // "1,234.50" padded to 14 characters, with separators from the
                                    // current culture.
                                    if (Pag.DescrizionePagamento.Length > 26)
                                        rigafp.Append(Pag.DescrizionePagamento.Substring(0, 26));
                                    else
                                        rigafp.Append(Pag.DescrizionePagamento.PadRight(26));
                                    rigafp.Append(Pag.AmmontarePagamento.ToString("###,##0.00").PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale - 26));
                                    res = _sf.Output.driverFPU.RigaSctNonFiscale(rigafp.ToString(), ref MsgErr);
                                    break;
                                case "TrailerSct":
                                    res = _sf.Output.driverFPU.ChiusuraDocumentoNonFiscale(ref MsgErr);
                                    break;
                            }
                        }
                    }
                    // Skipped elements, those not valid or already printed, reach here with res
                    // still 0 and are marked printed as well. A later run of this method therefore
                    // prints nothing for them.
                    if (res == 0)
                        Item.Stampato = true;
                    else
                    {
                        // On failure the error is shown and the loop stops. Earlier elements stay
                        // marked printed, and neither the closing call nor SalvaDATACollection
                        // runs.
                        VisualizzaErrore((IDMsg)res, true);
                        break;
                    }
                }
                if (res == 0)
                {
                    _InStampa = false;
                    _NeedInit = true;
                    // The trailer, when there is one, has already closed the document.
                    if (_IA.Scontrino.Trailer == null)
                        res = _sf.Output.driverFPU.ChiusuraDocumentoNonFiscale(ref MsgErr);
                    // SalvaDATACollection runs whatever the closing call returned.
                    SalvaDATACollection();
                }
            }
        }

        /// <summary>
        /// CanPreconto
        /// </summary>
        private Boolean CanPreconto()
        {
            // Allows a pre-bill only when the receipt is not closed, collected or aligned, the
            // fiscal printer needs no reset, and at least one element besides header and trailer
            // exists. A receipt holding only a HeaderSct and a TrailerSct gives false; the type
            // test is exact, so subclasses of those two count as content.
            Boolean res = false;
            if (_IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.conto_chiuso &&
                _IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.incassato &&
                _IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.allineato &&
                !_FpuNeedReset)
            {
                int count = (from P in _IA.Scontrino.ElementiScontrino where P.GetType() != typeof(HeaderSct) && P.GetType() != typeof(TrailerSct) select P).Count();
                if (count > 0) res = true;
            }
            return res;
        }

        /// <summary>
        /// StampaPreconto
        /// </summary>
        private void StampaPreconto()
        {
            // initFP runs first so that CanPreconto sees the updated _FpuNeedReset flag.
            if (_FpuNeedReset) initFP();
            if (CanPreconto())
            {
                String MsgErr = string.Empty;
                int res = 0;
                // The slip printer is connected on demand. If the connection fails, the pre-bill
                // is not printed and the error is shown below.
                if ((_sf.Output.SlipPrinterAttiva) && (!_sf.Output.driverSlipPrinter.SlipPrinterCollegata))
                {
                    res = _sf.Output.driverSlipPrinter.Collega(ref MsgErr);
                }
                // When no slip printer is active, res is still 0, so the fiscal printer is used.
                if (res == 0)
                {
                    if (_sf.Output.SlipPrinterAttiva)
                        res = PrecontoSuSlipPrinter(out MsgErr);
                    else
                        res = PrecontoSuFpu(out MsgErr);
                }

                if (res != 0)
                {
                    VisualizzaErrore((IDMsg)res, true);
                }
                else
                {
                    // Records the pre-bill as a receipt element with the next progressive number
                    // and a snapshot of the amount still due. It is added before any suspension
                    // below.
                    PrecontoSct sPre = new PrecontoSct
                    {
                        DataOraVendita = DateTime.Now,
                        ProgressivoNelloScontrino = _IA.Scontrino.ProgressivoSCTAttuale + 1,
                        RimanenzaTransazione = _IA.Scontrino.RimanenzaDaPagare,
                        Validita = FlagValidita.VALIDO
                    };
                    _IA.Scontrino.AddItemSct(sPre);

                    Tavolo cTav = elementiGestioneTavoli.IdentificaTavoloAttivo;

                    // Suspension follows the pre-bill only when configured and the bill is not
                    // being divided. An active table takes precedence, otherwise an active
                    // umbrella is used; with neither, the receipt is left as it is.
                    if (_tcfg.SospendiScontrinoDopoPreconto && !_DivisioneConto)
                    {
                        if (cTav.Numero != 0)
                        {
                            // allineo il calcolo del conto direttamente sul TD X2P
                            SospendiScontrino(cTav);
                        }
                        else
                        {
                            Ombrellone cOmb = elementiGestioneOmbrelloni.IdentificaOmbrelloneAttivo;
                            if (cOmb.Numero != 0)
                            {
                                // allineo il calcolo del conto direttamente sul TD X2P
                                SospendiScontrino(cOmb);
                            }
                        }
                    }
                    // The bill-request file for the active table's room and number is deleted
                    // after a successful pre-bill, even when no table is active and the number is
                    // 0.
                    string file = Palmare.FromAndroid.richiestaconto.FileRichiestaConto(cTav.Sala, cTav.Numero);

                    if (File.Exists(file))
                        File.Delete(file);
                }
            }
        }

        #region stampa_preconto
        /// <summary>
        /// PrecontoSuFpu
        /// </summary>
        private int PrecontoSuFpu(out string MsgErr)
        {
            // Builds the pre-bill as a non-fiscal document on the fiscal printer. It prints an
            // optional header, the reason of the last recall, a dashed rule and an "EURO" heading,
            // one line per valid unprinted element, the amount still to pay, the footer and the
            // close call. It returns 0 on success, otherwise a nonzero driver code.
            int res = 0;
            MsgErr = string.Empty;
            StringBuilder preconto = new StringBuilder(string.Empty, 100);
            res = _sf.Output.driverFPU.AperturaDocumentoNonFiscale(ref MsgErr);
            // The header is printed only when the configuration asks for it on pre-bills.
            if (res == 0 && _tcfg.StampaIntestazioneSuPreconto)
                res = StampaIntestazioneSCT(out MsgErr);

            if (res == 0)
            {
                // When the receipt holds RichiamoSct elements, only the Motivazione of the last
                // one is printed, under a dashed rule. The rule's result is overwritten by the
                // reason call, and both are overwritten at the next rule.
                var richieste = (from r in _IA.Scontrino.ElementiScontrino where r.GetType() == typeof(RichiamoSct) select r);

                if (richieste.Count() > 0)
                {
                    preconto.Clear();
                    preconto.AppendLine("-".PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale, '-'));
                    res = _sf.Output.driverFPU.RigaSctNonFiscale(preconto.ToString(), ref MsgErr);
                    preconto.Clear();
                    preconto.Append(((RichiamoSct)richieste.Last()).Motivazione);
                    res = _sf.Output.driverFPU.RigaSctNonFiscale(preconto.ToString(), ref MsgErr);
                }

                preconto.Clear();
                preconto.AppendLine("-".PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale, '-'));
                res = _sf.Output.driverFPU.RigaSctNonFiscale(preconto.ToString(), ref MsgErr);
                if (res == 0)
                {
                    preconto.Clear();
                    // "EURO" is right-aligned to the full non-fiscal width, above the amount
                    // column.
                    preconto.Append("EURO".PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale));
                    res = _sf.Output.driverFPU.RigaSctNonFiscale(preconto.ToString(), ref MsgErr);
                }

                if (res == 0)
                {
                    for (int i = 0; i < _IA.Scontrino.ElementiScontrino.Count; i++)
                    {
                        preconto.Clear();
                        ItemSct Item = _IA.Scontrino.ElementiScontrino[i];
                        // This loop never sets Stampato, so running the method again prints the
                        // same lines.
                        if (Item.Validita == FlagValidita.VALIDO && !Item.Stampato)
                        {
                            // Stampo tutte le righe dello scontrino - Strano ma vero - Quando stampo manualmente un articolo non 
                            // allarga la descrizione e quindi la data non e sistemata alla fine della prima riga ma dopo viene centrato
                            res = _sf.Output.driverFPU.StatusRequest(ref MsgErr);
                            if (res != 0)
                                break;
                            switch (Item.Tipo)
                            {
                                case "ArticoloSct":
                                    ArticoloSct Art = (ArticoloSct)Item;

                                    // The description field is 26 columns minus any quantity
                                    // prefix. A quantity above 1 adds a prefix such as "  2 x "
                                    // (six characters), leaving 20 for the description. A quantity
                                    // of 1 or less gets no prefix and the full 26 columns, and the
                                    // price is right-aligned in the remaining columns.
                                    int descVenditaSize = 26;
                                    if (Art.QuantitaVenduta > 1)
                                        preconto.Append(Art.QuantitaVenduta.ToString().PadLeft(3, ' ') + " x ");

                                    descVenditaSize -= preconto.Length;

                                    if (Art.DescrizioneArticolo.Length > descVenditaSize)
                                        preconto.Append(Art.DescrizioneArticolo.Substring(0, descVenditaSize));
                                    else
                                        preconto.Append(Art.DescrizioneArticolo.PadRight(descVenditaSize));

                                    preconto.Append(Art.PrezzoFinale.ToString("###,##0.00").PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale - 26));

                                    res = _sf.Output.driverFPU.RigaSctNonFiscale(preconto.ToString(), ref MsgErr);
                                    // Variant descriptions are wrapped into comment lines at the
                                    // fiscal column width and printed after the article, each only
                                    // while earlier calls succeeded.
                                    foreach (String curString in CommonElements.RigheCommentoVariazione(_sf.Output.driverFPU.ColonneFPUSctFiscale, 
                                        CommonElements.CaricaDescrizioneVarianti(Art,_IA.Scontrino,false)))
                                    {
                                        if (res == 0)
                                            res = _sf.Output.driverFPU.RigaSctNonFiscale(curString, ref MsgErr);
                                    }
                                    break;


                                case "VuotoSct":
                                    VuotoSct Vuoto = (VuotoSct)Item;
                                    if (Vuoto.Quantita > 1)
                                        preconto.Append(Vuoto.Quantita.ToString().PadLeft(3, ' ') + " x ");

                                    // As for the articles, the quantity prefix shrinks the
                                    // description column.
                                    int descVuotoSize = 26 - preconto.Length;
                                    if (Vuoto.DescrizioneVuoto.Length > descVuotoSize)
                                        preconto.Append(Vuoto.DescrizioneVuoto.Substring(0, descVuotoSize));
                                    else
                                        preconto.Append(Vuoto.DescrizioneVuoto.PadRight(descVuotoSize));

                                    if (Vuoto.Validita == FlagValidita.VOID)
                                        preconto.Append(((-1) * Vuoto.ValoreFinale).ToString("###,##0.00").PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale - 26));
                                    else
                                        preconto.Append(Vuoto.ValoreFinale.ToString("###,##0.00").PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale - 26));

                                    res = _sf.Output.driverFPU.RigaSctNonFiscale(preconto.ToString(), ref MsgErr);
                                    break;

                                case "ResomerceSct":
                                    ResomerceSct Resoa = (ResomerceSct)Item;
                                    // Returned goods show a negated quantity in the prefix, e.g. 2
                                    // becomes " -2 x ", and a negated price.
                                    if (Resoa.QuantitaVenduta > 1)
                                        preconto.Append((-1 * Resoa.QuantitaVenduta).ToString().PadLeft(3, ' ') + " x ");

                                    int descResoSize = 26 - preconto.Length;
                                    if (Resoa.DescrizioneArticolo.Length > descResoSize)
                                        preconto.Append(Resoa.DescrizioneArticolo.Substring(0, descResoSize));
                                    else
                                        preconto.Append(Resoa.DescrizioneArticolo.PadRight(descResoSize));

                                    preconto.Append(((-1) * Resoa.PrezzoFinale).ToString("###,##0.00").PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale - 26));
                                    res = _sf.Output.driverFPU.RigaSctNonFiscale(preconto.ToString(), ref MsgErr);
                                    break;

                                // Payments use the same 26-column layout as in the non-fiscal
                                // movement routine.
                                case "PagamentoSct":
                                    PagamentoSct Pag = (PagamentoSct)Item;
                                    if (Pag.DescrizionePagamento.Length > 26)
                                        preconto.Append(Pag.DescrizionePagamento.Substring(0, 26));
                                    else
                                        preconto.Append(Pag.DescrizionePagamento.PadRight(26));
                                    preconto.Append(Pag.AmmontarePagamento.ToString("###,##0.00").PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale - 26));
                                    res = _sf.Output.driverFPU.RigaSctNonFiscale(preconto.ToString(), ref MsgErr);
                                    break;
                                case "ScontoSct":
                                    // Discounts print their total negated, while surcharges print
                                    // their total as stored.
                                    ScontoSct Sct = (ScontoSct)Item;
                                    if (Sct.DescrizioneSconto.Length > 26)
                                        preconto.Append(Sct.DescrizioneSconto.Substring(0, 26));
                                    else
                                        preconto.Append(Sct.DescrizioneSconto.PadRight(26));
                                    preconto.Append(((-1) * Sct.TotaleSconto).ToString("###,##0.00").PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale - 26));
                                    res = _sf.Output.driverFPU.RigaSctNonFiscale(preconto.ToString(), ref MsgErr);
                                    break;
                                case "MaggiorazioneSct":
                                    MaggiorazioneSct Mgs = (MaggiorazioneSct)Item;
                                    if (Mgs.DescrizioneMaggiorazione.Length > 26)
                                        preconto.Append(Mgs.DescrizioneMaggiorazione.Substring(0, 26));
                                    else
                                        preconto.Append(Mgs.DescrizioneMaggiorazione.PadRight(26));
                                    preconto.Append(Mgs.TotaleMaggiorazione.ToString("###,##0.00").PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale - 26));
                                    res = _sf.Output.driverFPU.RigaSctNonFiscale(preconto.ToString(), ref MsgErr);
                                    break;

                            }
                        }
                        // The first failure is shown to the user here and ends the loop.
                        if (res != 0)
                        {
                            VisualizzaErrore((IDMsg)res, true);
                            break;
                        }
                    }
                }
                if (res == 0)
                {
                    preconto.Clear();
                    preconto.AppendLine("-".PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale, '-'));
                    res = _sf.Output.driverFPU.RigaSctNonFiscale(preconto.ToString(), ref MsgErr);

                    if (res == 0)
                    {
                        preconto.Clear();
                        // The total line is the DaPagare message text with a colon, padded to 26
                        // columns, followed by RimanenzaDaPagare right-aligned like the prices.
                        preconto.Append((_messaggi.Messaggio(IDMsg.DaPagare) + ":").PadRight(26));
                        preconto.Append(_IA.Scontrino.RimanenzaDaPagare.ToString("###,##0.00").PadLeft(_sf.Output.driverFPU.ColonneFPUSctNonFiscale - 26));
                        res = _sf.Output.driverFPU.RigaSctNonFiscale(preconto.ToString(), ref MsgErr);
                    }
                }
            }
            // The footer and the closing of the non-fiscal document run only if every earlier step
            // returned 0.
            if (res == 0)
                res = StampaFooterPreconto(out MsgErr);
            if (res == 0)
                res = _sf.Output.driverFPU.ChiusuraDocumentoNonFiscale(ref MsgErr);

            return res;
        }
        #endregion
    }
}
