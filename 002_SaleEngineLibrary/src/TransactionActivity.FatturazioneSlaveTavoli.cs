/*
 * Covers three features built on the shared sale state in _IA.Scontrino: billing a customer's
 * receipts at month end, applying data received by a SLAVE till, and parking or recalling table
 * orders. Month-end receipts are written by SalvaScontrinoPerCliente as .fat files under
 * Fatturazione. CaricaScontriniDaFatturare gathers them into one invoice and passes each file to
 * CaricaFileFatturaInWorkingDir, and CancellaFileFattura later deletes the originals whose names
 * also appear in Fatturazione\WORKING. On a SLAVE till a one-second timer calls
 * ApplicaAggiornamentiRicevuti under a named mutex. Tables go from GestisciTavolo to
 * SospendiScontrino (normal or slave variant) or RichiamaScontrino, with _TavoloAttivo holding the
 * open table.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace SaleEngineLibrary
{
    public partial class TransactionActivity
    {
        #region Fatturazione fine mese

        /// <summary>
        /// Saves the current receipt as a billable file only when RicercaClienteSalvataggioFattura
        /// returns a positive result. A negative result is only logged, and zero does nothing. The
        /// customer receipt is printed only after the file is found on disk, so a failed write
        /// never comes with a printed receipt.
        /// </summary>
        private void SalvaScontrinoPerCliente()
        {
            StruttureDati.ClienteSct cliente;
            string errMsg;
            PulisciWorkingDirFattura();
            int esito = RicercaClienteSalvataggioFattura(out cliente, out errMsg);
            if (esito < 0)
                StruttureDati.CommonElements.LogErrori("Errore salvataggio file fattura: " + errMsg);

            if (esito > 0)
            {
                // Receipts to bill are stored as CLI_<customer>_<sale time>.fat; the month-end
                // invoice later collects them by this prefix. The hour is on 24 hours, so
                // morning and evening sales at the same clock time give two names.
                string fileFattura = Path.Combine(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Fatturazione"),
                    "CLI_" + cliente.Codice + "_" + _IA.Scontrino.Header.DataOraVendita.ToString("yyMMddHHmmss") + ".fat");
                _IA.Scontrino.ScriviFileScontrin(fileFattura);
                // The existence check is the only success test applied to the write.
                if (!File.Exists(fileFattura))
                {
                    StruttureDati.CommonElements.LogErrori("Errore salvataggio file fattura: " + fileFattura);
                    return;
                }
                StampaRicevutaScontrinoSospeso(cliente);
            }
        }

        /// <summary>
        /// True when the receipt is Pronto, Chiuso or Annullato, meaning no sale is being entered.
        /// Month-end invoicing, applying received updates, recalling a table and the branch choice
        /// in GestisciTavolo all depend on it.
        /// </summary>
        private bool ScontrinoInattivo()
        {
            return _IA.Scontrino.StatoScontrinoFiscale == StruttureDati.StatiScontrino.Pronto
                || _IA.Scontrino.StatoScontrinoFiscale == StruttureDati.StatiScontrino.Chiuso
                || _IA.Scontrino.StatoScontrinoFiscale == StruttureDati.StatiScontrino.Annullato;
        }

        private bool CanPrinFatturaFineMese()
        {
            return ScontrinoInattivo();
        }

        /// <summary>
        /// Builds the month-end invoice for the customer code returned by ElaboraSequenzaNumerica.
        /// Each failure sets esito and skips the later steps, and only one error is shown, at the
        /// end. On success the customer, one reference per saved receipt and the consolidated
        /// articles are added to the current receipt, which then goes to payment.
        /// </summary>
        private void CaricaScontriniDaFatturare()
        {
            StruttureDati.IDMsg esito = StruttureDati.IDMsg.OK;
            List<StruttureDati.ItemSct> elementiFattura = new List<StruttureDati.ItemSct>();
            StruttureDati.ClienteSct cliente = null;
            List<StruttureDati.Scontrino> scontrini = new List<StruttureDati.Scontrino>();

            PulisciWorkingDirFattura();

            // An active receipt blocks the invoice with OperazioneNonConsentita.
            if (!CanPrinFatturaFineMese())
            {
                esito = StruttureDati.IDMsg.OperazioneNonConsentita;
            }
            else
            {
                List<string> fileFatture = new List<string>();
                string codiceCliente;
                // The same sequence is the file-name prefix and, through Convert.ToInt32, the
                // database id, so it must be numeric to get past the lookup.
                esito = ElaboraSequenzaNumerica(out codiceCliente);

                if (esito == StruttureDati.IDMsg.OK)
                {
                    string dirFatturazione = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Fatturazione");
                    string prefisso = "CLI_" + codiceCliente + "_";
                    // Only files directly in Fatturazione that start with CLI_<code>_ and end in
                    // .fat are taken. For code 42 this matches CLI_42_<time>.fat but not
                    // CLI_420_<time>.fat, because the underscore ends the code.
                    fileFatture.AddRange(Directory.GetFiles(dirFatturazione, prefisso + "*.fat"));
                }

                if (esito == StruttureDati.IDMsg.OK && fileFatture.Count == 0)
                    esito = StruttureDati.IDMsg.NESSUNA_FATTURA_DA_EMETTERE;

                if (esito == StruttureDati.IDMsg.OK)
                {
                    vrcorelib.Clienti anagrafica = new vrcorelib.Clienti() { idCliente = Convert.ToInt32(codiceCliente) };
                    // LeggiCliente fills anagrafica and may change esito. The customer is built
                    // only if esito stays OK.
                    _db.LeggiCliente(anagrafica.idCliente, ref anagrafica, ref esito);

                    if (esito == StruttureDati.IDMsg.OK)
                    {
                        cliente = new StruttureDati.ClienteSct() { Codice = codiceCliente };
                        // The typed code is replaced by the database id in integer form, so "0042"
                        // becomes "42".
                        cliente.Codice = anagrafica.idCliente.ToString();
                        cliente.RagSoc = (anagrafica.CognomeRagSoc + " " + anagrafica.Nome).Trim();
                        cliente.PartitaIVA = anagrafica.PartitaIva;
                        cliente.CodiceFiscale = anagrafica.CodiceFiscale;
                        cliente.Indirizzo = anagrafica.Indirizzo;
                        cliente.CAP = anagrafica.CAP;
                        cliente.Citta = anagrafica.Citta;
                        cliente.Provincia = anagrafica.Provincia;

                        // A customer for whom CanFattura is false stops the invoice with
                        // ClienteFatturaObbligatoMancante.
                        if (!cliente.CanFattura)
                        {
                            esito = StruttureDati.IDMsg.ClienteFatturaObbligatoMancante;
                        }
                        else
                        {
                            // Each file goes through CaricaFileFatturaInWorkingDir before it is
                            // read. That step matters later, because CancellaFileFattura deletes
                            // only the originals whose names are in WORKING. The first failure of
                            // either step ends the loop, and the receipts read so far are
                            // discarded with the error.
                            foreach (string fileFattura in fileFatture)
                            {
                                string errMsg = string.Empty;
                                if (CaricaFileFatturaInWorkingDir(fileFattura, out errMsg) != 0)
                                {
                                    esito = StruttureDati.IDMsg.ErroreGenerico;
                                    StruttureDati.CommonElements.LogErrori(errMsg);
                                    break;
                                }

                                StruttureDati.Scontrino scontrino = new StruttureDati.Scontrino();
                                if (StruttureDati.Scontrino.LeggiFileScontrin(fileFattura, ref scontrino, ref errMsg) != 0)
                                {
                                    esito = StruttureDati.IDMsg.ERR_LETTURA_SCONTRINO;
                                    break;
                                }
                                scontrini.Add(scontrino);
                            }
                        }
                    }
                }

                if (esito == StruttureDati.IDMsg.OK)
                {
                    List<StruttureDati.ArticoloSct> articoli = new List<StruttureDati.ArticoloSct>();
                    string errConsolidamento = string.Empty;
                    // Consolidation works on all receipts at once and fills articoli. If it fails,
                    // the list below is still built, but esito is no longer OK, so nothing reaches
                    // the receipt.
                    if (vrcorelib.ConsolidamentoDati.Consolidatore.ConsolidaArticoliPerFatturaFinemese(scontrini.ToArray(), ref articoli, ref errConsolidamento) != 0)
                    {
                        esito = StruttureDati.IDMsg.ErroreGenerico;
                        StruttureDati.CommonElements.LogErrori(errConsolidamento);
                    }

                    // Receipt references come first, in the order the files were listed, followed
                    // by the consolidated articles.
                    for (int i = 0; i < scontrini.Count; i++)
                        elementiFattura.Add(new StruttureDati.RiferimentoASct(scontrini[i].Header));

                    elementiFattura.AddRange(articoli);
                }
            }

            // The cliente check also covers an OK esito that never built a customer.
            if (esito == StruttureDati.IDMsg.OK && elementiFattura.Count > 0 && cliente != null)
            {
                // The customer item goes in first. Each later element is numbered one past
                // ProgressivoSCTAttuale as read just before it is added: if that reads 3 when the
                // first reference is reached, the reference gets 4.
                _IA.Scontrino.AddItemSct(cliente);
                for (int i = 0; i < elementiFattura.Count; i++)
                {
                    elementiFattura[i].ProgressivoNelloScontrino = _IA.Scontrino.ProgressivoSCTAttuale + 1;
                    _IA.Scontrino.AddItemSct(elementiFattura[i]);
                }
                VisualizzaOutput();
                // The type is set after the items are added and before EffettuaPagamento, and it
                // is the value CancellaFileFattura tests.
                _IA.Scontrino.Header.TipologiaTransazione = StruttureDati.TipoTransazione.FATTURA_FINE_MESE;
                EffettuaPagamento();
            }

            if (esito != StruttureDati.IDMsg.OK)
                VisualizzaErrore(esito, true);
        }

        private void CancellaFileFattura()
        {
            // Runs only for invoices (FATTURA_FINE_MESE is FATTURA, so an immediate invoice too,
            // with an empty working folder): saved receipt files that also appear in the
            // working folder were billed and are removed.
            if (_IA.Scontrino.Header.TipologiaTransazione != StruttureDati.TipoTransazione.FATTURA_FINE_MESE)
                return;

            string dirFatturazione = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Fatturazione");
            // Creating WORKING also creates Fatturazione when it is missing, so the GetFiles call
            // on Fatturazione below always finds a folder.
            string dirWorking = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Fatturazione", "WORKING");
            // su una cassa nuova la cartella non c'è ancora prima della prima fattura
            Directory.CreateDirectory(dirWorking);

            List<string> fileFatturazione = new List<string>();
            List<string> fileWorking = new List<string>();

            // Only file names from the top level of each folder are compared, so the same name in
            // both folders marks a billed receipt.
            foreach (string file in Directory.GetFiles(dirFatturazione, "*.*"))
                fileFatturazione.Add(Path.GetFileName(file));

            foreach (string file in Directory.GetFiles(dirWorking, "*.*"))
                fileWorking.Add(Path.GetFileName(file));

            // The join uses exact, case-sensitive string equality on the bare names.
            IEnumerable<string> daCancellare = from f1 in fileFatturazione
                                               join f2 in fileWorking on f1 equals f2
                                               select f1;

            foreach (string nomeFile in daCancellare)
            {
                string percorso = Path.Combine(dirFatturazione, nomeFile);
                // A name already removed by another path is skipped, not treated as an error.
                if (File.Exists(percorso))
                    File.Delete(percorso);
            }
        }

        #endregion

        #region Modalità SLAVE

        /// <summary>
        /// The named mutex is shared across processes. A second call reuses it: only the timer
        /// tick that took it releases it.
        /// </summary>
        public void StartSlaveMode()
        {
            if (_mRicezioneDati == null)
                _mRicezioneDati = new Mutex(false, "sinc_RicezioneDati");

            // Only a SLAVE till gets the timer and the sales sender. The timer first fires after
            // one second and then every second. Any other till only creates the mutex.
            if (_Rete.CfgRete == StruttureDati.CommonElements.TipoRete.SLAVE)
            {
                _tmrRicezioneDati = new Timer(ApplicaAggiornamentiRicevuti, null, 1000, 1000);
                StartInvioVendite();
            }
        }

        /// <summary>
        /// Updates are applied only between sales, and only while the shared InvioDBSlave flag says
        /// updates are waiting.
        /// </summary>
        private bool CanApplyVar()
        {
            return ScontrinoInattivo() && vrcorelib.StruttureDati.Rete_MASTER_SLAVE.InvioDBSlave.AggiornamentiDaProcessare;
        }

        /// <summary>
        /// Timer callback. Ticks can overlap, so WaitOne makes them run one at a time. Every exit,
        /// including the early return and any exception, goes through finally, which releases the
        /// mutex.
        /// </summary>
        private void ApplicaAggiornamentiRicevuti(object state)
        {
            try
            {
                _mRicezioneDati.WaitOne();
                if (!CanApplyVar())
                    return;

                StruttureDati.CommonElements.LogErrori("Ricezione dati...");
                VisualizzaMsg(new string[] { "Ricezione dati..." }, true, false);

                string pathRicevuti = vrcorelib.StruttureDati.Rete_MASTER_SLAVE.InvioDBSlave.PathDatiRicevuti;

                // Pairs each expected destination path in elencoFiles with the file of the same
                // bare name in the received folder. Expected files that have not arrived yield no
                // pair. Both lists are materialized before anything is copied.
                var elencoFile =
                    from fdest in vrcorelib.StruttureDati.Rete_MASTER_SLAVE.InvioDBSlave.elencoFiles.Select(f => new FileInfo(f)).ToList()
                    join fsource in Directory.GetFiles(pathRicevuti).Select(f => new FileInfo(f)).ToList() on fdest.Name equals fsource.Name
                    select new { fsource, fdest };

                // Files are copied in parallel, and each source is deleted after its copy so it is
                // applied only once. The database file has its connection closed before the
                // overwrite, and _db.Aggiorna is called afterwards. The config file is reloaded,
                // forced back to SLAVE and saved, so the till stays a slave whatever type the
                // received file holds. Path matches ignore case.
                Parallel.ForEach(elencoFile.Where(row => row.fsource.Exists), row =>
                {
                    if (row.fdest.FullName.ToUpper().CompareTo(vrdbInterface.InterfacciaDB.PathDb().ToUpper()) == 0)
                        _db.ChiudiConnessione();

                    if (!row.fdest.Directory.Exists)
                        row.fdest.Directory.Create();

                    File.Copy(row.fsource.FullName, row.fdest.FullName, true);

                    if (row.fdest.FullName.ToUpper().CompareTo(vrdbInterface.InterfacciaDB.PathDb().ToUpper()) == 0)
                        _db.Aggiorna(string.Empty);

                    row.fsource.Delete();

                    if (row.fdest.FullName.ToUpper().CompareTo(_tcfg.PathFileCfg.ToUpper()) == 0)
                    {
                        _tcfg.CaricaCfg();
                        _tcfg.TipoRete = StruttureDati.CommonElements.TipoRete.SLAVE;
                        _tcfg.Salva();
                    }
                });

                // The network settings are refreshed only after all copies, so they use any config
                // that was just received.
                _Rete.Aggiorna(licenza, _tcfg);

                // The .png list is taken before ImgRep is emptied. Every existing image is then
                // deleted and replaced by those received, so an update with no images leaves
                // ImgRep empty.
                IEnumerable<FileInfo> immagini = Directory.GetFiles(pathRicevuti, "*.png").Select(f => new FileInfo(f)).ToList();

                DirectoryInfo diimgrep = new DirectoryInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ImgRep"));
                if (!diimgrep.Exists)
                    diimgrep.Create();

                Parallel.ForEach(diimgrep.GetFiles(), img => img.Delete());

                Parallel.ForEach(immagini.Where(fsource => fsource.Exists), fsource =>
                {
                    FileInfo fdest = new FileInfo(Path.Combine(diimgrep.FullName, fsource.Name));
                    File.Copy(fsource.FullName, fdest.FullName, true);
                    fsource.Delete();
                });

                VisualizzaMsg(new string[] { "Ricezione terminata" }, true, false);
                StruttureDati.CommonElements.LogErrori("Ricezione terminata");
                VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.BOOLEANO, 5, BitConverter.GetBytes(true));
            }
            catch (Exception ex)
            {
                // Any exception is logged in full and shows ERR_RICEZIONE_DATI. Files already
                // applied in this tick stay applied.
                StruttureDati.CommonElements.LogErrori(ex.ToString());
                VisualizzaErrore(StruttureDati.IDMsg.ERR_RICEZIONE_DATI, true);
            }
            finally
            {
                _mRicezioneDati.ReleaseMutex();
            }
        }

        #endregion

        #region Gestione tavoli

        /// <summary>
        /// Turns the sequence into a room and table. Fewer than 8 digits mean a table in room 0
        /// that must be above 0: "12" gives Sala 0, Numero 12. With 8 or more digits, the first
        /// four give the room and the next four the table, and any further digits are ignored:
        /// "00030015" gives Sala 3, Numero 15. A free table receives the current receipt, an
        /// occupied table with no sale in progress is recalled, and otherwise the two orders are
        /// merged.
        /// </summary>
        private void GestisciTavolo()
        {
            string sequenza;
            StruttureDati.IDMsg esito = ElaboraSequenzaNumerica(out sequenza);
            StruttureDati.Tavolo tavolo = new StruttureDati.Tavolo();

            if (esito == StruttureDati.IDMsg.OK)
            {
                if (sequenza == string.Empty || !StruttureDati.CommonElements.isNumeric(sequenza))
                {
                    esito = StruttureDati.IDMsg.Formato_dati_errato;
                }
                else if (sequenza.Length < 8)
                {
                    if (int.Parse(sequenza) <= 0)
                    {
                        esito = StruttureDati.IDMsg.Formato_dati_errato;
                    }
                    else
                    {
                        tavolo.Sala = 0;
                        tavolo.Numero = int.Parse(sequenza);
                    }
                }
                else
                {
                    tavolo.Sala = int.Parse(sequenza.Substring(0, 4));
                    tavolo.Numero = int.Parse(sequenza.Substring(4, 4));
                }
            }

            if (esito != StruttureDati.IDMsg.OK)
            {
                VisualizzaErrore(esito, true);
                return;
            }

            // Tables can be handled only while the receipt can take items and the operator is
            // active.
            if (!_IA.Scontrino.CanSellItem || _operatore.Attivo != true)
            {
                VisualizzaErrore(StruttureDati.IDMsg.OperazioneNonConsentita, true);
                return;
            }

            if (StruttureDati.elementiGestioneTavoli.stato(tavolo.Sala, tavolo.Numero) == StruttureDati.SituazioneTavolo.LIBERO)
            {
                SospendiScontrino(tavolo);
                return;
            }

            if (ScontrinoInattivo())
            {
                RichiamaScontrino(tavolo);
                return;
            }

            // Reaching this point means an occupied table with a sale in progress, so the table's
            // stored receipt is read to merge with it.
            string fileTavolo = StruttureDati.elementiGestioneTavoli.NomeFileSemaforo(tavolo.Sala, tavolo.Numero);
            StruttureDati.Scontrino scontrinoTavolo = new StruttureDati.Scontrino();
            string errMsg = string.Empty;
            if (StruttureDati.Scontrino.LeggiFileScontrin(fileTavolo, ref scontrinoTavolo, ref errMsg) != 0)
            {
                StruttureDati.CommonElements.LogErrori("GestisciTavolo: " + errMsg);
                VisualizzaErrore(StruttureDati.IDMsg.ERR_LETTURA_SCONTRINO, true);
                return;
            }

            // A table that is not free and a receipt still open: if the stored table receipt
            // carries the same sale timestamp as the current one, it is the same order and is
            // simply parked again without merging. So is a table opened with nothing sold, whose
            // file holds no header and no items.
            if (scontrinoTavolo.Header == null || scontrinoTavolo.Header.DataOraVendita.CompareTo(_IA.Scontrino.Header.DataOraVendita) == 0)
            {
                SospendiScontrino(tavolo);
                return;
            }

            // The table's elements, including its header but without its trailer, are numbered
            // 1..n in order, and their links are remapped. Example: header 1, article 2, article
            // 3, trailer 4 become three elements numbered 1, 2, 3.
            List<StruttureDati.ItemSct> elementiTavolo = new List<StruttureDati.ItemSct>();
            elementiTavolo.AddRange(scontrinoTavolo.ElementiScontrino.ToArray().Where(e => e.GetType() != typeof(StruttureDati.TrailerSct)));

            Dictionary<int, int> rinumerazione = new Dictionary<int, int>();
            for (int i = 0; i < elementiTavolo.Count; i++)
            {
                rinumerazione.Add(elementiTavolo[i].ProgressivoNelloScontrino, i + 1);
                elementiTavolo[i].ProgressivoNelloScontrino = i + 1;
            }
            AggiornaCollegamenti(elementiTavolo, rinumerazione);

            List<StruttureDati.ItemSct> elementiNuovi = new List<StruttureDati.ItemSct>();
            // The current receipt contributes everything but its header and trailer, so the merged
            // receipt keeps the table's header. Its elements are numbered from n+1: with n = 3,
            // articles 2 and 3 become 4 and 5, and a link from 3 to 2 becomes 5 to 4.
            // Dictionary.Add throws if two elements in one list share a progressive.
            elementiNuovi.AddRange(_IA.Scontrino.ElementiScontrino.ToArray().Where(e => e.GetType() != typeof(StruttureDati.HeaderSct) && e.GetType() != typeof(StruttureDati.TrailerSct)));

            rinumerazione.Clear();
            int numElementiTavolo = elementiTavolo.Count;
            for (int i = 0; i < elementiNuovi.Count; i++)
            {
                int progressivo = numElementiTavolo + i + 1;
                rinumerazione.Add(elementiNuovi[i].ProgressivoNelloScontrino, progressivo);
                elementiNuovi[i].ProgressivoNelloScontrino = progressivo;
            }
            AggiornaCollegamenti(elementiNuovi, rinumerazione);

            List<StruttureDati.ItemSct> elementiUniti = new List<StruttureDati.ItemSct>();
            elementiUniti.AddRange(elementiTavolo.ToArray());
            elementiUniti.AddRange(elementiNuovi.ToArray());
            // The merged list goes to AddItems with true, and the result is parked on the same
            // table.
            _IA.Scontrino.AddItems(elementiUniti.ToArray(), true);
            SospendiScontrino(tavolo);
        }

        /// <summary>
        /// Rewrites LinkedItem entries through the old-to-new map, but only on elements whose exact
        /// type is ArticoloSct. An entry missing from the map keeps its value. Each call uses one
        /// list's map, so a link is renumbered only within its own list.
        /// </summary>
        private static void AggiornaCollegamenti(List<StruttureDati.ItemSct> elementi, Dictionary<int, int> rinumerazione)
        {
            foreach (StruttureDati.ItemSct elemento in elementi)
            {
                if (elemento.GetType() != typeof(StruttureDati.ArticoloSct))
                    continue;

                StruttureDati.ArticoloSct articolo = (StruttureDati.ArticoloSct)elemento;
                for (int k = 0; k < articolo.LinkedItem.Count; k++)
                {
                    int collegato = articolo.LinkedItem[k];
                    if (rinumerazione.ContainsKey(collegato))
                        articolo.LinkedItem[k] = rinumerazione[collegato];
                }
            }
        }

        /// <summary>
        /// The network role decides whether suspension also has to reach the master.
        /// </summary>
        private void SospendiScontrino(StruttureDati.Tavolo Tavolo)
        {
            if (_Rete.CfgRete != StruttureDati.CommonElements.TipoRete.SLAVE)
            {
                SospendiScontrinoNormalMode(Tavolo);
                return;
            }
            SospendiScontirnoSlaveMode(Tavolo);
        }

        /// <summary>
        /// Refuses while _OmbrelloneAttivo has a nonzero number, or while a different nonzero table
        /// is active. With an open receipt, it optionally sends new items to production, marks the
        /// table active, books stock for the receipt's articles, certifies the header and suspends
        /// with the SALA/TAVOLO text. With a closed receipt, it deletes the receipt file, suspends,
        /// and recalls a new Tavolo with the same fields, which loads the table's stored receipt.
        /// </summary>
        private void SospendiScontrinoNormalMode(StruttureDati.Tavolo Tavolo)
        {
            if (_OmbrelloneAttivo != null && _OmbrelloneAttivo.Numero != 0)
            {
                VisualizzaErrore(StruttureDati.IDMsg.OperazioneNonConsentita, true);
                return;
            }

            if (_TavoloAttivo != null && _TavoloAttivo.Numero != 0 && !_TavoloAttivo.Equals(Tavolo))
            {
                VisualizzaErrore(StruttureDati.IDMsg.TAVOLO_GIA_ATTIVO, true);
                return;
            }

            if (!_IA.Scontrino.ScontrinoChiuso)
            {
                if (_InviaNuoviArticoliACentroDiProduzione)
                    ProduciCPBoxDaScontrino(Tavolo, false);

                _TavoloAttivo = Tavolo;
                vrdbInterface.appoWorkDB.PrenotaArtMagazzinoTavoli(Tavolo.Sala, Tavolo.Numero, _IA.Scontrino.Articoli);
                StruttureDati.HeaderSct header = _IA.Scontrino.Header;
                StruttureDati.CommonElements.CertificaHeader(ref header, _Rete, _operatore.Codice);
                _IA.Scontrino.SospendiSct("SALA: " + Tavolo.Sala.ToString() + " TAVOLO:" + Tavolo.Numero.ToString(), StruttureDati.CommonElements.numCassa(_Rete).ToString(), _operatore.Codice);
                return;
            }

            StruttureDati.Scontrino.CancellaFileScontrin();
            StruttureDati.Tavolo tavoloDaRichiamare = new StruttureDati.Tavolo() { Numero = Tavolo.Numero, Sala = Tavolo.Sala, Situazione = Tavolo.Situazione };
            _TavoloAttivo = Tavolo;
            _IA.Scontrino.SospendiSct("SALA: " + Tavolo.Sala.ToString() + " TAVOLO:" + Tavolo.Numero.ToString(), StruttureDati.CommonElements.numCassa(_Rete).ToString(), _operatore.Codice);
            RichiamaScontrino(tavoloDaRichiamare);
        }

        /// <summary>
        /// Runs the same checks as normal mode. With an open receipt, the new items are sent to the
        /// master first, and a failed send returns before anything changes locally, so the receipt
        /// stays open. No stock is booked on this path. The closed-receipt branch matches normal
        /// mode.
        /// </summary>
        private void SospendiScontirnoSlaveMode(StruttureDati.Tavolo Tavolo)
        {
            if (_OmbrelloneAttivo != null && _OmbrelloneAttivo.Numero != 0)
            {
                VisualizzaErrore(StruttureDati.IDMsg.OperazioneNonConsentita, true);
                return;
            }

            if (_TavoloAttivo != null && _TavoloAttivo.Numero != 0 && !_TavoloAttivo.Equals(Tavolo))
            {
                VisualizzaErrore(StruttureDati.IDMsg.TAVOLO_GIA_ATTIVO, true);
                return;
            }

            if (!_IA.Scontrino.ScontrinoChiuso)
            {
                VisualizzaMsg(new string[] { _messaggi.Messaggio(StruttureDati.IDMsg.INVIO_SOSPENSIONE_IN_CORSO) }, false, true);
                string errMsg;
                if (InviaSospensioneSCTAlMaster(Tavolo, out errMsg) != 0)
                {
                    StruttureDati.CommonElements.LogErrori("ERRORE InviaSospensioneSCTAlMaster: " + errMsg);
                    VisualizzaErrore(StruttureDati.IDMsg.ERR_INVIO_SOSPENSIONE, true);
                    return;
                }

                VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.BOOLEANO, 2, BitConverter.GetBytes(true));

                if (_InviaNuoviArticoliACentroDiProduzione)
                    ProduciCPBoxDaScontrino(Tavolo, false);

                StruttureDati.HeaderSct header = _IA.Scontrino.Header;
                StruttureDati.CommonElements.CertificaHeader(ref header, _Rete, _operatore.Codice);
                _TavoloAttivo = Tavolo;
                _IA.Scontrino.SospendiSct("SALA: " + Tavolo.Sala.ToString() + " TAVOLO:" + Tavolo.Numero.ToString(), StruttureDati.CommonElements.numCassa(_Rete).ToString(), _operatore.Codice);
                return;
            }

            StruttureDati.Scontrino.CancellaFileScontrin();
            StruttureDati.Tavolo tavoloDaRichiamare = new StruttureDati.Tavolo() { Numero = Tavolo.Numero, Sala = Tavolo.Sala, Situazione = Tavolo.Situazione };
            _TavoloAttivo = Tavolo;
            _IA.Scontrino.SospendiSct("SALA: " + Tavolo.Sala.ToString() + " TAVOLO:" + Tavolo.Numero.ToString(), StruttureDati.CommonElements.numCassa(_Rete).ToString(), _operatore.Codice);
            RichiamaScontrino(tavoloDaRichiamare);
        }

        /// <summary>
        /// Returns 0 without sending when nothing follows the last suspension, -1 on an exception,
        /// and otherwise whatever Invia returns.
        /// </summary>
        private int InviaSospensioneSCTAlMaster(StruttureDati.Tavolo Tavolo, out string errMsg)
        {
            int esito = 0;
            errMsg = string.Empty;
            try
            {
                StruttureDati.Scontrino scontrinoDaInviare = new StruttureDati.Scontrino();
                StruttureDati.HeaderSct header = _IA.Scontrino.Header;
                StruttureDati.CommonElements.CertificaHeader(ref header, _Rete, _operatore.Codice);

                // The last suspension marker divides what the master already has from what is new.
                // Without a marker, the cut-off is 0.
                IEnumerable<StruttureDati.ItemSct> sospensioni = _IA.Scontrino.ElementiScontrino.Where(s => s.GetType() == typeof(StruttureDati.SospensioneSct));
                int idSospensione = 0;
                if (sospensioni.Count() > 0)
                    idSospensione = sospensioni.Last().ProgressivoNelloScontrino;

                // Takes every element numbered above the cut-off. For example, with a marker at 4
                // and elements up to 7, elements 5 to 7 are sent. With no marker, every element
                // with a positive progressive is sent.
                List<StruttureDati.ItemSct> nuoviElementi = _IA.Scontrino.ElementiScontrino.Where(item => item.ProgressivoNelloScontrino > idSospensione).ToList();
                if (nuoviElementi.Count > 0)
                {
                    // The appended marker is numbered one past the current progressive. It carries
                    // the header's till and operator and the same SALA/TAVOLO text as the local
                    // suspension.
                    StruttureDati.SospensioneSct sospensione = new StruttureDati.SospensioneSct()
                    {
                        DataOraVendita = DateTime.Now,
                        Validita = StruttureDati.FlagValidita.VALIDO,
                        Motivazione = "SALA: " + Tavolo.Sala.ToString() + " TAVOLO:" + Tavolo.Numero.ToString(),
                        ProgressivoNelloScontrino = _IA.Scontrino.ProgressivoSCTAttuale + 1,
                        Cassa = _IA.Scontrino.Header.Cassa,
                        Operatore = _IA.Scontrino.Header.CodiceOperatore
                    };
                    nuoviElementi.Add(sospensione);
                    scontrinoDaInviare.ElementiScontrino = nuoviElementi;

                    // The movements go to the first entry of _Rete.DatiSlave.
                    vrcorelib.StruttureDati.Rete_MASTER_SLAVE.InvioMovimentiTavoloDaSlave invio =
                        new vrcorelib.StruttureDati.Rete_MASTER_SLAVE.InvioMovimentiTavoloDaSlave(_Rete.DatiSlave[0], scontrinoDaInviare);
                    esito = invio.Invia(ref errMsg);
                }
            }
            catch (Exception ex)
            {
                esito = -1;
                errMsg = ex.ToString();
            }
            return esito;
        }

        /// <summary>
        /// Loads a table's stored receipt into the current sale, but only between sales. The table
        /// becomes active before the read, and a failed read resets it with Inizializza. The
        /// OCCUPATO state reads the occupied-table file, and any other state reads the pre-bill
        /// file.
        /// </summary>
        private void RichiamaScontrino(StruttureDati.Tavolo Tavolo)
        {
            if (!ScontrinoInattivo())
            {
                VisualizzaErrore(StruttureDati.IDMsg.OperazioneNonConsentita, true);
                return;
            }

            _TavoloAttivo = Tavolo;

            string fileTavolo;
            if (StruttureDati.elementiGestioneTavoli.stato(Tavolo.Sala, Tavolo.Numero) == StruttureDati.SituazioneTavolo.OCCUPATO)
                fileTavolo = StruttureDati.elementiGestioneTavoli.FileTavoloOccupato(Tavolo.Sala, Tavolo.Numero);
            else
                fileTavolo = StruttureDati.elementiGestioneTavoli.FileTavoloPreConto(Tavolo.Sala, Tavolo.Numero);

            string errMsg = string.Empty;
            StruttureDati.Scontrino scontrinoTavolo = new StruttureDati.Scontrino();
            if (StruttureDati.Scontrino.LeggiFileScontrin(fileTavolo, ref scontrinoTavolo, ref errMsg) != 0)
            {
                StruttureDati.CommonElements.LogErrori("RichiamaScontrino: " + errMsg);
                _TavoloAttivo.Inizializza();
                VisualizzaErrore(StruttureDati.IDMsg.ERR_LETTURA_SCONTRINO, true);
                return;
            }
            // The stored elements go to RichiamaSct before the active-table file is created for
            // this table.
            _IA.Scontrino.RichiamaSct(scontrinoTavolo.ElementiScontrino.ToArray());
            StruttureDati.elementiGestioneTavoli.CreaFileTavoloAttivo(Tavolo.Sala, Tavolo.Numero);

            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.BOOLEANO, 2, BitConverter.GetBytes(true));
            VisualizzaRichiamo();
            // Clearing _NeedInit and _UltimoEAN makes the recalled receipt continue as the current
            // sale.
            _NeedInit = false;
            _UltimoEAN = string.Empty;
            VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.STRINGA, 8, System.Text.Encoding.ASCII.GetBytes("CHIUDI"));
        }

        #endregion
    }
}
