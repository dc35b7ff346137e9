/*
 * Runs the till's background jobs on timers. One job polls the bill-request folder and signals the
 * bar touch screen. On a slave till, another uploads the queued receipts to the master. A third
 * turns handheld orders into ticket files, one per production centre. The receipt queue file is
 * shared by the enqueue and upload paths, and both lock the same named mutex. That way a receipt
 * cannot be appended between the upload's load and its delete. StartServerPalmari registers the
 * listener's static callbacks before it starts listening.
 */
namespace SaleEngineLibrary {
  using CommonLibrary;
  using Palmare.networking;
  using Palmare.FromAndroid;
  using StruttureDati;
  using System;
  using System.Collections.Concurrent;
  using System.Collections.Generic;
  using System.Data;
  using System.Data.SqlClient;
  using System.IO;
  using System.IO.Ports;
  using System.Linq;
  using System.Text;
  using System.Threading;
  using System.Collections;
  using vrdbInterface;
  using VisualRetail.DriverPeriferiche;
  using VisualRetail.DriverPeriferiche.Stampanti;
  using VisualRetail.DriverPeriferiche.Tastiere;
  using VisualRetail.DriverPeriferiche.TOUCH;
  using vrcorelib;
  using vrcorelib.StruttureDati.Rete_MASTER_SLAVE;

  public partial class TransactionActivity {
    // * TIMER --inizio-------------------------------------------------------------------------
    private Timer _timerConto;
    /// <summary>
    /// Named mutex, so it is system-wide. Any of three methods creates it lazily. It keeps the
    /// queue file's read-modify-write in AccodaDatiVenditeDaInviare from interleaving with the
    /// load-send-delete in InvioVendite.
    /// </summary>
    private Mutex _mInvioVendite;
    private Timer _tmrInvioVendite;
    private Mutex _mCProd;
    private Timer _tmrCProd;
    private Mutex _mRicezioneDati;
    private Timer _tmrRicezioneDati;
    private Mutex _sincRicezioneComande = new Mutex();
    private Sequenze _sequenzaAttiva;
    // * TIMER --fine-------------------------------------------------------------------------

    private StratoFisico _sf;
    private Queue<ElencoTastiComando> _codaTasti;
    private FileMessaggi _messaggi;
    private ItemActivity _IA;
    private InterfacciaDB _db;
    decimal _qtaImpostata;
    decimal _PrezzoImpostato;
    bool _VenditaDaListino;
    decimal _PercScontoImpostata;
    bool _AzzeraImpostazioni;
    decimal _ModificatoreImpostato;
    OperatoreTransazione _operatore;
    TransactionCfg _tcfg;
    string _UltimoEAN;
    bool _InviaNuoviArticoliACentroDiProduzione;
    Tavolo _TavoloAttivo;
    Ombrellone _OmbrelloneAttivo;
    
    bool _NeedInit;
    bool _InStampa;
    bool _FpuNeedReset;
    bool _AttivaRicezionedaScanner;
    GestoreLicenze licenza;
    bool _DatFPULetta;
    DateTime _dtfp;
    int _SecondiDELAY;
    private bool _DivisioneConto;
    private bool _SospendiDivisioneConto;
    private ConfigurazioneRETE _Rete;
    private Mutex _mSincScaricoMagazzino;
    private bool _StampaRigaFineInsieme;
    private Mutex _SincTaskVisuOutput;

    /// <summary>
    /// The object parameter is ignored, which lets this run as a callback or parameterized thread
    /// start. Every delegate is assigned before StartListening, so an incoming connection never
    /// finds a handler unset.
    /// </summary>
    private void StartServerPalmari(object o)
    {
      Palmare.networking.AsynchronousSocketListener.SalvaComanda = new dlSalvaComanda(SalvaComanda);
      Palmare.networking.AsynchronousSocketListener.RegistraPalmare = new dlRegistraPalmare(RegistraPalmare);
      Palmare.networking.AsynchronousSocketListener.RegistraCassaSlave = new dlRegistraCassaSlave(RegistraCassaSlave);
      Palmare.networking.AsynchronousSocketListener.SalvaComandaCassaSLAVE = new dLRiceviSCT(SalvaComandaCassaSLAVE);
      Palmare.networking.AsynchronousSocketListener.SalvaVenditeSLAVE = new dlRiceviVendite(SalvaVenditeSLAVE);
      AsynchronousSocketListener.StartListening(licenza, _tcfg, _Rete);
    }

    public void StartNotificheConto()
    {
      // The first check runs after 1 second, then one runs every 5 seconds. Keeping the Timer in a
      // field keeps it reachable, so it is not collected and keeps firing.
      _timerConto = new Timer(new TimerCallback(NotificaRichiesteConto), null, 1000, 5 * 1000);
    }

    public void NotificaRichiesteConto(Object o)
    {
      try
      {
        //controllo la comparsa nella cartella delle richieste del conto
        if (!Directory.Exists(richiestaconto.WorkPath)) {
          Directory.CreateDirectory(richiestaconto.WorkPath);
        }
        List<string> fileArrivati = new List<string>(Directory.GetFiles(richiestaconto.WorkPath, "*.*"));
        // Files are only counted here, not consumed. While any request file remains and the
        // receipt is closed, the touch screen gets the same message every 5 seconds.
        if (fileArrivati.Count > 0 && _IA.Scontrino.ScontrinoChiuso) { //posso stampare il conto sono subito dopo la chiusura e se non ci sono vendite in sospeso
          VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(EnumTipo.BAR, 8, Encoding.ASCII.GetBytes("APRI"));
        }
      }
      catch (Exception ex)
      {
        CommonElements.LogErrori(ex.ToString());
      }
    }

    public void StartInvioVendite()
    {
      if (_mInvioVendite == null) {
        _mInvioVendite = new Mutex(false, "sinc_InvioVendite");
      }
      // Fires after 1 second, then every second. A tick that outlasts the period makes later ticks
      // block on the mutex rather than run alongside it.
      _tmrInvioVendite = new Timer(new TimerCallback(InvioVendite), null, 1000, 1 * 1000);
    }

    public void InvioVendite(Object o)
    {
      try
      {
        if (_mInvioVendite == null) {
          _mInvioVendite = new Mutex(false, "sinc_InvioVendite");
        }
        _mInvioVendite.WaitOne();
        // On a non-slave till the tick does nothing, but finally still releases the mutex.
        if (_Rete.CfgRete == CommonElements.TipoRete.SLAVE) {
          DataCollection dc = new DataCollection();
          string error_msg = string.Empty;
          // The early return still passes through finally, so the mutex is released even when the
          // queue cannot be loaded.
          if (dc.Carica(CommonElements.FileScontriniDaInviare, ref error_msg) != 0) {
            CommonElements.LogErrori(string.Concat("ERRORE InvioVendite, " , error_msg)); return;
          }
          if (dc.ElencoScontrini.Count() > 0) {
            // Only the first configured slave entry is used as the upload target.
            InvioScontriniSlaveToMaster msim = new InvioScontriniSlaveToMaster(_Rete.DatiSlave[0], dc);
            // The queue file is deleted only when Invia returns 0. Otherwise the whole set stays
            // and is sent again on the next tick.
            if (msim.Invia(ref error_msg) == 0) {
              File.Delete(CommonElements.FileScontriniDaInviare);
            }
          }
        }
      } catch (Exception exc) {
        CommonElements.LogErrori(exc.ToString());
      } finally {
        _mInvioVendite.ReleaseMutex();
      }
    }

    /// <summary>
    /// Appends one receipt to the on-disk queue by loading, adding and saving it again. It holds
    /// the upload's mutex so the append cannot fall between InvioVendite loading the file and
    /// deleting it.
    /// </summary>
    public void AccodaDatiVenditeDaInviare(Scontrino sct)
    {
      try {
        if (_mInvioVendite == null) {
          _mInvioVendite = new Mutex(false, "sinc_InvioVendite");
        }
        _mInvioVendite.WaitOne();
        if (_Rete.CfgRete == CommonElements.TipoRete.SLAVE) {
          DataCollection dc = new DataCollection();
          string error_msg = string.Empty;
          // When loading fails, sct is not added and the error is only logged. The mutex is still
          // released in finally.
          if (dc.Carica(CommonElements.FileScontriniDaInviare, ref error_msg) != 0) {
            CommonElements.LogErrori(string.Concat("ERRORE AccodaDatiVenditeDaInviare, " , error_msg)); return;
          }
          dc.ElencoScontrini.Add(sct);
          dc.Salva(CommonElements.FileScontriniDaInviare);
        }
      } catch (Exception exc) {
        CommonElements.LogErrori(exc.ToString());
      } finally {
        _mInvioVendite.ReleaseMutex();
      }
    }

    public void StartInvioCentriProduzione() {
      // Only the tick that took the mutex releases it, so a second call reuses it as it is.
      if (_mCProd == null) {
        _mCProd = new Mutex(false, "sinc_CProd");
      }
      _tmrCProd = new Timer(new TimerCallback(InvioCentriProduzione), null, 1000, 1 * 1000);
    }

    public void InvioCentriProduzione(Object o)
    {
      try {
        // There is no null check here, so StartInvioCentriProduzione must create _mCProd before
        // the timer's first tick. Both steps run under one lock, so ticks never overlap.
        _mCProd.WaitOne();
        ProduzioneFile();
        InvioFile();
      } catch (Exception exc) {
        CommonElements.LogErrori(exc.ToString());
      } finally {
        _mCProd.ReleaseMutex();
      }
    }

    /// <summary>
    /// Handles each order file in the handheld folder. It groups the order's articles by production
    /// centre and then by department. For each centre it writes one XML ticket per copy, then
    /// deletes the order.
    /// </summary>
    private void ProduzioneFile() {
      //controllo la comparsa nella cartella comanda_PC
      if (!Directory.Exists(Palmare.FromAndroid.comanda.WorkPath)) {
        Directory.CreateDirectory(Palmare.FromAndroid.comanda.WorkPath);
      }
      List<string> fileArrivati = new List<string>(Directory.GetFiles(Palmare.FromAndroid.comanda.WorkPath, "*.*"));

      //leggo tutti i file presenti nella directory
      string error_msg = string.Empty;
      IDMsg idmsg = IDMsg.OK;
      List<CPBox> cpBox;
      comanda comanda;
      // cpBox is rebuilt for every file, so grouping never mixes articles from different orders.
      for (int z = 0; z < fileArrivati.Count; z++) {
        cpBox = new List<CPBox>();
        comanda = new comanda();
        if (comanda.FromXmlFile(fileArrivati[z], ref error_msg) == 0) {
          // * 1. estrai le informazioni per popolare l'INTESTAZIONE della comanda
          CPBox cp;
          CPBoxRep cpRep;
          // The printed order time is the file's creation time, not a value from the order.
          DateTime dataOraOrdine = new FileInfo(fileArrivati[z]).CreationTime;
          String stringDataOraOrdine = dataOraOrdine.ToString("dd-MM-yyyy   HH:mm");
          //* 2. estrai gli articoli e li raggruppa per centro di produzione e reparto
          for (int x = 0; x < comanda.ElencoArticoli.ListaArticoli.Count; x++) {
            Palmare.FromAndroid.Articolo art = comanda.ElencoArticoli.ListaArticoli[x];
            Articoli mArt = new Articoli();
            _db.LeggiArticolo(art.Codice, ref mArt, ref idmsg); //leggo il record in contemporanea prendendo anche le info relative alla categori merceologica
            // An article is skipped if its read does not return OK or its department has no
            // production-centre code. It then appears on no ticket.
            if (idmsg == IDMsg.OK)
            if (mArt.Reparti.CodiceCProd != null) {
              cp = new CPBox() {
                Codice = mArt.Reparti.CentriDiProduzione.Codice,
                Alfa = mArt.Reparti.CentriDiProduzione.Descrizione,
                Ip = mArt.Reparti.CentriDiProduzione.IndirizzoIP,
                Porta = mArt.Reparti.CentriDiProduzione.PortaTCP,
                NumeroCopie = mArt.Reparti.CentriDiProduzione.NumCopie >= 1 ? mArt.Reparti.CentriDiProduzione.NumCopie : 1
              };
              if (comanda.info.operatore.AlfaOperatore.Trim() != string.Empty) {
                cp.Intestazione.Add("CAMERIERE");
                cp.Intestazione.Add(comanda.info.operatore.AlfaOperatore);
                cp.Intestazione.Add(" ");
              }
              cp.Intestazione.Add(string.Concat("SALA: ", CommonElements.NomeSala(comanda.info.sala)));
              cp.Intestazione.Add(string.Concat("TAVOLO: ", comanda.info.tavolo));
              cp.Intestazione.Add(stringDataOraOrdine);
              // Covers are printed only when the value is numeric and above zero. For example, "4"
              // prints "COPERTI: 4", while "0" or an empty value prints nothing.
              if (!String.IsNullOrEmpty(comanda.info.coperti) && CommonElements.isNumeric(comanda.info.coperti.Trim()) && Convert.ToInt32(comanda.info.coperti) > 0) {
                cp.Intestazione.Add(string.Concat("COPERTI: ", comanda.info.coperti));
              }
              // A new CPBox is built for every article. Whether a second article joins an existing
              // box depends on CPBox equality in Contains and IndexOf. When a box matches, the
              // headers of the newer instance are dropped.
              if (!cpBox.Contains(cp)) {
                cpBox.Add(cp);
              }
                cpRep = new CPBoxRep() {
                Codice = mArt.Reparti.CodiceReparto,
                Alfa = mArt.Reparti.DescrizioneReparto,
                Fincatura = mArt.Reparti.PreFincaSuCentroDiProduzione,
                ElencoArt = new List<Palmare.FromAndroid.Articolo>()
              };
              // Departments are merged the same way inside the centre's box, through CPBoxRep
              // equality.
              if (!cpBox[cpBox.IndexOf(cp)].elencoReparti.Contains(cpRep)) {
                cpBox[cpBox.IndexOf(cp)].elencoReparti.Add(cpRep);
              }
              int indCp = cpBox.IndexOf(cp);
              int indCpRep = cpBox[indCp].elencoReparti.IndexOf(cpRep);
              // IndexOf returns the stored matching department, so the article goes into the list
              // already held in cpBox and not into the fresh cpRep.
              cpBox[indCp].elencoReparti[indCpRep].ElencoArt.Add(art);
            }
          }//* 2. fine ciclo
        } else {
          // A file still being written, or malformed, stays for the next tick.
          CommonElements.LogErrori("ProduzioneFile " + fileArrivati[z] + ": " + error_msg);
          // The continue skips both writing and deleting for this file.
          continue;
        }
        //* 3. creo i file rispetto ai dati calcolati
        List<string> fileScritti = new List<string>();
        bool scritti = true;
        // If no article maps to a centre, cpBox is empty. Nothing is written, scritti stays true
        // and the order is deleted.
        for (int x = 0; x < cpBox.Count; x++) {
          for (int c = 0; c < cpBox[x].NumeroCopie; c++) {
            // For example, sala 1, tavolo 12, centre "Cucina" and the first copy give
            // "C_S1_T12_Cucina_001". The copy number keeps each copy's name distinct.
            string nomefile = NomeFileValido(string.Concat("C_S" , comanda.info.sala , "_T" , comanda.info.tavolo , "_" , cpBox[x].Alfa , "_" , (c + 1).ToString("000")));
            // The tick count is appended after sanitizing and is only digits, which separates
            // tickets for the same table and centre written at different times.
            string pathToWrite = Path.Combine(Palmare.FromAndroid.comanda.SendPath , (string.Concat(nomefile , "_" , DateTime.Now.Ticks.ToString())));
            if (CPBox.ToXmlFile(cpBox[x], pathToWrite, out error_msg) == 0) {
              fileScritti.Add(pathToWrite);
            } else {
              scritti = false;
              CommonElements.LogErrori("ProduzioneFile " + pathToWrite + ": " + error_msg);
            }
          }
        }
        //* 3. elimino i dati in ingresso
        // If a ticket could not be written, the command stays for the next tick and the tickets
        // already written are removed, so none is printed twice.
        if (scritti)
          File.Delete(fileArrivati[z]);
        else
          fileScritti.ForEach(File.Delete);
        //* 4. fine
      }
    }

    /// <summary>
    /// Replaces every character that Path.GetInvalidFileNameChars lists with '_'. Because path
    /// separators are in that list, the result is a single name component; for example, "Bar/Pizza"
    /// becomes "Bar_Pizza".
    /// </summary>
    private static string NomeFileValido(string nome)
    {
      char[] nonValidi = Path.GetInvalidFileNameChars();
      StringBuilder sb = new StringBuilder(nome.Length);
      foreach (char ch in nome) {
        sb.Append(Array.IndexOf(nonValidi, ch) >= 0 ? '_' : ch);
      }
      return sb.ToString();
    }
  }
}
