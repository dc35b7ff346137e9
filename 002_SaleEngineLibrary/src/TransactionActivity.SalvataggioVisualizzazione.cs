/*
 * Closes and records a sale: it releases the table or umbrella a transaction occupied, opens
 * cash-in, cash-out and credit-recovery receipts, appends the finished receipt to XML sale files,
 * prunes old daily files, deducts sold stock and prepaid cards, and books credit payments. The
 * receipt in _IA.Scontrino is the shared state. The Begin methods add its header, SalvaDC
 * renumbers it and hands it to AggiornaSituazioneCredito, and VisualizzaOutput marks its elements
 * as shown. Stock deduction runs under a system-wide named mutex, so concurrent callers take
 * turns. The other Visualizza methods draw prompts on the cashier display and touch screen, and
 * each returns a display error when the customer display channel is closed or its cable is
 * disconnected.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Linq;
using System.Text;
using StruttureDati;

using CommonLibrary;
using vrcorelib.StruttureDati.Rete_MASTER_SLAVE;
using System.Threading;




namespace SaleEngineLibrary
{
    public partial class TransactionActivity
    {
        #region VARIABILI PRIVATE

        #endregion 

        /// <summary>
        /// Releases whatever the transaction was occupying. If the bill is being split and the
        /// delta file exists, the table is freed and its occupied file is overwritten with that
        /// delta file, so the rest of the bill stays attached to it. When no table number is set,
        /// the umbrella gets the same treatment. In that branch the active table and umbrella are
        /// not reset. Otherwise both are freed, reset and their active files deleted, and both
        /// split files are removed. A number of 0 means no table or umbrella is active.
        /// </summary>
        private void LiberaOggettoOccupato(bool FineTransazione)
        {
            if (FineTransazione)
            {
                // Only at the end of the transaction are the table's orders cleared; a partial
                // release keeps them.
                PulisciComande(this._TavoloAttivo);
            }

            if (_DivisioneConto && System.IO.File.Exists(CommonElements.FileDeltaSctConto))
            {
                if (_TavoloAttivo.Numero != 0)
                {
                    elementiGestioneTavoli.LiberaTavolo(_TavoloAttivo.Sala, _TavoloAttivo.Numero);
                    
                    // The third argument true lets the copy replace an existing occupied file
                    // instead of throwing.
                    System.IO.File.Copy(
                        CommonElements.FileDeltaSctConto,
                        elementiGestioneTavoli.FileTavoloOccupato(_TavoloAttivo.Sala, _TavoloAttivo.Numero), true
                        );
                }
                else if (this._OmbrelloneAttivo.Numero != 0)
                {
                    elementiGestioneOmbrelloni.LiberaOmbrellone(this._OmbrelloneAttivo.Fila, this._OmbrelloneAttivo.Numero);
                    System.IO.File.Copy(
                        CommonElements.FileDeltaSctConto,
                        elementiGestioneOmbrelloni.FileOmbrelloneOccupato(this._OmbrelloneAttivo.Fila, this._OmbrelloneAttivo.Numero),
                        true);
                }
            }
            else
            {
                if (_TavoloAttivo.Numero != 0)
                {
                    
                    elementiGestioneTavoli.LiberaTavolo(_TavoloAttivo.Sala, _TavoloAttivo.Numero);
                    // Both database calls run after the table is freed and only when a table
                    // number is set, so an umbrella-only sale skips them.
                    vrdbInterface.appoWorkDB.DividiTavoli(_TavoloAttivo );
                    vrdbInterface.appoWorkDB.PulisciMagazzinoTavolo(_TavoloAttivo.Sala, _TavoloAttivo.Numero);
                }
                // Reset and file deletion run even when no table was active, which leaves a clean
                // state for the next transaction.
                _TavoloAttivo.Inizializza();
                elementiGestioneTavoli.CancellaFileTavoloAttivo();

                if (_OmbrelloneAttivo.Numero != 0)
                {
                    elementiGestioneOmbrelloni.LiberaOmbrellone(this._OmbrelloneAttivo.Fila, this._OmbrelloneAttivo.Numero);
                }
                _OmbrelloneAttivo.Inizializza();
                elementiGestioneOmbrelloni.CancellaFileOmbrelloneAttivo();

                // Both split files are removed so the next transaction does not pick up a split
                // left over from this one.
                if (System.IO.File.Exists(CommonElements.FileDeltaSctConto))
                    System.IO.File.Delete(CommonElements.FileDeltaSctConto);
                if (System.IO.File.Exists(CommonElements.FilePorzioneConto))
                    System.IO.File.Delete(CommonElements.FilePorzioneConto);
            }
           
        }

        /// <summary>
        /// Starts a cash-out receipt. It signals the touch screen that a sale is opening, then adds
        /// a header stamped with the operator and the current time. All receipt numbers are 1 here;
        /// SalvaDC replaces NumeroScontrinoProgressivo when the receipt is written to dcwork.xml.
        /// </summary>
        public void BeginCashOUT()
        {
            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(EnumTipo.ModPluVendApertura, 2, BitConverter.GetBytes(true));

            HeaderSct hsct = new HeaderSct();
            // On a SLAVE network the register number comes from the first DatiSlave entry, so that
            // list must hold at least one entry; any other configuration uses "1".
            hsct.Cassa = (_Rete.CfgRete == CommonElements.TipoRete.SLAVE) ? _Rete.DatiSlave[0].LastECRNumber.ToString() : "1";
            hsct.CodiceOperatore = _operatore.Codice;
            hsct.DescrizioneOperatore = _operatore.Descrizione;
            hsct.DataOraVendita = DateTime.Now;
            hsct.Negozio = "0001";
            hsct.MFFpu = "xxx";
            hsct.NumeroScontrino = 1;
            hsct.NumeroScontrinoProgressivo = 1;
            hsct.ProgressivoNelloScontrino = 1;
            hsct.TipologiaTransazione = TipoTransazione.CashOUT;
            hsct.Validita = FlagValidita.Valido;
            hsct.Visualizzato = false;
            hsct.Stampato = false;
            this._IA.Scontrino.AddItemSct(hsct);
        }
        /// <summary>
        /// Builds the same header as BeginCashOUT, differing only in the transaction type CashIN.
        /// </summary>
        public void BeginCashIN()
        {
            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(EnumTipo.ModPluVendApertura, 2, BitConverter.GetBytes(true));

            HeaderSct hsct = new HeaderSct();
            hsct.Cassa = (_Rete.CfgRete == CommonElements.TipoRete.SLAVE) ? _Rete.DatiSlave[0].LastECRNumber.ToString() : "1";
            hsct.CodiceOperatore = _operatore.Codice;
            hsct.DescrizioneOperatore = _operatore.Descrizione;
            hsct.DataOraVendita = DateTime.Now;
            hsct.Negozio = "0001";
            hsct.MFFpu = "xxx";
            hsct.NumeroScontrino = 1;
            hsct.NumeroScontrinoProgressivo = 1;
            hsct.ProgressivoNelloScontrino = 1;
            hsct.TipologiaTransazione = TipoTransazione.CashIN;
            hsct.Validita = FlagValidita.Valido;
            hsct.Visualizzato = false;
            hsct.Stampato = false;
            this._IA.Scontrino.AddItemSct(hsct);
        }
        /// <summary>
        /// Builds a credit-recovery header with type Recupero. Apart from the type, it matches
        /// BeginCashIN except that no operator description is copied.
        /// </summary>
        public void BeginRecuperoCrediti()
        {
            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(EnumTipo.ModPluVendApertura, 2, BitConverter.GetBytes(true));

            HeaderSct hsct = new HeaderSct();
            hsct.Cassa = (_Rete.CfgRete == CommonElements.TipoRete.SLAVE) ? _Rete.DatiSlave[0].LastECRNumber.ToString() : "1";
            hsct.CodiceOperatore = _operatore.Codice;

            
            hsct.DataOraVendita = DateTime.Now;
            hsct.Negozio = "0001";
            hsct.MFFpu = "xxx";
            hsct.NumeroScontrino = 1;
            hsct.NumeroScontrinoProgressivo = 1;
            hsct.ProgressivoNelloScontrino = 1;
            hsct.TipologiaTransazione = TipoTransazione.Recupero;
            hsct.Validita = FlagValidita.Valido;
            hsct.Visualizzato = false;
            hsct.Stampato = false;
            this._IA.Scontrino.AddItemSct(hsct);
        }
        /// <summary>
        /// Salva il data collection chiuso sul file dcwork ed anche sul file giornaliero delle vendite
        /// </summary>
        private void SalvaDATACollection()
        {

            // dcwork.xml must be written first. That save sets the progressive number on the
            // header, so the daily file then stores the receipt with the same number.
            try
            {
                SalvaDC("dcwork.xml");

                // The daily file name is "SC", then the date as day, month and two-digit year (six
                // digits), then ".xml". CencellaDataCollectionVecchi builds the same pattern to
                // decide which files to keep.
                SalvaDC("SC" + DateTime.Today.ToString("ddMMyy") + ".xml");
                // Queueing the sale for sending runs on a background task, so saving does not wait
                // for it. The catch below only covers starting the task; an exception thrown
                // inside it stays on the task.
                Task task = new Task(() =>
                {
                    AccodaDatiVenditeDaInviare(_IA.Scontrino);
                });
                task.Start();
            }
            catch (Exception ex)
            {
                CommonElements.LogErrori(ex.ToString());
            }
        }
        /// <summary>
        /// Appends the current receipt to the named file in the Vendite folder under the program
        /// directory. If Carica does not return 0, nothing is saved and its error is logged.
        /// </summary>
        private void SalvaDC(string NomeFileDC)
        {
            try
            {
                StruttureDati.DataCollection dc = new StruttureDati.DataCollection();
                string er = string.Empty;

                // The Vendite folder sits under the application base directory and is created on
                // demand, so the first save works even when the folder does not yet exist.
                string appoFilePath = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Vendite");
                if (!System.IO.Directory.Exists(appoFilePath))
                {
                    System.IO.Directory.CreateDirectory(appoFilePath);
                }

                // This is how the receipt is appended: Carica reads the existing list, and Salva
                // writes the whole list back with one more entry.
                if (dc.Carica(System.IO.Path.Combine(appoFilePath, NomeFileDC), ref er) == 0)
                {
                    // This comparison ignores case. For example, with four receipts already in
                    // dcwork.xml the header gets progressive number 5, so the number counts
                    // receipts in the working file.
                    if (NomeFileDC.ToUpper().CompareTo("dcwork.xml".ToUpper()) == 0)
                    {
                        HeaderSct hsct = this._IA.Scontrino.Header;
                        hsct.NumeroScontrinoProgressivo = dc.ElencoScontrini.Count() + 1;
                        this._IA.Scontrino.Header = hsct;
                    }
                    dc.ElencoScontrini.Add(this._IA.Scontrino);
                    dc.Salva(System.IO.Path.Combine(appoFilePath, NomeFileDC));
                   
                    // Unlike the check above, this comparison is case-sensitive. Credit is booked
                    // only on the dcwork.xml save, so the second save, to the daily file, does not
                    // record it again.
                    if (NomeFileDC.CompareTo("dcwork.xml") == 0)
                    {
                        this.AggiornaSituazioneCredito();
                    }
                }
                else
                {
                    CommonElements.LogErrori("Scontrino non salvato in " + NomeFileDC + ": " + er);
                }
            }
            catch (Exception ex)
            {
                CommonElements.LogErrori(ex.ToString());
            }
        }
        /// <summary>
        /// Cancellazione file
        /// </summary>
        private void CancellaDCWork()
        {
            try
            {

                // The folder is created if absent before dcwork.xml is deleted from it; errors
                // from the delete itself are swallowed by CancellaFile.
                string appoFilePath = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Vendite");
                if (!System.IO.Directory.Exists(appoFilePath))
                {
                    System.IO.Directory.CreateDirectory(appoFilePath);
                }

                string CDPath = System.IO.Path.Combine(appoFilePath, "dcwork.xml");
                CancellaFile(CDPath);
            }
            catch (Exception ex)
            {

                CommonElements.LogErrori(ex.ToString());
            }
        }

        /// <summary>
        /// Deletes a file and discards any exception, so callers never see a failure; File.Delete
        /// does nothing when the file is already missing.
        /// </summary>
        private void CancellaFile(string file)
        {
            try
            {
                System.IO.File.Delete(file);
            }
            catch (Exception ex)
            {
                ex.ToString();
            }
        }

        /// <summary>
        /// Deletes daily sale files (SC*.xml in Vendite) outside the retention window. Kept names
        /// run from numeroGiorni days ago up to today inclusive, so numeroGiorni = 3 keeps four
        /// names: today and the three days before. Any other file matching SC*.xml is deleted, even
        /// one whose name is not a date. With 0, only today's file survives. A negative value makes
        /// days negative, the loop never runs, and every SC*.xml file is deleted. Exceptions are
        /// discarded.
        /// </summary>
        private void CencellaDataCollectionVecchi(int numeroGiorni)
        {
            try
            {
                DateTime fromDate = DateTime.Today;
                DateTime toDate = DateTime.Today.AddDays(numeroGiorni * -1);

                // days equals numeroGiorni here because both dates come from DateTime.Today, which
                // carries no time part.
                TimeSpan ts = new TimeSpan(fromDate.Ticks - toDate.Ticks);
                long days = (long)ts.TotalDays;
                List<string> fileDaTenere = new List<string>();
                string appoFilePath = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Vendite");
                if (!System.IO.Directory.Exists(appoFilePath))
                {
                    System.IO.Directory.CreateDirectory(appoFilePath);
                }
                // Counting down from days to 0 adds toDate plus i, so the list covers toDate
                // through today.
                for (long i = days; i >= 0; i--)
                {
                    fileDaTenere.Add(System.IO.Path.Combine(appoFilePath, "SC" + toDate.AddDays(i).ToString("ddMMyy") + ".xml"));
                }

                List<string> existedDC = new List<string>(System.IO.Directory.GetFiles(appoFilePath, "SC*.xml").ToList());
                List<string> fileDelOK = new List<string>();

                // Except compares full paths with ordinary string equality, so case matters. The
                // paths line up because both lists are built from the same folder path.
                fileDelOK = existedDC.Except(fileDaTenere.Select(dcok => dcok)).Select(dc => { return dc; }).ToList();

                foreach (var item in fileDelOK)
                {
                    System.IO.File.Delete(item);
                }
            }
            catch (Exception ex)
            {
                ex.ToString();
            }
        }

        /// <summary>
        /// Deducts the receipt's stock and prepaid cards, serialized through a mutex named
        /// mSincScaricoMagazzino. Because the mutex is named, every process on the machine that
        /// opens the same name shares it, not only threads of this process. Receipts of type
        /// Effettuato deduct nothing.
        /// </summary>
        private void ScaricaMagazzino(Scontrino sct)
        {
            try
            {
                // The mutex is created on first use and then reused. false means it is not owned
                // on creation, so the WaitOne below is what takes it.
                if (_mSincScaricoMagazzino == null)
                {
                    //Il mutex è una primitiva di comunicazione fra thread o processi, assegnata a una risorsa.
                    //Il primo thread che tenta l'accesso nel codice aziona il mutex e acquisisce il controllo sulla risorsa.
                    //Gli altri thread, quindi, devono attendere che il primo li rilasci.
                    _mSincScaricoMagazzino = new Mutex(false, "mSincScaricoMagazzino");

                }
                _mSincScaricoMagazzino.WaitOne();

                // Returning here still passes through finally, so the mutex is released.
                if (sct.Header.TipologiaTransazione == TipoTransazione.Effettuato) return;

                // The three deductions run in order. Any exception stops the remaining ones and is
                // logged.
                this.ScaricaArticoliSenzaVarianti(sct);
                this.ScaricaArticoliConVarianti(sct);
                this.ScaricaCartePrepagate(sct);

            }
            catch (Exception ex)
            {
                CommonElements.LogErrori(ex.ToString());
            }
            finally
            {
                // Release runs on every path after WaitOne, including errors in the deductions.
                _mSincScaricoMagazzino.ReleaseMutex();
            }
        }

        /// <summary>
        /// Groups the valid lines flagged for stock deduction and without variants by product code
        /// and sums their sold quantities. The whole map then goes to the database in one call: two
        /// lines of product A with 2 and 1 pieces give A → 3. A database failure is logged, not
        /// thrown, so the next deduction still runs.
        /// </summary>
        private void ScaricaArticoliSenzaVarianti(Scontrino sct)
        {
            IEnumerable<IGrouping<string, ArticoloSct>> elenco =
                (from art in sct.Articoli.Where(art => art.Validita == FlagValidita.Valido && art.ScaricoMagazino && !art.GestisciVarianti)
                 group art by art.CodiceProdotto);

            var dictionary = new Dictionary<string, decimal>();

            foreach (var art in elenco)
            {
                string appoCodice = art.Key;


                decimal qta = 0;
                foreach (var item in art)
                {
                    qta = qta + item.QuantitaVenduta;
                }
                if (!dictionary.ContainsKey(appoCodice))
                {
                    dictionary.Add(appoCodice, qta);
                }
                else
                {
                    dictionary[appoCodice] += qta;
                }
            }

            {
                string er = string.Empty;
                // The call is made even when the map is empty, for example for a receipt with no
                // stock-tracked lines.
                if (_db.ScaricaQtaMagazino(dictionary, ref er) != vrdbInterface.InterfacciaDB.RisultatiDB.OK)
                {

                    CommonElements.LogErrori(er);
                }
            }
        }

        /// <summary>
        /// Works like ScaricaArticoliSenzaVarianti for lines that manage variants, but groups by
        /// article code instead of product code and uses the variant stock call. For example, lines
        /// for article X with 1 and 4 pieces give X → 5.
        /// </summary>
        private void ScaricaArticoliConVarianti(Scontrino sct)
        {
            //se scarico magazzino con varianti

            IEnumerable<IGrouping<string, ArticoloSct>> elenco =
                (from art in sct.Articoli.Where(art => art.Validita == FlagValidita.Valido && art.ScaricoMagazino && art.GestisciVarianti)
                 group art by art.CodiceArticolo);

            var dictionary = new Dictionary<string, decimal>();

            foreach (var art in elenco)
            {
                string appoCodice = art.Key;

                decimal qta = 0;
                foreach (var item in art)
                {
                    qta = qta + item.QuantitaVenduta;
                }

                if (!dictionary.ContainsKey(appoCodice))
                {
                    dictionary.Add(appoCodice, qta);
                }
                else
                {
                    dictionary[appoCodice] += qta;
                }
            }

            {
                string er = string.Empty;
                if (_db.ScaricaQtaVariantiMagazino(dictionary, ref er) != vrdbInterface.InterfacciaDB.RisultatiDB.OK)
                {

                    CommonElements.LogErrori(er);
                }
            }
        }

        /// <summary>
        /// Deducts each valid prepaid card use. A SOMMA card has the paid amount taken from its
        /// balance; any other card type has its article values taken off instead. Each card is sent
        /// separately, and a failure is logged without stopping the others. A receipt with no
        /// prepaid list does nothing.
        /// </summary>
        private void ScaricaCartePrepagate(Scontrino sct)
        {
            string er = string.Empty;
            if (sct.UtilizzoPrepagate != null)
            {
                IEnumerable<CartaPrepagataSct> prepagate =
                        sct.UtilizzoPrepagate.Where(p => p.Validita == FlagValidita.Valido);

                foreach (var cp in prepagate)
                {
                    if (cp.TipologiaCarta == TipoCartaPrepagata.SOMMA)
                    {
                        if (_db.ScaricaSaldoPrepagata(cp.CodiceCarta, cp.ImportoPagato, ref er) != vrdbInterface.InterfacciaDB.RisultatiDB.OK)
                        {
                            CommonElements.LogErrori(er);
                        }
                    }
                    else
                    {
                        if (_db.ScaricaArticoliPrepagata(cp.CodiceCarta, cp.ValoriPerScaricoArticoli, ref er) != vrdbInterface.InterfacciaDB.RisultatiDB.OK)
                        {
                            CommonElements.LogErrori(er);
                        }
                    }
                }
            }

        }


        /// <summary>
        /// Books the credit part of a completed receipt by summing its valid CRED payments:
        /// payments of 10.00 and 5.50 store one movement of 15.50. A total of exactly 0 stores
        /// nothing, while any non-zero total, negative included, is stored. Database failures and
        /// exceptions are only logged.
        /// </summary>
        private void AggiornaSituazioneCredito()
        {
            try
            {
                if (_IA.Scontrino.ScontrinoCompleto && _IA.Scontrino.Pagamenti != null)
                {
                    decimal appoCredito = _IA.Scontrino.Pagamenti
                                                                        .Where(p => p.Validita == FlagValidita.Valido && p.TipoPagamento == TipologiaPagamento.CRED)
                                                                        .Select(p => p.AmmontarePagamento).Sum();

                    if (appoCredito != 0)
                    {
                        string er = string.Empty;
                        if (_db.MemorizzaCredito(appoCredito, ref er) != vrdbInterface.InterfacciaDB.RisultatiDB.OK)
                        {
                            CommonElements.LogErrori("Movimento di credito non registrato: " + er);
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                CommonElements.LogErrori("AggiornaSituazioneCredito:\r\n" + ex.ToString());
            }
        }

        /// <summary>
        /// Shows every element not yet shown, with customer output and corrections both included.
        /// </summary>
        private void VisualizzaOutput()
        {
            VisualizzaOutput(true, true);

        }
        /// <summary>
        /// Visualizza le vendite da visualizzare
        /// </summary>
        private void VisualizzaOutput(bool VisuCLi, bool VisuCorrezioni)
        {
            // Walks the receipt elements in order, draws each one not yet marked as shown, and
            // flags it once its display call returns OK. VisuCLi is passed on to the per-type
            // methods. With VisuCorrezioni false, cancelled elements are not drawn but are still
            // flagged as shown, because retval stays OK. An element type not in the switch is
            // flagged in the same way.
            DelaySoftwareScaduto(false);

            for (int i = 0; i < _IA.Scontrino.ElementiScontrino.Count; i++)
            {
                // Both displays are cleared for every element, including ones already shown,
                // before the check below.
                _sf.Output.driverDplCassiere.Clear_All();
                _sf.Output.driverDplCliente.Clear_All();

                if (!_IA.Scontrino.ElementiScontrino[i].Visualizzato)
                {
                    IDMsg retval = IDMsg.OK;
                    bool first = true;
                    // The loop has no retry limit. While a display call fails, it reports the
                    // error (first is true only on the first attempt) and retries every 50 ms, so
                    // this method waits until the device answers OK.
                    do
                    {
                        // The condition reduces to this: draw the element when corrections are
                        // wanted or when it is not cancelled.
                        if (VisuCorrezioni || _IA.Scontrino.ElementiScontrino[i].Validita != FlagValidita.Annullato && !VisuCorrezioni)
                        {
                            // Tipo must name the element's actual type, because it decides which
                            // cast is applied.
                            switch (_IA.Scontrino.ElementiScontrino[i].Tipo)
                            {
                                case "ArticoloSct":
                                    retval = this.VisualizzaVenditaPLU(VisuCLi, (ArticoloSct)_IA.Scontrino.ElementiScontrino[i], _IA.Scontrino.ContatorePezzi, _IA.Scontrino.SubTotale);
                                    break;
                                case "VuotoSct":
                                    retval = this.VisualizzaVenditaVuoto(VisuCLi, (VuotoSct)_IA.Scontrino.ElementiScontrino[i], _IA.Scontrino.ContatorePezzi, _IA.Scontrino.SubTotale);
                                    break;
                                case "PagamentoSct":
                                    retval = this.VisualizzaPagamento((PagamentoSct)_IA.Scontrino.ElementiScontrino[i]);
                                    break;
                                case "SubTotaleSct":
                                    retval = VisualizzaSubtotale(VisuCLi, (SubTotaleSct)_IA.Scontrino.ElementiScontrino[i]);
                                    break;
                                case "ResomerceSct":
                                    retval = VisualizzaReso(VisuCLi, (ResomerceSct)_IA.Scontrino.ElementiScontrino[i], _IA.Scontrino.ContatorePezzi, _IA.Scontrino.SubTotale);
                                    break;
                                case "ClienteSct":
                                    retval = VisualizzaClienteFattura(VisuCLi, (ClienteSct)_IA.Scontrino.ElementiScontrino[i]);
                                    break;
                                case "ScontoSct":
                                    retval = VisualizzaSconto(VisuCLi, (ScontoSct)_IA.Scontrino.ElementiScontrino[i], _IA.Scontrino.ContatorePezzi, _IA.Scontrino.SubTotale);
                                    break;
                                case "MaggiorazioneSct":
                                    retval = VisualizzaMaggiorazione(VisuCLi, (MaggiorazioneSct)_IA.Scontrino.ElementiScontrino[i], _IA.Scontrino.ContatorePezzi, _IA.Scontrino.SubTotale);
                                    break;
                                case "RiferimentoASct":
                                    retval = VisualizzaRiferimentoSCT((RiferimentoASct)_IA.Scontrino.ElementiScontrino[i]);
                                    break;
                                case "NoteFineScontrino":
                                    retval = VisualizzaNoteSCT((NoteFineScontrino)_IA.Scontrino.ElementiScontrino[i]);
                                    break;
                                case "ContoAllaRomana":
                                    retval = VisualizzaContoAllaRomana((ContoAllaRomana)_IA.Scontrino.ElementiScontrino[i]);
                                    break;
                            }
                        }
                        if (retval != IDMsg.OK)
                        {
                            VisualizzaErrore(retval, first);
                            first = false;
                            Thread.Sleep(50);
                        }
                        else
                        {
                            _IA.Scontrino.ElementiScontrino[i].Visualizzato = true;
                        }

                    } while (retval != IDMsg.OK);
                }
            }
            // After the pass, a pending end-of-group flag sends one line of 40 asterisks to the
            // touch screen and then clears the flag.
            if (_StampaRigaFineInsieme)
            {
                VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(EnumTipo.ModPluVendSempreAperto, 3, Encoding.UTF8.GetBytes("*".PadRight(40, '*')));
                _StampaRigaFineInsieme = false;
            }
        }

        /// <summary>
        /// Echoes digits typed during a sequence. It requires the customer display to be open and
        /// connected, even though it writes to the cashier display and touch screen. Digit keys
        /// append their character and other keys append nothing. After each key, once at least one
        /// digit exists, the lines are redrawn: keys 1, 2 and then a non-digit draw "1", "12" and
        /// "12" again.
        /// </summary>
        private IDMsg VisualizzaTastiSequenza(VisualRetail.DriverPeriferiche.Tastiere.ElencoTastiComando[] tasti)
        {
            IDMsg retVal = IDMsg.OK;

            if (!_sf.Output.driverDplCliente.CanaleDisplayAperto || !_sf.Output.driverDplCliente.CavoDisplayConnesso)
            {
                retVal = IDMsg.Errore_MancanzaComunicazioneDisplay;
                return retVal;
            }

            StringBuilder sb = new StringBuilder(string.Empty, 40);
            foreach (VisualRetail.DriverPeriferiche.Tastiere.ElencoTastiComando t in tasti)
            {
                switch (t)
                {
                    case VisualRetail.DriverPeriferiche.Tastiere.ElencoTastiComando.cifra00:
                        sb.Append("0");
                        break;
                    case VisualRetail.DriverPeriferiche.Tastiere.ElencoTastiComando.cifra01:
                        sb.Append("1");
                        break;
                    case VisualRetail.DriverPeriferiche.Tastiere.ElencoTastiComando.cifra02:
                        sb.Append("2");
                        break;
                    case VisualRetail.DriverPeriferiche.Tastiere.ElencoTastiComando.cifra03:
                        sb.Append("3");
                        break;
                    case VisualRetail.DriverPeriferiche.Tastiere.ElencoTastiComando.cifra04:
                        sb.Append("4");
                        break;
                    case VisualRetail.DriverPeriferiche.Tastiere.ElencoTastiComando.cifra05:
                        sb.Append("5");
                        break;
                    case VisualRetail.DriverPeriferiche.Tastiere.ElencoTastiComando.cifra06:
                        sb.Append("6");
                        break;
                    case VisualRetail.DriverPeriferiche.Tastiere.ElencoTastiComando.cifra07:
                        sb.Append("7");
                        break;
                    case VisualRetail.DriverPeriferiche.Tastiere.ElencoTastiComando.cifra08:
                        sb.Append("8");
                        break;
                    case VisualRetail.DriverPeriferiche.Tastiere.ElencoTastiComando.cifra09:
                        sb.Append("9");
                        break;
                }

                if (sb.Length > 0)
                {
                    if (this._sequenzaAttiva == Sequenze.Correzione)
                    {
                        _sf.Output.driverDplCassiere.SendToDisplay(1, "[CORR.]", false);
                    }

                    _sf.Output.driverDplCassiere.SendToDisplay(2, sb.ToString(), false);
                    string riga1 = string.Empty;
                    string riga2 = string.Empty;

                    // The first touch-screen line depends on the sequence: the operator-code
                    // prompt for activation or deactivation, [CORR.] for corrections, and empty
                    // for any other sequence.
                    switch (this._sequenzaAttiva)
                    {
                        case Sequenze.AttivazioneOperatore:
                        case Sequenze.DisattivazioneOperatore:
                            riga1 = (_messaggi.Messaggio(IDMsg.Codice_operatore) + ":").PadRight(35);
                            break;
                        case Sequenze.Correzione:
                            riga1 = "[CORR.]";
                            break;

                    }
                    // Digits are right-aligned in 35 columns, the width used for every
                    // touch-screen line in this file.
                    riga2 = sb.ToString().PadLeft(35);

                    VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(EnumTipo.ModPluVendSempreAperto, 4,
                        Encoding.UTF8.GetBytes(riga1 + "\r\n" + riga2));
                }

            }
            return retVal;
        }

        /// <summary>
        /// Shows the price being keyed: a label, then the euro sign and the amount. Format
        /// ###,##0.00 always gives two decimals and at least one integer digit, with separators
        /// from the current culture; 1234.5 shows 1,234.50 where the group separator is a comma.
        /// The cashier display is written only if it is itself open and connected, while the touch
        /// screen always gets both lines.
        /// </summary>
        private IDMsg VisualizzaImpostazionePrezzo()
        {
            IDMsg retVal = IDMsg.OK;

            if (!_sf.Output.driverDplCliente.CanaleDisplayAperto || !_sf.Output.driverDplCliente.CavoDisplayConnesso)
            {
                retVal = IDMsg.Errore_MancanzaComunicazioneDisplay;
                return retVal;
            }

            string riga1 = "Impostazione prezzo:";
            string riga2 = '€' + " " + _PrezzoImpostato.ToString("###,##0.00");


            // Padding to ColonneDisplay fills each line to the display width, so shorter text
            // overwrites the whole previous line.
            if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
            {
                _sf.Output.driverDplCassiere.SendToDisplay(1, riga1.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                _sf.Output.driverDplCassiere.SendToDisplay(2, riga2.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
            }

            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(EnumTipo.ModPluVendSempreAperto, 4,
                        Encoding.UTF8.GetBytes(riga1.PadRight(35) + "\r\n" + riga2.PadLeft(35)));
            return retVal;
        }

        /// <summary>
        /// Shows the percentage discount set for the next article, with the same display checks and
        /// layout as VisualizzaImpostazionePrezzo; a value of 10 shows 10%.
        /// </summary>
        private IDMsg VisualizzaImpostazioneScontoPerc()
        {
            IDMsg retVal = IDMsg.OK;

            if (!_sf.Output.driverDplCliente.CanaleDisplayAperto || !_sf.Output.driverDplCliente.CavoDisplayConnesso)
            {
                retVal = IDMsg.Errore_MancanzaComunicazioneDisplay;
                return retVal;
            }

            string riga1 = "Sconto prossimo articolo:";
            string riga2 = _PercScontoImpostata.ToString() + "%";

            if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
            {
                _sf.Output.driverDplCassiere.SendToDisplay(1, riga1.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                _sf.Output.driverDplCassiere.SendToDisplay(2, riga2.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
            }

            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(EnumTipo.ModPluVendSempreAperto, 4,
                Encoding.UTF8.GetBytes(riga1.PadRight(35) + "\r\n" + riga2.PadLeft(35)));
            return retVal;
        }

        private IDMsg VisualizzaMoltiplicazione()
        {
            IDMsg retVal = IDMsg.OK;

            if (!_sf.Output.driverDplCliente.CanaleDisplayAperto || !_sf.Output.driverDplCliente.CavoDisplayConnesso)
            {
                retVal = IDMsg.Errore_MancanzaComunicazioneDisplay;
                return retVal;
            }

            string riga1 = _qtaImpostata.ToString("##0") + " X ";
            string riga2 = string.Empty;


            if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
            {
                _sf.Output.driverDplCassiere.SendToDisplay(1, riga1.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                _sf.Output.driverDplCassiere.SendToDisplay(2, riga2.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
            }

            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(EnumTipo.ModPluVendSempreAperto, 4,
                      Encoding.UTF8.GetBytes(riga1.PadRight(35) + "\r\n" + riga2.PadLeft(35)));
            return retVal;
        }

        /// <summary>
        /// Shows the text of the correction message with an empty second line, under the same
        /// display checks as above.
        /// </summary>
        private IDMsg VisualizzaCorrezione()
        {
            IDMsg retVal = IDMsg.OK;

            if (!_sf.Output.driverDplCliente.CanaleDisplayAperto || !_sf.Output.driverDplCliente.CavoDisplayConnesso)
            {
                retVal = IDMsg.Errore_MancanzaComunicazioneDisplay;
                return retVal;
            }

            string riga1 = _messaggi.Messaggio(IDMsg.EVENTO_DI_CORREZIONE);
            string riga2 = string.Empty;


            if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
            {
                _sf.Output.driverDplCassiere.SendToDisplay(1, riga1.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                _sf.Output.driverDplCassiere.SendToDisplay(2, riga2.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
            }

            // The touch screen gets both lines padded to 35 columns even when the cashier display
            // was skipped.
            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(EnumTipo.ModPluVendSempreAperto, 4,
                      Encoding.UTF8.GetBytes(riga1.PadRight(35) + "\r\n" + riga2.PadLeft(35)));
            return retVal;
        }
    }
}
