/*
 * Runs the operator's end-of-day and closing commands: the daily closure on the fiscal printer,
 * summary and takings-split reports, the ECR statistics reset, the cash drawer, the credit reset,
 * and the end, void, free discharge and suspension of the current receipt. RichiediRapporto drains
 * the numeric keys queued in _codaTasti through ElaboraSequenzaNumerica and dispatches on the
 * resulting string. The report methods return 0 on success, a driver or loader code on failure, or
 * 99999 after an exception, and the caller casts that code to IDMsg. The closure and
 * statistics-reset paths trace a header and trailer pair into _IA.Scontrino and then save it. The
 * end-of-receipt paths clear _NeedInit, _UltimoEAN and _InviaNuoviArticoliACentroDiProduzione
 * before telling the touch screen the till is open again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using StruttureDati;
using vrdbInterface;
using VisualRetail.DriverPeriferiche.Tastiere;
using VisualRetail.DriverPeriferiche.FPU;

namespace SaleEngineLibrary
{
    /// <summary>
    /// Gestisce la traduzione dei messaggi di attività dell'operatore
    /// in messaggi di attività per la libreria
    /// </summary>
    public partial class TransactionActivity
    {
        /// <summary>
        /// Richiedo chiusura giornaliera al RG
        /// </summary>
        private int ChiusuraGiornaliera(out string msgErr)
        {
            int ris = 0;
            msgErr = string.Empty;
            try
            {
                // The driver call comes first, and the trace below is written only when it returns
                // 0, so a refused closure adds nothing to the receipt data. The configured
                // AzzeraStatEcrInChiusura flag goes to the driver with the closure request.
                ris = _sf.Output.driverFPU.ChiusuraGiornaliera(_tcfg.AzzeraStatEcrInChiusura,out msgErr);
                if (ris == 0)
                {
                    List<ItemSct> listToTrace = new List<ItemSct>();
                    // The progressive is listToTrace.Count + 1, read while the list is still
                    // empty, so the header gets 1 and the trailer below gets 2. The till number is
                    // the slave's LastECRNumber from DatiSlave[0] on a SLAVE network and "1"
                    // otherwise.
                    listToTrace.Add(new HeaderSct()
                    {
                        ProgressivoNelloScontrino = listToTrace.Count + 1,
                        DataOraVendita = DateTime.Now,
                        Validita = FlagValidita.Valido,
                        Cassa = _Rete.CfgRete == CommonElements.TipoRete.SLAVE ? _Rete.DatiSlave[0].LastECRNumber.ToString() : "1",
                        TipologiaTransazione = TipoTransazione.AzzeramentoFPU,
                    });
                    // The trailer carries zero paid, zero total and zero change, so the closure
                    // record adds no amount to the takings.
                    listToTrace.Add(new TrailerSct()
                    {
                        ProgressivoNelloScontrino = listToTrace.Count + 1,
                        DataOraVendita = DateTime.Now,
                        Validita = FlagValidita.Valido,
                        TotalePagato = 0,
                        TotaleTransazione = 0,
                        Resto = 0
                    });
                    // The pair goes through the same receipt object as sales and is saved by
                    // SalvaDATACollection before CancellaDCWork runs. If saving throws,
                    // CancellaDCWork is never reached.
                    _IA.Scontrino.AddItems(listToTrace.ToArray(), true);
                    SalvaDATACollection();
                    CancellaDCWork();
                }
            }
            catch (Exception exc)
            {
                // 99999 marks an exception, as distinct from a driver code. The full exception
                // text is both returned in msgErr and written to the error log.
                ris = 99999;
                msgErr = exc.ToString();
                CommonElements.LogErrori(exc.ToString());
            }
            return ris;
        }

        /// <summary>
        /// Rapporto riepilogativo
        /// </summary>
        private int RapportoRiepilogativo(out string msgErr)
        {
            int ris = 0;
            msgErr = string.Empty;
            try
            {
                // Each stage runs only if the previous one returned 0. The receipts are first
                // loaded from the work collection, then aggregated by CaricaDati, then printed. A
                // load failure skips aggregation and printing and returns the loader's code and
                // message.
                StatisticaRiepilogativa rag = new StatisticaRiepilogativa();
                DataCollection dcWork = new DataCollection();
                ris = CommonElements.CaricaScontriniDCWORK(ref dcWork, ref msgErr);
                if(ris == 0)
                    ris = rag.CaricaDati(true, dcWork, out msgErr);
                if (ris == 0)
                {
                    // Printing is reached only after CaricaDati returned 0, so the report is never
                    // printed from a partly loaded statistic.
                    StampaReportRiepilogativo(rag);
                }
            }
            catch (Exception exc)
            {
                ris = 99999;
                msgErr = exc.ToString();
                CommonElements.LogErrori(exc.ToString());
            }
            return ris;
        }

        /// <summary>
        /// Rapporto suddivisione incassi
        /// </summary>
        private int RapportoSuddivisioneIncassi(out string msgErr)
        {
            int ris = 0;
            msgErr = string.Empty;
            try
            {
                // Follows the same load, aggregate and print chain as RapportoRiepilogativo, but
                // uses StatisticaSuddivisioneIncassi and its own print method.
                StatisticaSuddivisioneIncassi ris_suddivisione = new StatisticaSuddivisioneIncassi();
                DataCollection dcWork = new DataCollection();
                ris = CommonElements.CaricaScontriniDCWORK(ref dcWork, ref msgErr);
                if (ris == 0)
                    ris = ris_suddivisione.CaricaDati(true, dcWork, out msgErr);
                if (ris == 0)
                    StampaStatisticaSuddivisioneIncassi(ris_suddivisione);
            }
            catch (Exception exc)
            {
                ris = 99999;
                msgErr = exc.ToString();
                CommonElements.LogErrori(exc.ToString());
            }
            return ris;
        }

        /// <summary>
        /// traccio il fatto che ho azzerato le stat ecr
        /// </summary>
        private void LogAzzeraStatECR()
        {
            // The method returns nothing, so an exception is only logged, and RichiediRapporto
            // still shows its normal end message. Unlike ChiusuraGiornaliera, CancellaDCWork is
            // not called, so the work collection is kept after a statistics reset.
            try
            {
                List<ItemSct> listToTrace = new List<ItemSct>();
                // Same numbering as the closure trace: the header gets 1 and the trailer gets 2.
                // The transaction type AzzeramentoStatECR tells this record apart from a daily
                // closure.
                listToTrace.Add(new HeaderSct()
                {
                    ProgressivoNelloScontrino = listToTrace.Count + 1,
                    DataOraVendita = DateTime.Now,
                    Validita = FlagValidita.Valido,
                    Cassa = _Rete.CfgRete == CommonElements.TipoRete.SLAVE ? _Rete.DatiSlave[0].LastECRNumber.ToString() : "1",
                    TipologiaTransazione = TipoTransazione.AzzeramentoStatECR,
                });
                listToTrace.Add(new TrailerSct()
                {
                    ProgressivoNelloScontrino = listToTrace.Count + 1,
                    DataOraVendita = DateTime.Now,
                    Validita = FlagValidita.Valido,
                    TotalePagato = 0,
                    TotaleTransazione = 0,
                    Resto = 0
                });
                _IA.Scontrino.AddItems(listToTrace.ToArray(), true);
                SalvaDATACollection();
            }
            catch (Exception exc)
            {
                CommonElements.LogErrori(exc.ToString());
            }
        }

        /// <summary>
        /// Richiede il rapporto indicato
        /// </summary>
        private void RichiediRapporto()
        {
            // Set only by sequence "99".
            bool RapportoZ = false;
            string sequenza;
            // The sequence is parsed before the receipt-state check, so the key queue is emptied
            // even when the request is then refused.
            IDMsg IDerr = ElaboraSequenzaNumerica(out sequenza);
            bool clearArray = false;
            // Reports are refused while a receipt is in progress, in the RigheInserite or Pagamenti
            // states or still to be printed: the request stops before the sequence is used.
            if (_IA.Scontrino.StatoScontrinoFiscale == StatiScontrino.RigheInserite || 
                _IA.Scontrino.StatoScontrinoFiscale == StatiScontrino.Pagamenti || _InStampa)
            {
                VisualizzaErrore(IDMsg.RapportoConScontrinoInCorso, true);
                return;
            }
            // When a non-digit key was queued, IDerr is not OK and the method ends without showing
            // any message.
            if (IDerr == IDMsg.OK)
            {
                // A report sequence is accepted only while no other programmed sequence is active.
                if (_sequenzaAttiva != Sequenze.Nulla)
                {
                    VisualizzaErrore(IDMsg.SequenzaProgrammaErrata, true);
                    return;
                }
                IDMsg esito = IDMsg.OK;
                string msg = string.Empty;
                // The wait message is shown before any printer call, because the reports below can
                // take a while to print.
                VisualizzaMsg(new string[] { _messaggi.Messaggio(IDMsg.AttenderePrego) }, true, false);
                switch (sequenza)
                {                    
                    // Sequence "99" asks the driver to reset the statistics with
                    // TagClearStats.StampaStat. The reset is traced only when the driver returns
                    // OK.
                    case "99": // Azzeramento stat ecr
                        RapportoZ = true;
                        esito = (IDMsg)_sf.Output.driverFPU.AzzeraStatistiche(TagClearStats.StampaStat, out msg);
                        if (esito == IDMsg.OK)
                            LogAzzeraStatECR();
                        break;                    
                    // The Z report runs the reports enabled in _tcfg in a fixed order:
                    // departments, payments, summary, takings split, ECR statistics. Each runs
                    // only while esito is still OK, and the daily closure runs last, only if every
                    // enabled report succeeded. Example: if only StampaStatPagamentiInChiusura is
                    // set and RapportoPagamenti returns 5, the closure is skipped and the error
                    // for code 5 is shown.
                    case "01": // Rapporto zeta
                        if (esito == IDMsg.OK && _tcfg.StampaStatRepartiInChiusura)
                            esito = (IDMsg)RapportoVenditeReparti(out msg);
                        if (esito == IDMsg.OK && _tcfg.StampaStatPagamentiInChiusura)
                            esito = (IDMsg)RapportoPagamenti(out msg);
                        if (esito == IDMsg.OK && _tcfg.StampaStatRiepilogoIncassiInChiusura)
                            esito = (IDMsg)RapportoRiepilogativo(out msg);
                        if (esito == IDMsg.OK && _tcfg.StampaStatSuddivisioneIncassiInChiusura)
                            esito = (IDMsg)RapportoSuddivisioneIncassi(out msg);
                        if (esito == IDMsg.OK && _tcfg.StampaStatEcrInChiusura)
                            esito = (IDMsg)_sf.Output.driverFPU.StampaStatistiche(out msg);
                        if (esito == IDMsg.OK)
                        {
                            // The flag is read before the closure, but it takes effect only if the
                            // closure also succeeds, because any failure returns before the
                            // clearing step.
                            clearArray = _tcfg.EODClearSctSospesi;
                            esito = (IDMsg)ChiusuraGiornaliera(out msg);
                        }
                        break;
                    case "02": // Rapporto X o Rapporto Y
                        // Sequences "02" and "03" are handled by the fiscal printer driver alone;
                        // nothing is traced in the receipt data.
                        esito = (IDMsg)_sf.Output.driverFPU.LetturaGiornaliera(out msg);
                        break;
                    case "03": // Rapporto Statistiche ECR StampaRapportoSTATECR
                        esito = (IDMsg)_sf.Output.driverFPU.StampaStatistiche(out msg);
                        break; 
                    case "04":// Rapporto limitato articoli
                        // Sequences "04" to "08" each call one report method on its own, with no
                        // closure afterwards.
                        esito = (IDMsg)RapportoVenditeArticoli(out msg);
                        break;
                    case "05":// Rapportolimitato Reparti
                        esito = (IDMsg)RapportoVenditeReparti(out msg);
                        break;
                    case "06":// Rapporto limitato Pagamenti
                        esito = (IDMsg)RapportoPagamenti(out msg);
                        break;
                    case "07":// Rapporto Riepilogativo
                        esito = (IDMsg)RapportoRiepilogativo(out msg);
                        break;
                    case "08":// Rapporto suddivisione incassi per reparto
                        esito = (IDMsg)RapportoSuddivisioneIncassi(out msg);
                        break; 
                    // An unknown sequence does nothing. esito stays OK, so the normal
                    // end-of-report message is still shown.
                    default:
                        break;
                }
                // Every non-zero result, whether from the driver, a report method or an exception,
                // is shown as an IDMsg error, and the clearing and end message are skipped.
                if (esito != IDMsg.OK)
                {
                    VisualizzaErrore(esito, true);
                    return;
                }
                // Open tables and umbrellas are cleared only after a successful Z report with
                // EODClearSctSospesi enabled.
                if(clearArray)
                {
                    elementiGestioneTavoli.ClearAll();
                    elementiGestioneOmbrelloni.ClearAll();
                }

                if (RapportoZ == false)
                    VisualizzaMsg(new string[] { _messaggi.Messaggio(IDMsg.PronunciaScontrino) }, true, false);
                else
                    VisualizzaMsg(new string[] { _messaggi.Messaggio(IDMsg.PronunciaScontrino) }, true, false);
            }
        }

        /// <summary>
        /// Azzera il credito
        /// </summary>
        private void AzzeraCredito()
        {
            string msgerr = string.Empty;
            // The credit-reset key on the touch screen is disabled first, before the database is
            // called, whatever the database result turns out to be.
            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.AttivitàEseguita, (byte)VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.TipoMsg.TastoAzzeraCreditoAbilitato, BitConverter.GetBytes(false));
            InterfacciaDB.RisultatiDB risDB = _db.AzzeraCredito(out msgerr);
            // On failure the database's own message is shown instead of the usual prompt.
            if (risDB != InterfacciaDB.RisultatiDB.NoError)
            {
                VisualizzaMsg(new string[] { msgerr.ToString() }, true, true);
                return;
            }
            VisualizzaMsg(new string[] { _messaggi.Messaggio(IDMsg.PronunciaScontrino) }, true, false);
        }

        /// <summary>
        /// Apertura del cassetto
        /// </summary>
        private void ApriCassetto()
        {
            // A null AutorizzaAperturaCassetto means there is no restriction. The drawer is
            // refused only when the operator's flag is set and false.
            bool ris = true;
            if (_operatore.AutorizzaAperturaCassetto != null)
                ris = _operatore.AutorizzaAperturaCassetto.Value;
            if (!ris)
            {
                VisualizzaErrore(IDMsg.AperturaCassettoNonPermessa, true);
                return;
            }
            string msg = string.Empty;
            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.AttivitàEseguita, (byte)VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.TipoMsg.TastoAzzeraCreditoAbilitato, BitConverter.GetBytes(false));
            // The opening message is shown before the driver call, and it is replaced by an error
            // message if the driver returns a non-OK code.
            VisualizzaMsg(new string[] { _messaggi.Messaggio(IDMsg.AperturaCassetto) }, true, false);
            IDMsg risCassetto = (IDMsg)_sf.Output.driverFPU.AperturaCassetto(ref msg);
            if (risCassetto != IDMsg.OK)
                VisualizzaErrore(risCassetto, true);
        }

        /// <summary>
        /// Elabora la sequenza numerica comunicata
        /// </summary>
        /// <param name="SequenzaNumerica">Sequenza numerica su cui si deve agire</param>
        /// <returns>Ritorna se tutto è andato bene o un'errore</returns>
        private IDMsg ElaboraSequenzaNumerica(out string SequenzaNumerica)
        {
            IDMsg retVal = IDMsg.OK;
            // 40 is only the starting capacity, and the builder grows if more digits are queued.
            StringBuilder sb = new StringBuilder(String.Empty, 40);
            SequenzaNumerica = string.Empty;
            try
            {
                // Every queued key is dequeued, including those after a non-digit, so the queue is
                // empty when the loop ends normally. An empty queue returns OK with an empty
                // sequence, which RichiediRapporto's default case treats as no report.
                while (_codaTasti.Count() > 0)
                {
                    ElencoTastiComando tempTC = _codaTasti.Dequeue();

                    switch (tempTC)
                    {
                        case ElencoTastiComando.cZERO:
                            sb.Append("0");
                            break;
                        case ElencoTastiComando.cUNO:
                            sb.Append("1");
                            break;
                        case ElencoTastiComando.cDUE:
                            sb.Append("2");
                            break;
                        case ElencoTastiComando.cTRE:
                            sb.Append("3");
                            break;
                        case ElencoTastiComando.cQUATTRO:
                            sb.Append("4");
                            break;
                        case ElencoTastiComando.cCINQUE:
                            sb.Append("5");
                            break;
                        case ElencoTastiComando.cSEI:
                            sb.Append("6");
                            break;
                        case ElencoTastiComando.cSETTE:
                            sb.Append("7");
                            break;
                        case ElencoTastiComando.cOTTO:
                            sb.Append("8");
                            break;
                        case ElencoTastiComando.cNOVE:
                            sb.Append("9");
                            break;
                        // A non-digit key sets the error but does not stop the loop, and retVal is
                        // never set back to OK afterwards.
                        default:
                            retVal = IDMsg.SequenzaProgrammaErrata;
                            break;
                    }
                    // The output is refreshed after each key only while no error has been seen, so
                    // it keeps the digits read before the first non-digit. Example: the keys 0, 1,
                    // cC, 5 give SequenzaProgrammaErrata with SequenzaNumerica "01".
                    if (sb.Length > 0 && retVal == IDMsg.OK)
                        SequenzaNumerica = sb.ToString();
                }
            }
            catch (Exception exc)
            {
                retVal = IDMsg.ErroreGenerico;
                CommonElements.LogErrori(exc.ToString());
            }
            return retVal;
        }

        /// <summary>
        /// Inizializza scontrino che prevede uno stato variabile durante la sua creazione
        /// </summary>
        public void BeginFiscal()
        {
            // While the receipt is being built, the touch screen labels the function key CHIUDI,
            // disables credit reset and is told the till is closed. EndFiscal, ScaricoLibero and
            // VoidTransaction send CassaAperta to undo this.
            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.EtichettaTastoFunzione, (byte)VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.NumeroTasto.CHIUDI, Encoding.ASCII.GetBytes("CHIUDI"));
            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.AttivitàEseguita, (byte)VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.TipoMsg.TastoAzzeraCreditoAbilitato, BitConverter.GetBytes(false));
            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.AttivitàEseguita, (byte)VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.TipoMsg.CassaChiusa, BitConverter.GetBytes(true));
            // These are default values. The receipt numbers start at 1 and are replaced below when
            // the stored receipts or the printer can be read. Negozio and MFFpu are fixed
            // literals.
            HeaderSct _mySct = new HeaderSct()
            {
                Cassa = _Rete.CfgRete == CommonElements.TipoRete.SLAVE ? _Rete.DatiSlave[0].LastECRNumber.ToString() : "1",
                CodiceOperatore = _operatore.Codice,
                DescrizioneOperatore = _operatore.Descrizione,
                DataOraVendita = DateTime.Now,
                Negozio = "0001",
                MFFpu = "xxx",
                NumeroScontrino = 1,
                NumeroScontrinoProgressivo = 1,
                ProgressivoNelloScontrino = 1,
                TipologiaTransazione = TipoTransazione.Transazione,
                Validita = FlagValidita.Valido,
                Visualizzato = false,
                Stampato = false
            };
            DataCollection dc = new DataCollection();
            string errMsg = string.Empty;
            // The Vendite folder under the application base directory is created if missing,
            // before dcwork.xml is read from it.
            string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory,"Vendite");
            if (!Directory.Exists(path))
                Directory.CreateDirectory(path);
            // When dcwork.xml loads (result 0), the progressive number is the count of stored
            // receipts plus one; for example, 12 stored receipts give 13. If loading fails, it
            // stays at 1.
            if (dc.Carica(Path.Combine(path, "dcwork.xml"), ref errMsg) == 0)
                _mySct.NumeroScontrinoProgressivo = dc.ElencoScontrini.Count() + 1;
            int NumScontrinoLetto = 0;
            // The fiscal number is the printer's last fiscal receipt number plus one. If the
            // driver call fails, it stays at 1.
            int ris = _sf.Output.driverFPU.NumeroUltimoScontrinoFiscale(ref NumScontrinoLetto,ref errMsg);
            if(ris == 0)
                _mySct.NumeroScontrino = NumScontrinoLetto + 1;
            // The header is added before any article, so it becomes the first element of the
            // receipt.
            _IA.Scontrino.AddItemSct(_mySct);
        }

        /// <summary>
        /// Inizia pagamento
        /// </summary>
        public void BeginPaiment()
        {
        }

        /// <summary>
        /// Releases the active table on the master only when the till runs as a SLAVE, and returns
        /// 0 in every other case. If the table number is 0, no message is sent, ris stays 0 and the
        /// local table state is still reset.
        /// </summary>
        private int OperazioniEndFiscalSlave(object o, out string errMsg)
        {
            int ris = 0;
            errMsg = string.Empty;
            try
            {
                if (_Rete.CfgRete == CommonElements.TipoRete.SLAVE)
                {
                    if (_TavoloAttivo.Numero != 0)
                    {
                        vrcorelib.StruttureDati.Rete_MASTER_SLAVE.LiberaTavoloDaSlave libtavolo = new vrcorelib.StruttureDati.Rete_MASTER_SLAVE.LiberaTavoloDaSlave(
                            _Rete.DatiSlave[0],
                            _TavoloAttivo.Sala.ToString(),
                            _TavoloAttivo.Numero.ToString());
                        // The result of sending the release request decides whether the local
                        // table is reset or kept.
                        ris = libtavolo.Invia(out errMsg);
                    }                        
                    if (ris == 0)
                    {
                        _TavoloAttivo.Inizializza();
                        elementiGestioneTavoli.CancellaFileTavoloAttivo();
                    }
                    else
                    {
                        // On failure the error is both logged and shown, and the local table stays
                        // set. ScaricoLibero and VoidTransaction then do nothing, because they
                        // need a 0 result.
                        CommonElements.LogErrori("ERRORE LiberaOggettoOccupatoSlaveMode: " + errMsg);
                        VisualizzaErrore(IDMsg.ImpossibileLiberareTavoloInServerRemoto, true);
                    }

                }
            }
            catch (Exception exc)
            {
                // An exception gives -1, not the 99999 used by the report methods, and only
                // exc.Message is kept, not the full stack.
                ris = -1;
                errMsg = exc.Message;
                CommonElements.LogErrori("ERRORE LiberaOggettoOccupatoSlaveMode: " + exc.Message);
                VisualizzaErrore(IDMsg.ErroreGenerico, true);
            }

            return ris;
        }

        /// <summary>
        /// Termina uno scontrino fiscale in corso
        /// </summary>
        public void EndFiscal()
        {
            StringBuilder sb = new StringBuilder();
            // The change block is 40 dashes, then a 40-character line: the Resto label cut or
            // padded to 26 characters, the euro sign, and the amount right-aligned in 13
            // characters.
            sb.AppendLine("-".PadLeft(40, '-'));
            string testoResto = _messaggi.Messaggio(IDMsg.Resto);
            if (testoResto.Length > 26)
                sb.Append(testoResto.Substring(0, 26));
            else
                sb.Append(testoResto.PadRight(26));
            sb.Append('€');
            // The "###,##0.00" format always shows two decimals and groups thousands using the
            // current culture. Example: 1234.5 becomes "1,234.50" under an English culture and is
            // padded on the left to 13 characters.
            sb.Append(_IA.Scontrino.RestoScontrino.ToString("###,##0.00").PadLeft(13));
            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.Descrizione, (byte)VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.TipoAscii.VisualizzaTotaliCasse, Encoding.UTF8.GetBytes(sb.ToString()));
            ProduciCPBoxFineScontrino();
            // The trailer takes the next progressive after the current one, the subtotal as the
            // transaction total, and the change from the receipt. TotalePagato is not set here.
            TrailerSct finalSCT = new TrailerSct()
            {
                DataOraVendita = DateTime.Now,
                ProgressivoNelloScontrino = _IA.Scontrino.ProgressivoSCTAttuale + 1,
                TotaleTransazione = _IA.Scontrino.SubTotale,
                Validita = FlagValidita.Valido,
                Resto = _IA.Scontrino.RestoScontrino,
            };
            _IA.Scontrino.AddItemSct(finalSCT);
            // The occupied table or umbrella is released after the trailer is added. CassaAperta
            // then reverses the CassaChiusa sent by BeginFiscal.
            LiberaOggettoOccupato(true);
            _NeedInit = true;
            _UltimoEAN = string.Empty;
            _InviaNuoviArticoliACentroDiProduzione = false;
            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.AttivitàEseguita, (byte)VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.TipoMsg.CassaAperta, BitConverter.GetBytes(true));
        }

        /// <summary>
        /// Effettua lo scarico libero della transazione in corso
        /// </summary>
        private void ScaricoLibero()
        {
            string errMsg = string.Empty;
            // Everything happens only if the slave-side table release returned 0. Otherwise the
            // receipt is left exactly as it was.
            if (OperazioniEndFiscalSlave(null, out errMsg) == 0)
            {
                // Unlike VoidTransaction, no trailer is added and no line is marked NonValido: the
                // receipt is simply reinitialised.
                _IA.Scontrino.Init();
                VisualizzaMsg(new string[] { string.Empty, string.Empty }, true, true);  // cancello eventuali messaggi di errore
                LiberaOggettoOccupato(true);
                VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.AttivitàEseguita, (byte)VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.TipoMsg.CassaChiusa, BitConverter.GetBytes(true));
                VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.AttivitàEseguita, (byte)VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.TipoMsg.TastoAzzeraCreditoAbilitato, BitConverter.GetBytes(false));
                // The field cleared with the cC key is reset too, along with the shared receipt
                // flags, before the till is signalled open.
                Clear(ElencoTastiComando.cC);
                _NeedInit = true;
                _UltimoEAN = string.Empty;
                _InviaNuoviArticoliACentroDiProduzione = false;
                RichiamaDeltaSCT();
                VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.AttivitàEseguita, (byte)VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.TipoMsg.CassaAperta, BitConverter.GetBytes(true));
                // The stored receipt file is deleted last, after the receipt has been
                // reinitialised and the till signalled open.
                Scontrino.CancellaFileScontrin();
            }
        }

        /// <summary>
        /// Annulla la transazione in corso
        /// </summary>
        private void VoidTransaction()
        {
            string errMsg = string.Empty;
            if (OperazioniEndFiscalSlave(null, out errMsg) == 0)
            {
                string testoAnnullo = _messaggi.Messaggio(IDMsg.Annullato);
                VisualizzaMsg(new string[] { testoAnnullo, string.Empty }, true, true);
                StringBuilder sb = new StringBuilder();
                sb.AppendLine("-".PadLeft(40, '-'));
                // Same layout as the change block: 40 dashes, the label cut or padded to 26
                // characters, and 40 dashes again.
                if (testoAnnullo.Length > 26)
                    sb.AppendLine(testoAnnullo.Substring(0, 26));
                else
                    sb.AppendLine(testoAnnullo.PadRight(26));
                sb.AppendLine("-".PadLeft(40, '-'));
                VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.Descrizione, (byte)VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.TipoAscii.VisualizzaTotaliCasse, Encoding.UTF8.GetBytes(sb.ToString()));
                // Every element already in the receipt, including its header, is marked NonValido.
                // The trailer below is NonValido too, so the voided sale is kept but flagged as a
                // whole.
                for (int idx = 0; idx < _IA.Scontrino.ElementiScontrino.Count; idx++)
                {
                    _IA.Scontrino.ElementiScontrino[idx].Validita = FlagValidita.NonValido;
                }
                TrailerSct finalSCT = new TrailerSct()
                {
                    DataOraVendita = DateTime.Now,
                    ProgressivoNelloScontrino = _IA.Scontrino.ProgressivoSCTAttuale + 1,
                    TotaleTransazione = _IA.Scontrino.SubTotale,
                    Validita = FlagValidita.NonValido,
                    Resto = _IA.Scontrino.RestoScontrino,
                };
                _IA.Scontrino.AddItemSct(finalSCT);
                LiberaOggettoOccupato(true);
                _NeedInit = true;
                _UltimoEAN = string.Empty;
                _InviaNuoviArticoliACentroDiProduzione = false;
                // RichiamaDeltaSCT runs after the invalid trailer is added and the object
                // released, and before the till is signalled open.
                RichiamaDeltaSCT();
                VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.AttivitàEseguita, (byte)VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.TipoMsg.CassaAperta, BitConverter.GetBytes(true));
            }
        }

        /// <summary>
        /// Sospende la transazione in corso rendendo il conto corrente
        /// accessibile da parte di altri operatori
        /// </summary>
        private void SuspendTransaction()
        {
            // ris starts as OK. The table branch is tried before the umbrella branch, and if
            // neither is set no suspended file is written, but the rest of the suspension still
            // runs.
            IDMsg ris = IDMsg.OK;
            if (ris == IDMsg.OK)
            {
                if (_TavoloAttivo.Tavolosettato)
                {
                    string fileName = elementiGestioneTavoli.FileTavoloOccupato(_TavoloAttivo.Sala, _TavoloAttivo.Numero);
                    // The backward scan skips trailing TrailerSct and SospensioneSct items. If the
                    // first other item from the end is a PrecontoSct, the pre-bill file name
                    // replaces the occupied-table one. Example: header, article, preconto,
                    // sospensione gives the pre-bill file; header, article, sospensione gives the
                    // occupied file.
                    for (int idx = _IA.Scontrino.ElementiScontrino.Count - 1; idx >= 0; idx--)
                    {
                        if (_IA.Scontrino.ElementiScontrino[idx].GetType() == typeof(StruttureDati.PrecontoSct))
                        {
                            fileName = elementiGestioneTavoli.FileTavoloPreConto(_TavoloAttivo.Sala, _TavoloAttivo.Numero);
                            break;
                        }
                        else if (_IA.Scontrino.ElementiScontrino[idx].GetType() == typeof(TrailerSct) || _IA.Scontrino.ElementiScontrino[idx].GetType() == typeof(SospensioneSct))
                            continue;
                        else
                            break;
                    }
                    try
                    {
                        // The mutex _sincRicezioneComande is held while the suspended file is
                        // written, and finally releases it even when the write throws.
                        _sincRicezioneComande.WaitOne();
                        // With _SospendiDivisioneConto set, the delta variant of the file is
                        // written. The flag is reset after one use, so the next suspension writes
                        // the full receipt again.
                        if (_SospendiDivisioneConto)
                            ris = elementiGestioneTavoli.CreaFileSCTSospesoDeltaSCT(Scontrino.FileScontrin, fileName);
                        else
                            ris = elementiGestioneTavoli.CreaFileSCTSospeso(Scontrino.FileScontrin, fileName); 
                        _SospendiDivisioneConto = false;
                    }
                    catch (Exception exc)
                    {
                        CommonElements.LogErrori("Sospensione scontrino: " + exc.ToString());
                    }
                    finally
                    {
                        _sincRicezioneComande.ReleaseMutex();
                    }
                }
                else if (_OmbrelloneAttivo.Ombrellonesettato)
                {
                    string fileName = elementiGestioneOmbrelloni.FileOmbrelloneOccupato(_OmbrelloneAttivo.Fila, _OmbrelloneAttivo.Numero);
                    for (int idx = _IA.Scontrino.ElementiScontrino.Count - 1; idx >= 0; idx--)
                    {
                        // The same backward scan as for tables picks between the occupied-umbrella
                        // file and the pre-bill file.
                        if (_IA.Scontrino.ElementiScontrino[idx].GetType() == typeof(StruttureDati.PrecontoSct))
                        {
                            fileName = elementiGestioneOmbrelloni.FileOmbrellonePreConto(_OmbrelloneAttivo.Fila, _OmbrelloneAttivo.Numero);
                            break;
                        }
                        else if (_IA.Scontrino.ElementiScontrino[idx].GetType() == typeof(TrailerSct) || _IA.Scontrino.ElementiScontrino[idx].GetType() == typeof(SospensioneSct))
                            continue;
                        else
                            break;
                    }
                    // The umbrella is freed before its suspended file is created, and no mutex is
                    // taken on this branch.
                    elementiGestioneOmbrelloni.LiberaOmbrellone(_OmbrelloneAttivo.Fila, _OmbrelloneAttivo.Numero);
                    ris = elementiGestioneOmbrelloni.CreaFileSCTSospeso(Scontrino.FileScontrin, fileName);
                }
            }
            // On failure the error is shown and nothing is reset, so the active table or umbrella
            // and the receipt stay as they were.
            if (ris != IDMsg.OK)
            {
                VisualizzaErrore(ris, true);
                return;
            }
            string testoConSospeso = _messaggi.Messaggio(IDMsg.ConSospeso);
            VisualizzaMsg(new string[] { testoConSospeso, string.Empty }, true, true);
            StringBuilder sb = new StringBuilder();
            sb.AppendLine("-".PadLeft(40, '-'));
            if (testoConSospeso.Length > 26)
                sb.AppendLine(testoConSospeso.Substring(0, 26));
            else
                sb.AppendLine(testoConSospeso.PadRight(26));
            // Only the last SospensioneSct is shown. Its reason is cut or padded to 26 characters
            // like the label above it.
            IEnumerable<ItemSct> sospeso = _IA.Scontrino.ElementiScontrino.Where(s => s.GetType() == typeof(SospensioneSct));
            if (sospeso.Count() > 0)
            {
                string testoSosp = ((SospensioneSct)(sospeso.Last())).Motivazione;
                if (testoSosp.Length > 26)
                    sb.AppendLine(testoSosp.Substring(0, 26));
                else
                    sb.AppendLine(testoSosp.PadRight(26));
            }
            sb.AppendLine("-".PadLeft(40, '-'));
            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.Descrizione, (byte)VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.TipoAscii.VisualizzaTotaliCasse, Encoding.UTF8.GetBytes(sb.ToString()));
            // Only HeaderSct items are flagged Sospeso; articles and other items keep their
            // validity.
            for (int idx = 0; idx < _IA.Scontrino.ElementiScontrino.Count; idx++)
            {
                if (_IA.Scontrino.ElementiScontrino[idx].GetType() == typeof(HeaderSct))
                {
                    _IA.Scontrino.ElementiScontrino[idx].Validita = FlagValidita.Sospeso;
                }
            }
            // Both the table and the umbrella are reset, whichever of them was active.
            _TavoloAttivo.Inizializza();
            elementiGestioneTavoli.CancellaFileTavoloAttivo();
            _OmbrelloneAttivo.Inizializza();
            elementiGestioneOmbrelloni.CancellaFileOmbrelloneAttivo();
            _NeedInit = true;
            _UltimoEAN = string.Empty;
            _InviaNuoviArticoliACentroDiProduzione = false;
            // The receipt file is written after the header has been flagged Sospeso, so the saved
            // copy carries the suspended state.
            _IA.Scontrino.ScriviFileScontrin();
            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.AttivitàEseguita, (byte)VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.TipoMsg.CassaAperta, BitConverter.GetBytes(true));
        }

        /// <summary>
        /// Transforma uno scontrino in uno scontrino di nota di credito
        /// </summary>
        public void EffettuaNotaDiCredito()
        {
            // The till-closed signal is sent before the state check.
            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.AttivitàEseguita, (byte)VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.TipoMsg.CassaChiusa, BitConverter.GetBytes(true));
            IDMsg ris = IDMsg.OK;
            // A credit note is allowed only when the receipt is not in the Nuovo, RigheInserite or
            // Pagamenti state.
            if (_IA.Scontrino.StatoScontrinoFiscale == StatiScontrino.Nuovo ||
                _IA.Scontrino.StatoScontrinoFiscale == StatiScontrino.RigheInserite ||
                _IA.Scontrino.StatoScontrinoFiscale == StatiScontrino.Pagamenti)
                ris = IDMsg.SequenzaProgrammaErrata;
            else
            {
                // The header is retyped as StornoDocumento. Then only HeaderSct and ArticoloSct
                // items are kept, in their original order, and every payment, trailer or other
                // item is dropped.
                _IA.Scontrino.Header.TipologiaTransazione = TipoTransazione.StornoDocumento;
                List<ItemSct> listT = new List<ItemSct>();
                for (int idx = 0; idx < _IA.Scontrino.ElementiScontrino.Count; idx++)
                {
                    if (_IA.Scontrino.ElementiScontrino[idx].GetType() == typeof(HeaderSct) ||
                        _IA.Scontrino.ElementiScontrino[idx].GetType() == typeof(StruttureDati.ArticoloSct))
                    {
                        listT.Add(_IA.Scontrino.ElementiScontrino[idx]);
                    }
                }
                _IA.Scontrino.ElementiScontrino = listT;
                if (_IA.Scontrino.StatoScontrinoFiscale == StatiScontrino.Nuovo ||
                    _IA.Scontrino.StatoScontrinoFiscale == StatiScontrino.RigheInserite ||
                    _IA.Scontrino.StatoScontrinoFiscale == StatiScontrino.Pagamenti)
                    ris = IDMsg.SequenzaProgrammaErrata;
                else // prelevo tutte le descrizioni
                {
                    for (int idx = 0; idx < _IA.Scontrino.ElementiScontrino.Count; idx++)
                    {
                        if (_IA.Scontrino.ElementiScontrino[idx].GetType() == typeof(StruttureDati.ArticoloSct))
                        {
                            StruttureDati.ArticoloSct art = (StruttureDati.ArticoloSct)_IA.Scontrino.ElementiScontrino[idx];
                            // Each kept article is shown as a return with its code, description
                            // and final price, together with the receipt's piece count and
                            // subtotal.
                            VisualizzaReso(
                                false,
                                new ResomerceSct()
                                {
                                    CodiceArticolo = art.CodiceArticolo,
                                    DescrizioneArticolo = art.DescrizioneArticolo,
                                    PrezzoFinale = art.PrezzoFinale
                                },
                                _IA.Scontrino.ContatorePezzi,
                                _IA.Scontrino.SubTotale);
                        }
                    }
                    // The remaining amount to pay becomes the set price before EffettuaPagamento
                    // is called.
                    _PrezzoImpostato = _IA.Scontrino.RimanenzaDaPagare;
                    EffettuaPagamento();
                }
            }
            if (ris != IDMsg.OK)
                VisualizzaErrore(ris, true);
        }

        /// <summary>
        /// Deletes leftover comanda files for table t from the handheld's work and send folders.
        /// The name pattern is C_S&lt;sala&gt;_T&lt;numero&gt;_*.*, so sala 2 and table 15 give
        /// C_S2_T15_*.*, which does not match table 150. Table number 0 deletes nothing.
        /// </summary>
        private void PulisciComande(Tavolo t)
        {
            if (t.Numero != 0)
            {
                string filetoDelete = "C_S" + t.Sala.ToString() + "_T" + t.Numero.ToString() + "_*.*";
                if (Directory.Exists(Palmare.FromAndroid.comanda.WorkPath))
                {

                    // Only the top folder is searched, and each file is logged to the comande log
                    // before it is deleted. A missing folder is skipped.
                    string[] files = Directory.GetFiles(Palmare.FromAndroid.comanda.WorkPath, filetoDelete, SearchOption.TopDirectoryOnly);
                    foreach (string file in files)
                    {
                        string logToWrite = "PULIZIA COMANDE RICEVUTE MA NON PROCESSATE : " + file;
                        CommonElements.LogErrori(CommonElements.NOME_LOG_INFO_COMANDE, logToWrite);
                        File.Delete(file);
                    }

                }
                if (Directory.Exists(Palmare.FromAndroid.comanda.SendPath))
                {
                    // The send folder is cleaned the same way, with its own log text.
                    string[] files = Directory.GetFiles(Palmare.FromAndroid.comanda.SendPath, filetoDelete, SearchOption.TopDirectoryOnly);
                    foreach (string file in files)
                    {
                        string logToWrite = "PULIZIA COMANDE  PRONTE PER LA SPEDIZIONE MA RIMASTE APPESE : " + file;
                        CommonElements.LogErrori(CommonElements.NOME_LOG_INFO_COMANDE, logToWrite);
                        File.Delete(file);
                    }
                }

            }
        }
    }
}
