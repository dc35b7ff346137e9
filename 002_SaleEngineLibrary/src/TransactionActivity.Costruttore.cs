/*
 * Sets up the sale transaction engine. The constructor resets flags, deletes the leftover
 * bill-portion and receipt files and clears the active table and umbrella, then builds the
 * configuration, license and network objects. It seeds the receipt with a header and a trailer,
 * logs an operator in and prunes old data and logs. It then wires the touchscreen, scanner and
 * receipt events to this class's handlers, picks printer drivers from the license and starts the
 * restaurant services and slave mode. The file also holds a one-time fiscal printer reset and a
 * filter that decides which keys the active sequence accepts.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using VisualRetail.DriverPeriferiche;
using VisualRetail.DriverPeriferiche.Tastiere;
using StruttureDati;
using CommonLibrary;



namespace SaleEngineLibrary
{
    public partial class TransactionActivity
    {
        /// <summary>
        /// Builds a fresh ItemActivity over the current _db and _Rete and loads an empty receipt
        /// into it. _Rete must already exist, which is why the constructor calls this only after
        /// creating it. Each indicator's progressive is the list count plus one, so the header gets
        /// 1 and the trailer gets 2.
        /// </summary>
        private void AttivaScontrin()
        {
            _IA = new ItemActivity(_db, _Rete);
            List<ItemSct> listaIndicatori = new List<ItemSct>();

            // The register number comes from the first slave's LastECRNumber when the network is
            // configured as SLAVE; otherwise it is the literal "1".
            listaIndicatori.Add(new HeaderSct()
            {
                ProgressivoNelloScontrino = listaIndicatori.Count + 1,
                DataOraVendita = DateTime.Now,
                Validita = FlagValidita.Modificabile | FlagValidita.Memorizzabile | FlagValidita.profilo_DGFE_NO | FlagValidita.Solo_Non_Fiscale,
                Cassa = (_Rete.CfgRete == CommonElements.TipoRete.SLAVE) ? _Rete.DatiSlave[0].LastECRNumber.ToString() : "1",
                TipologiaTransazione = TipoTransazione.VenditaDalBanco
            });
            // The trailer starts with paid, total and change all at zero because the receipt has
            // no sale lines yet.
            listaIndicatori.Add(new TrailerSct()
            {
                ProgressivoNelloScontrino = listaIndicatori.Count + 1,
                DataOraVendita = DateTime.Now,
                Validita = FlagValidita.Modificabile | FlagValidita.Memorizzabile | FlagValidita.profilo_DGFE_NO | FlagValidita.Solo_Non_Fiscale,
                TotalePagato = 0,
                TotaleTransazione = 0,
                Resto = 0
            });
            _IA.Scontrino.AddItems(listaIndicatori.ToArray(), true);

            // Persists the data collection right after seeding, so it reflects the empty receipt.
            SalvaDATACollection();
        }

        public TransactionActivity(string OpCod, string OpPWD)
        {
            AttivaDB();
            _AttivaRicezionedaScanner = true;
            _InStampa = false;
            _FpuNeedReset = true;
            _DivisioneConto = false;
            _SospendiDivisioneConto = false;
            // Removing these files means a new engine never picks up a bill portion or receipt
            // left on disk by an earlier run.
            if (File.Exists(CommonElements.FilePorzioneConto))
                File.Delete(CommonElements.FilePorzioneConto);
            if (File.Exists(Scontrino.FileScontrin))
                File.Delete(Scontrino.FileScontrin);
            _NeedInit = true;
            _TavoloAttivo = new Tavolo();
            _TavoloAttivo.Inizializza();
            elementiGestioneTavoli.CancellaFileTavoloAttivo();
            _OmbrelloneAttivo = new Ombrellone();
            _OmbrelloneAttivo.Inizializza();
            elementiGestioneOmbrelloni.CancellaFileOmbrelloneAttivo();
            _UltimoEAN = string.Empty;
            _InviaNuoviArticoliACentroDiProduzione = false;
            _sequenzaAttiva = Sequenze.Nessuna;
            _codaTasti = new Queue<ElencoTastiComando>();
            _sf = new StratoFisico();                                    
            _messaggi = new FileMessaggi();
            _tcfg = new TransactionCfg(true);
            licenza = new GestoreLicenze();
            // The network configuration takes the license and the transaction configuration, so
            // both must be created first. AttivaScontrin on the next line depends on _Rete in
            // turn.
            _Rete = new vrcorelib.StruttureDati.Rete_MASTER_SLAVE.ConfigurazioneRETE(licenza, _tcfg);
            AttivaScontrin();            
            _operatore = new OperatoreTransazione();

            // Without the operator-management license, automatic login is forced on, whatever the
            // configuration says.
            if (licenza.GestioneOperatori == false)
            {
                _tcfg.LoginAutomatico = true;
            }

            // Automatic login takes precedence. Explicit credentials are used only when both code
            // and password are non-null and non-empty; otherwise no operator is logged in here.
            if (_tcfg.LoginAutomatico == true)
            {
                AutoLogInOperatore();
            }
            else if ((OpCod != null) && (OpCod != string.Empty) && (OpPWD != null) && (OpPWD != string.Empty))
            {
                LoingOperatoreStartup(OpCod, OpPWD);
            }


            // The same retention period in days drives pruning of both data collections and logs.
            CencellaDataCollectionVecchi(_tcfg.GiorniArchiviazioneDati);
            CommonElements.CencellaLogVecchi(_tcfg.GiorniArchiviazioneDati);
            _sf.Input.Touchscreen.ReceiveData += new RiceviComando(RiceviTasti);
            _sf.Input.Scanner.ReceiveData += new RiceviStringa(RiceviDaScanner);
            // Strings typed on the touchscreen go to the same handler as scanner reads, so both
            // follow one input path.
            _sf.Input.Touchscreen.ReceiveString += new RiceviStringa(RiceviDaScanner);

            // These handlers bind to the receipt of the ItemActivity that AttivaScontrin created,
            // so they must be attached after that call.
            _IA.Scontrino.BeginFiscal+=new Scontrino.DelegatoSenzaDati(BeginFiscal);
            _IA.Scontrino.BeginPayment+=new Scontrino.DelegatoSenzaDati(BeginPaiment);
            _IA.Scontrino.EndTransaction += new Scontrino.DelegatoSenzaDati(EndFiscal);
            _IA.Scontrino.VoidTransaction+=new Scontrino.DelegatoSenzaDati(VoidTransaction);
            _IA.Scontrino.SuspendTransaction+=new Scontrino.DelegatoSenzaDati(SuspendTransaction);
            _IA.Scontrino.EndTransactionSlave += new Scontrino.dlEndTransactionSlave(OperazioniEndFiscalSlave);
            _IA.Scontrino.BeginCashOUT += new Scontrino.DelegatoSenzaDati(BeginCashOUT);
            _IA.Scontrino.BeginCashIN += new Scontrino.DelegatoSenzaDati(BeginCashIN);
            _IA.Scontrino.BeginRecuperoCrediti += new Scontrino.DelegatoSenzaDati(BeginRecuperoCrediti);
            

            // Without the fiscal printer license, the emulator driver replaces the fiscal output
            // driver.
            if (!licenza.UtilizzaFiscalPrinter)
            {
                _sf.Output.driverFPU = new VisualRetail.DriverPeriferiche.FPU.DriverFPUEmulatore();                                
            }

            if (!licenza.UtilizzaSleepPrinter)
            {
                _sf.Output.SlipPrinterAttiva = false;
            }

            
            // Clear is called with no key to bring the engine into its idle state before the
            // background services start.
            Clear(ElencoTastiComando.Nessun_Tasto);
            StartVRRistora();

            StartSlaveMode();
        }

       

        /// <summary>
        /// Runs only with the restaurant license. The handheld server is queued on a thread-pool
        /// thread, while production-centre sending and bill notifications are started from the
        /// calling thread.
        /// </summary>
        private void StartVRRistora()
        {
            //Se licenza ristorante attiva
            if (licenza.LicenzaRistoAttiva)
            {
                ThreadPool.QueueUserWorkItem(StartServerPalmari);
                StartInvioCentriProduzione();
                StartNotificheConto();
            }
        }

        /// <summary>
        /// Resets the fiscal printer once. The constructor sets _FpuNeedReset, and a successful
        /// reset clears it so later calls do nothing. On failure the flag stays set, so the next
        /// call retries after the error is shown. The string passed by reference is not read
        /// afterwards.
        /// </summary>
        private void initFP()
        { 
            if (_FpuNeedReset)
            {
                string st = string.Empty;
                IDMsg e = (IDMsg)_sf.Output.driverFPU.Software_Reset(ref st);
                if (e == IDMsg.OK)
                {
                    _FpuNeedReset = false;
                }
                else
                {
                    //Errore
                    VisualizzaErrore(e, true);
                }
            }
        }

        /// <summary>
        /// Only decides whether a key is allowed in the current sequence and returns OK or
        /// OperazioneNonConsentita; it does not run the key. For example, Timbra_Pax is accepted in
        /// the error state but refused during CashIN, because it is not in the amount-entry list.
        /// </summary>
        private IDMsg AccettaTasto(ElencoTastiComando t)
        {              
            IDMsg ret = IDMsg.OK;

            // In the error state, only no-key, Clear, keyboard disable, pax stamping and reversal, and
            // the table and bill splitting commands get through; every other key is refused.
            if (_sequenzaAttiva == Sequenze.Errore)
            {
                if (((t == ElencoTastiComando.Nessun_Tasto) || (t == ElencoTastiComando.Clear) || (t == ElencoTastiComando.Disattiva_Tastiera))
                    || (t == ElencoTastiComando.Timbra_Pax) || (t == ElencoTastiComando.Timbra_Pax_Older)
                    || (t == ElencoTastiComando.Timbra_Elenco_Esclusioni) || (t == ElencoTastiComando.Storna_Pax) || (t == ElencoTastiComando.Storna_Pax_Older)
                    || (t == ElencoTastiComando.PARTIZIONE_CONTO_PER_CONSUMAZIONE)
                    || (t == ElencoTastiComando.CHIUDI_PARTE_DEL_TAVOLO)
                    || (t == ElencoTastiComando.FRAZIONA_UN_PRODOTTO)
                    || ((t == ElencoTastiComando.AnnullaPartizioneConto) || (t == ElencoTastiComando.SPOSTA_CONSUMAZIONI_A_NUOVO_TAVOLO)))
                {
                    ret = IDMsg.OK;
                }
                else
                {
                    ret = IDMsg.OperazioneNonConsentita;
                }
            }
            else
            {
                // Any sequence not listed here, including Nessuna, accepts every key.
                switch (_sequenzaAttiva)
                {
                    // Cash in, cash out and credit recovery take only amount entry: digits, comma,
                    // double zero, clear, delete and no-key, the amount key, and the tender and
                    // drawer-movement keys that end them.
                    case Sequenze.CashIN:
                    case Sequenze.CashOUT:
                    case Sequenze.Recupero_crediti:
                        {

                            switch (t)
                            {
                                case ElencoTastiComando.Zero:
                                case ElencoTastiComando.Uno:
                                case ElencoTastiComando.Due:
                                case ElencoTastiComando.Tre:
                                case ElencoTastiComando.Quattro:
                                case ElencoTastiComando.Cinque:
                                case ElencoTastiComando.Sei:
                                case ElencoTastiComando.Sette:
                                case ElencoTastiComando.Otto:
                                case ElencoTastiComando.Nove:
                                case ElencoTastiComando.Virgola:
                                case ElencoTastiComando.Clear:
                                case ElencoTastiComando.Doppio_Zero:
                                case ElencoTastiComando.Nessun_Tasto:
                                case ElencoTastiComando.Cancella:
                                case ElencoTastiComando.TslImpPrezzo:
                                case ElencoTastiComando.TslContanti:
                                case ElencoTastiComando.TslvMovimentoCassetto:
                                    {
                                        ret = IDMsg.OK;

                                        break;
                                    }
                                default:
                                    {
                                        ret = IDMsg.OperazioneNonConsentita;

                                        break;
                                    }
                            }

                            break;
                        }
                    default:

                        ret = IDMsg.OK;
                        break;
                }
            }

            return ret;
        }

        /// <summary>
        /// Single-key overload used by the touchscreen ReceiveData event; it wraps the key in a
        /// one-element array and hands it to the array overload.
        /// </summary>
        void RiceviTasti(ElencoTastiComando tasti)
        {
            RiceviTasti(new ElencoTastiComando[] { tasti });
        }
      
    }
}
