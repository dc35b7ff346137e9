/*
 * Imports departments, articles and barcodes from one Excel workbook into the database. Start runs
 * Importa on a new thread. Importa reads the file path and the reset checkbox through Invoke,
 * loads departments and then articles from that same file, can clear the department table, and
 * then writes departments, articles and barcodes in that order, each step only if the one before
 * reported OK. Progress lines reach the read-only rich text box through AggiornaLavagna on the UI
 * thread. While a run is active, the disabled Close button also makes OnFormClosing refuse to
 * close the window, and a run that loads and ends without an exception deletes several cached XML
 * files.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using VRCaricaArchivi.Excell;
using StruttureDati;

namespace VRCaricaArchivi
{
    public partial class Form1 : Form
    {

        /// <summary>
        /// Matches AggiornaLavagna so the worker thread can pass it to Control.Invoke with a
        /// message and a colour, and the text box is only touched on the UI thread.
        /// </summary>
        private delegate void aggiornamentoLavagna(string msg, System.Drawing.Color forecolor);

        /// <summary>
        /// Loads the department sheet. Importa reads its ListaRepartiCaricata after
        /// CaricaFileReparti returns 0.
        /// </summary>
        GestioneRepartiExcell _gfr;
        /// <summary>
        /// Loads the article sheet. Both AggiornaArticolo and AggiornaEAN get its
        /// ListaArticoliCaricata.
        /// </summary>
        GestioneArticoliExcell _gft;

        vrdbInterface.InterfacciaDB _db;
        FileMessaggi _messaggi;

        /// <summary>
        /// Cleared and refilled on each run of AggiornaArticolo, so rows from an earlier import are
        /// never sent again.
        /// </summary>
        List<BulkInsertArt> _ArticoliDaInserire;
        List<BulkInsertEAN> _EanDaInserire;
        string _PathLog;

        public Form1()
        {
            InitializeComponent();
            _ArticoliDaInserire = new List<BulkInsertArt>();
            _EanDaInserire = new List<BulkInsertEAN>();
            _gft = new GestioneArticoliExcell();
            _gfr = new GestioneRepartiExcell();

            _db = new vrdbInterface.InterfacciaDB();
            _messaggi = new FileMessaggi();
            // The yyyyMMdd prefix is fixed here, so a run that passes midnight still logs to the
            // file named for the day the form opened. The name has no folder part.
            _PathLog = DateTime.Today.ToString("yyyyMMdd") + "_Importlog.txt";
        }

        private StruttureDati.IDMsg AggiornaReparti(List<Reparto> reparti, out string msgErr)
        {
            // Stays OK unless a store fails. msgErr then holds whatever MemorizzaReparto wrote
            // into it.
            StruttureDati.IDMsg retVal = StruttureDati.IDMsg.OK;
            msgErr = string.Empty;

            //cerco gli elementi doppi:
            List<Reparto> rep = new List<Reparto>();
            List<Reparto> rep_doppi = new List<Reparto>();
            for (int i = 0; i < reparti.Count; i++)
            {
                // Contains uses Reparto's equality, so that decides what counts as a duplicate.
                // The first of each equal group is kept and the later ones are left out.
                if (!rep.Contains(reparti[i]))
                {
                    rep.Add(reparti[i]);
                }
                else
                {
                    rep_doppi.Add(reparti[i]);
                }
            }
            reparti = rep;

            //li inserisco a db
            foreach (Reparto _wrk in rep)
            {
                vrcorelib.Reparti rp = new vrcorelib.Reparti();
                rp.CodiceReparto = _wrk.Codice;
                rp.DescrizioneReparto = _wrk.Descrizione;
                rp.AliquotaIva = Convert.ToDouble(_wrk.AliquotaIva);
                vrdbInterface.InterfacciaDB.RisultatiDB _res = _db.MemorizzaReparto(rp, ref msgErr);
                // Stops at the first department that isn't stored. The ones before it stay
                // written, and the ones after it are skipped.
                if (_res != vrdbInterface.InterfacciaDB.RisultatiDB.OK)
                {
                    retVal = IDMsg.ImpossibileScriverRecord;
                    break;
                }
            }

            return retVal;
        }

        private StruttureDati.IDMsg AggiornaArticolo(List<Articolo> articoli, out string msgErr)
        {
            StruttureDati.IDMsg retVal = StruttureDati.IDMsg.OK;
            msgErr = string.Empty;

            //cerco gli elementi doppi:
            List<Articolo> art = new List<Articolo>();
            List<Articolo> art_doppi = new List<Articolo>();
            for (int i = 0; i < articoli.Count; i++)
            {
                if (!art.Contains(articoli[i]))
                {
                    art.Add(articoli[i]);
                }
                else
                {
                    art_doppi.Add(articoli[i]);
                }
            }
            articoli = art;

            //lista aggiornata degli articoli e dei reparti:
            List<vrcorelib.Articoli> trans_art = new List<vrcorelib.Articoli>();
            // Read after AggiornaReparti has run, so the department list already holds departments
            // added from the same file. The new-article join below needs them. retVal is passed by
            // ref to both calls, so any status they leave there is returned unless the bulk import
            // fails.
            _db.ListaArticoli(ref trans_art, ref retVal);
            List<vrcorelib.Reparti> trans_rep = new List<vrcorelib.Reparti>();
            _db.ListaReparti(ref trans_rep, ref retVal);
            //recupero i dati degli articoli esistenti gli applico i nuovi prezzi solo se esistono a db
            var available =
                from a1 in trans_art
                join a2 in articoli on a1.CodiceArticolo equals a2.Codice
                select a2;
            //recupero i nuovi articoli da aggiungere
            var newElements =
                from a2 in articoli
                select a2;
            // Excel articles not found in the database. Except also drops repeats by Articolo's
            // equality.
            var trans_newElements = newElements.Except<Articolo>(available);

            //li aggiorno nel database:
            var updatedArtWithReparto =
                from a1 in trans_art
                join a2 in available on a1.CodiceArticolo equals a2.Codice
                select new BulkInsertArt
                {
                    CodiceArticolo = a2.Codice,
                    AlfaArticolo = a2.Descrizione,
                    CodiceReparto = a1.CodiceReparto,
                    TimeRestrictedStart = a1.TimeRestrictedStart,
                    TimeRestrictedStop = a1.TimeRestrictedStop,
                    AgeResticted = a1.AgeResticted,
                    DataScadenza = a1.DataScadenza,
                    Attivo = a1.Attivo,
                    UnitaMisura = a1.UnitaMisura,
                    Tipologia = a1.Tipologia,
                    GestisciQta = a1.GestisciQta,
                    GestisciVarianti = a1.GestisciVarianti,
                    QtaInMagazino = a1.QtaInMagazino,
                    SottoScorta = a1.SottoScorta,
                    PrezzoDaPercRicarico = a1.PrezzoDaPercRicarico,
                    QtaRiordino = a1.QtaRiordino,
                    PrezzoDiVendita = a2.PrezzoVendita,
                    NumeroDecimali = a1.NumeroDecimali,
                    Note = string.Empty
                };

            // The inner join on the department code drops any new article whose department isn't
            // in the database. For example, an Excel row with department 7 yields no record when
            // the department list has no code 7. The new article is written with stock 0, active,
            // and no time, age or expiry limits.
            var newArtWithReparto =
                from a1 in trans_newElements
                join a2 in trans_rep on a1.CodiceReparto equals a2.CodiceReparto
                select new BulkInsertArt
                    {
                        CodiceArticolo = a1.Codice,
                        AlfaArticolo = a1.Descrizione,
                        CodiceReparto = a2.CodiceReparto,
                        TimeRestrictedStart = null,
                        TimeRestrictedStop = null,
                        AgeResticted = 0,
                        DataScadenza = null,
                        Attivo = true,
                        UnitaMisura = a1.UnitaDiMisura,
                        Tipologia = a1.TipoArticolo,
                        GestisciQta = false,
                        GestisciVarianti = false,
                        QtaInMagazino = 0,
                        SottoScorta = 0,
                        PrezzoDaPercRicarico = false,
                        QtaRiordino = 0,
                        PrezzoDiVendita = a1.PrezzoVendita,
                        NumeroDecimali = a1.numDecimali,
                        Note = string.Empty,
                    };
            _ArticoliDaInserire.Clear();
            // The LINQ queries run only at these ToList calls. New articles are added first, then
            // updated ones.
            _ArticoliDaInserire.AddRange(newArtWithReparto.ToList<BulkInsertArt>());
            _ArticoliDaInserire.AddRange(updatedArtWithReparto.ToList<BulkInsertArt>());


            // Only ErroreSQL counts as a failure here. Any other result leaves retVal as it was.
            if (_db.BulkImportArticoli(_ArticoliDaInserire, ref msgErr) == vrdbInterface.InterfacciaDB.RisultatiDB.ErroreSQL)
            {
                retVal = IDMsg.ImpossibileScriverRecord;
            }

            return retVal;
        }

        private StruttureDati.IDMsg AggiornaEAN(List<Articolo> articoli, out string msgErr)
        {
            StruttureDati.IDMsg retVal = StruttureDati.IDMsg.OK;
            msgErr = string.Empty;

            //cerco gli elementi doppi:
            List<Articolo> art = new List<Articolo>();
            List<Articolo> art_doppi = new List<Articolo>();
            for (int i = 0; i < articoli.Count; i++)
            {
                if (!art.Contains(articoli[i]))
                {
                    // Rows with a null or empty EAN are skipped. If no row has one, no database
                    // call is made and the method returns OK.
                    if (!string.IsNullOrEmpty(articoli[i].CodiceEAN))
                        art.Add(articoli[i]);
                }
                else
                {
                    art_doppi.Add(articoli[i]);
                }
            }
            articoli = art;

            if (articoli.Count > 0)
            {
                #region inserisco i barcode

                List<BulkInsertEAN> ArticoliEAN = new List<BulkInsertEAN>();
                for (int i = 0; i < articoli.Count; i++)
                {
                    // Each barcode takes the article's code and description and starts with zero
                    // stock, reorder and minimum quantities.
                    ArticoliEAN.Add(new BulkInsertEAN
                                        {
                                            CodiceEAN = articoli[i].CodiceEAN,
                                            CodiceArticolo = articoli[i].Codice,
                                            AlfaEAN = articoli[i].Descrizione,
                                            QtaInMagazino = 0,
                                            QtaRiordino = 0,
                                            SottoScorta = 0,
                                        });
                }

                _EanDaInserire.Clear();
                _EanDaInserire.AddRange(ArticoliEAN);
                if (_db.BulkImportEAN(_EanDaInserire, ref msgErr) == vrdbInterface.InterfacciaDB.RisultatiDB.ErroreSQL)
                {
                    retVal = IDMsg.ImpossibileScriverRecord;
                }

                #endregion
            }

            return retVal;
        }

        private void AggiornaLavagna(string msg, System.Drawing.Color forecolor)
        {

            // Puts a zero-length selection at the end so the colour applies only to the text added
            // next.
            richTextBoxLavagna.SelectionStart = richTextBoxLavagna.TextLength;
            richTextBoxLavagna.SelectionLength = 0;
            richTextBoxLavagna.SelectionColor = forecolor;
            richTextBoxLavagna.AppendText(msg + "\r\n");
            // Sets the colour back to the control's ForeColor so later text doesn't keep this
            // line's colour.
            richTextBoxLavagna.SelectionColor = richTextBoxLavagna.ForeColor;
        }


        /// <summary>
        /// Runs on the worker thread. The argument is unused. res tracks only the Excel loads and
        /// exceptions, while _msg tracks the database steps.
        /// </summary>
        private void Importa(object o)
        {
            int res = 0;
            string errMsg = string.Empty;

            aggiornamentoLavagna al = new aggiornamentoLavagna(AggiornaLavagna);

            try
            {
                // Disabling Close here is also what makes OnFormClosing cancel any close until
                // finally turns it back on.
                this.Invoke(new MethodInvoker(delegate { buttonStart.Enabled = false; }));
                this.Invoke(new MethodInvoker(delegate { buttonClose.Enabled = false; }));

                //azzero lavagnetta
                this.Invoke(new MethodInvoker(delegate { richTextBoxLavagna.Clear(); }));

                // file e "Azzera db" si leggono sul thread della finestra
                string nomeFile = (string)this.Invoke(new Func<string>(delegate { return textBoxFileDaImportare.Text; }));
                // Control values are read once, on the UI thread, so later edits in the window
                // don't affect a run already going.
                bool azzeraDB = (bool)this.Invoke(new Func<bool>(delegate { return checkBoxAzzeraDB.Checked; }));

                if (res == 0)
                {
                    this.Invoke(al, "Caricamento reparti dal file: " + nomeFile + "...", System.Drawing.Color.Black);
                    //Apro il file excel e lo carico a memoria
                    res = _gfr.CaricaFileReparti(nomeFile, out errMsg);
                    if (res != 0)
                    {
                        StruttureDati.CommonElements.LogErrori(_PathLog, errMsg);
                        this.Invoke(al, "ERRORE", System.Drawing.Color.Red);
                    }
                    else
                    {
                        this.Invoke(al, "Reparti caricati " + _gfr.ListaRepartiCaricata.Count.ToString(), System.Drawing.Color.Blue);
                    }
                }

                if (res == 0)
                {
                    this.Invoke(al, "Caricamento articoli dal file: " + nomeFile + "...", System.Drawing.Color.Black);
                    //Apro il file excel e lo carico a memoria
                    res = _gft.CaricaFileArticoli(nomeFile, out errMsg);
                    if (res != 0)
                    {
                        StruttureDati.CommonElements.LogErrori(_PathLog, errMsg);
                        this.Invoke(al, "ERRORE", System.Drawing.Color.Red);
                    }
                    else
                    {
                        this.Invoke(al, "Articoli caricati " + _gft.ListaArticoliCaricata.Count.ToString(), System.Drawing.Color.Blue);
                    }
                }

                if (res == 0)
                {
                    StruttureDati.IDMsg _msg = IDMsg.OK;

                    //AzzeraDB:
                    if (azzeraDB)
                    {
                        this.Invoke(al, "Cancellazione reparti ed articoli...", System.Drawing.Color.Black);
                        // If the reset leaves _msg not OK, no writing step runs, and the last
                        // branch shows the text for that code.
                        _db.AzzeraTabellaReparti(ref _msg);
                        if (_msg == IDMsg.OK) this.Invoke(al, "Cancellazione eseguita", System.Drawing.Color.Blue);
                    }

                    // Caricamento REPARTI                    
                    if (_msg == IDMsg.OK)
                    {
                        this.Invoke(al, "Aggiornamento database reparti...", System.Drawing.Color.Black);
                        //Aggiorno i reparti
                        _msg = AggiornaReparti(_gfr.ListaRepartiCaricata, out errMsg);
                        if (_msg == IDMsg.OK) this.Invoke(al, "Reparti aggiornati", System.Drawing.Color.Blue);
                    }

                    // Caricamento ARTICOLI
                    if (_msg == IDMsg.OK)
                    {
                        this.Invoke(al, "Aggiornamento database articoli...", System.Drawing.Color.Black);
                        //Aggiorno i prodotti
                        _msg = AggiornaArticolo(_gft.ListaArticoliCaricata, out errMsg);
                        if (_msg == IDMsg.OK) this.Invoke(al, "Articoli aggiornati", System.Drawing.Color.Blue);
                    }

                    // Caricamento BARCODE
                    if (_msg == IDMsg.OK)
                    {
                        this.Invoke(al, "Aggiornamento database barcode...", System.Drawing.Color.Black);
                        //Aggiorno i barcode
                        _msg = AggiornaEAN(_gft.ListaArticoliCaricata, out errMsg);
                        if (_msg == IDMsg.OK) this.Invoke(al, "barcode aggiornati", System.Drawing.Color.Blue);
                    }


                    // Reached with the code of the first step that failed, or OK if every step
                    // passed.
                    if (_msg == IDMsg.OK)
                    {
                        this.Invoke(al, "Operazione terminata", System.Drawing.Color.Black);

                    }
                    else
                    {
                        // _messaggi turns the IDMsg code into the text shown in red. errMsg from
                        // the database is not shown.
                        this.Invoke(al, _messaggi.Messaggio(_msg), System.Drawing.Color.Red);
                    }
                }
            }
            catch (Exception ex)
            {
                // The full exception text, stack included, goes to the log file. The window shows
                // only the message.
                res = -1;
                errMsg = ex.ToString();
                StruttureDati.CommonElements.LogErrori(_PathLog, errMsg);
                this.Invoke(al, "ERRORE:" + ex.Message, System.Drawing.Color.Red);
            }
            finally
            {
                // res stays 0 when a database step returns an error, so the cached XML files are
                // deleted in that case too. They are kept only after an Excel load failure or an
                // exception.
                if (res == 0)
                {
                    PulisciFileVassoi();
                }
                // Runs in every outcome, so the window can be closed again and a new import
                // started.
                this.Invoke(new MethodInvoker(delegate { buttonStart.Enabled = true; }));
                this.Invoke(new MethodInvoker(delegate { buttonClose.Enabled = true; }));
            }
        }

        /// <summary>
        /// Deletes up to five XML files whose paths come from FrameworkConfigurazione, each one
        /// only if it is present.
        /// </summary>
        private void PulisciFileVassoi()
        {
            //cancello i listini se esistono
            if (System.IO.File.Exists(FrameworkConfigurazione.UtilityFileListini.FileListiniXML))
            {
                System.IO.File.Delete(FrameworkConfigurazione.UtilityFileListini.FileListiniXML);
            }
            //cancello i pagamenti se esistono
            if (System.IO.File.Exists(FrameworkConfigurazione.UtilityFilePagamenti.FileTenderXML))
            {
                System.IO.File.Delete(FrameworkConfigurazione.UtilityFilePagamenti.FileTenderXML);
            }
            //cancello i reparti se esistono
            if (System.IO.File.Exists(FrameworkConfigurazione.UtilityFileReparti.FileRepartiXML))
            {
                System.IO.File.Delete(FrameworkConfigurazione.UtilityFileReparti.FileRepartiXML);
            }
            //cancello le varianti se esistono
            if (System.IO.File.Exists(FrameworkConfigurazione.UtilityFileVarianti.FileVariantiXML))
            {
                System.IO.File.Delete(FrameworkConfigurazione.UtilityFileVarianti.FileVariantiXML);
            }
            //cancello i modificatori se esistono
            if (System.IO.File.Exists(FrameworkConfigurazione.UtilityFileModificatori.FileModificatoriXML))
            {
                System.IO.File.Delete(FrameworkConfigurazione.UtilityFileModificatori.FileModificatoriXML);
            }
        }

        private void buttonStart_Click(object sender, EventArgs e)
        {
            // Importa takes an object, so this is a parameterized thread start, and Start() with
            // no argument passes null. The thread is not marked background, so the process waits
            // for it to finish.
            Thread t = new Thread(Importa);
            t.Start();
        }

        private void buttonScegliFile_Click(object sender, EventArgs e)
        {
            OpenFileDialog ofd = new OpenFileDialog();
            ofd.Title = "Selezionare il file excell per il caricamento degli articoli";
            ofd.Filter = "Excel Worksheets (97-2003)|*.xls" + "|Excel Worksheets|*.xlsx";
            // The dialog result is ignored. On cancel FileName is still empty, so the text box
            // keeps its old value.
            ofd.ShowDialog();

            if (!string.IsNullOrEmpty(ofd.FileName))
            {
                textBoxFileDaImportare.Text = ofd.FileName;
            }
        }

        private void buttonClose_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            // Close disabilitato: l'importazione è in corso e la finestra resta aperta fino alla fine
            if (!buttonClose.Enabled)
                e.Cancel = true;
            base.OnFormClosing(e);
        }
    }
}
