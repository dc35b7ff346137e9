using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Serialization;

namespace StruttureDati
{
    /// <summary>
    /// Lo scontrino in corso: le sue righe, i totali, lo stato e gli eventi che il motore ascolta.
    /// Stati: Nuovo (nessuna transazione aperta) → RigheInserite (prima riga di vendita,
    /// BeginFiscal) → Pagamenti (primo pagamento, BeginPayment) → StampaPossibile (pagato il
    /// totale, EndTransaction). AnnullaSct porta ad Annullato (VoidTransaction), SospendiSct a
    /// Chiuso (SuspendTransaction). Prelievi, versamenti e recupero crediti sono transazioni
    /// complete in una sola chiamata (BeginCashOUT/BeginCashIN/BeginRecuperoCrediti, poi
    /// EndTransaction). Si salva in XML (righe con i loro sottotipi; lo stato non si salva).
    /// </summary>
    public class Scontrino
    {
        public delegate void DelegatoSenzaDati();
        public delegate int dlEndTransactionSlave(object o, out string errMsg);

        #region Eventi

        /// <summary>Prima riga di vendita su uno scontrino nuovo: il gestore aggiunge la testata.</summary>
        public event DelegatoSenzaDati BeginFiscal;
        /// <summary>Primo pagamento.</summary>
        public event DelegatoSenzaDati BeginPayment;
        /// <summary>Transazione pagata o movimento di cassa registrato: il gestore aggiunge la chiusura.</summary>
        public event DelegatoSenzaDati EndTransaction;
        /// <summary>Annullo dello scontrino in corso.</summary>
        public event DelegatoSenzaDati VoidTransaction;
        /// <summary>Scontrino sospeso e scritto su FileScontrin.</summary>
        public event DelegatoSenzaDati SuspendTransaction;
        /// <summary>Subito prima di EndTransaction di una vendita: la cassa slave libera il tavolo sul master.</summary>
        public event dlEndTransactionSlave EndTransactionSlave;
        public event DelegatoSenzaDati BeginCashOUT;
        public event DelegatoSenzaDati BeginCashIN;
        public event DelegatoSenzaDati BeginRecuperoCrediti;

        #endregion

        static XmlSerializer _xml;
        StatiScontrino _stato;

        public Scontrino()
        {
            ElementiScontrino = new List<ItemSct>();
            _stato = StatiScontrino.Nuovo;
        }

        #region Righe

        public List<ItemSct> ElementiScontrino { get; set; }

        /// <summary>
        /// L'ultima testata dello scontrino (null se non ce n'è); assegnarla sostituisce l'ultima.
        /// </summary>
        [XmlIgnore]
        public HeaderSct Header
        {
            get { return Ultimo<HeaderSct>(); }
            set
            {
                int i = ElementiScontrino.FindLastIndex(e => e is HeaderSct);
                if (i < 0)
                    ElementiScontrino.Insert(0, value);
                else
                    ElementiScontrino[i] = value;
            }
        }

        public TrailerSct Trailer { get { return Ultimo<TrailerSct>(); } }
        public NoteFineScontrino NoteSct { get { return Ultimo<NoteFineScontrino>(); } }
        public ContoAllaRomana DivisioneAllaRomana { get { return Ultimo<ContoAllaRomana>(); } }
        public CommentoUnioneTavoliSct CommentiUnioneTavoli { get { return Ultimo<CommentoUnioneTavoliSct>(); } }

        /// <summary>Righe di vendita e resi (ArticoloSct e ResomerceSct, stornate comprese); vuoto se non ce ne sono.</summary>
        public ArticoloSct[] Articoli { get { return ElementiScontrino.OfType<ArticoloSct>().ToArray(); } }
        /// <summary>Pagamenti (solo PagamentoSct, stornati compresi); null se non ce ne sono.</summary>
        public PagamentoSct[] Pagamenti { get { return Righe<PagamentoSct>(); } }
        /// <summary>Carte prepagate usate; null se non ce ne sono.</summary>
        public CartaPrepagataSct[] UtilizzoPrepagate { get { return Righe<CartaPrepagataSct>(); } }
        public ClienteSct[] ClientiFiscali { get { return Righe<ClienteSct>() ?? new ClienteSct[0]; } }

        /// <summary>
        /// Tavolo a cui è legato lo scontrino: il tavolo attivo della cassa (vuoto se nessuno).
        /// </summary>
        public Tavolo TavoloAssociato
        {
            get { return elementiGestioneTavoli.IdentificaTavoloAttivo; }
        }

        /// <summary>
        /// Ultimo progressivo usato. La riga 1 è riservata alla testata, che gli eventi Begin*
        /// aggiungono con progressivo 1: così la prima riga di uno scontrino vuoto è la 2.
        /// </summary>
        public int ProgressivoSCTAttuale
        {
            get { return Math.Max(1, ElementiScontrino.Select(e => e.ProgressivoNelloScontrino).DefaultIfEmpty(0).Max()); }
        }

        T Ultimo<T>() where T : ItemSct
        {
            return (T)ElementiScontrino.LastOrDefault(e => e is T);
        }

        T[] Righe<T>() where T : ItemSct
        {
            T[] righe = ElementiScontrino.Where(e => e.GetType() == typeof(T)).Cast<T>().ToArray();
            return righe.Length > 0 ? righe : null;
        }

        /// <summary>Righe valide del tipo esatto T.</summary>
        IEnumerable<T> Valide<T>() where T : ItemSct
        {
            return ElementiScontrino.Where(e => e.GetType() == typeof(T) && e.Validita == FlagValidita.Valido).Cast<T>();
        }

        #endregion

        #region Stato

        public StatiScontrino StatoScontrinoFiscale { get { return _stato; } }

        bool Aperto
        {
            get { return _stato == StatiScontrino.RigheInserite || _stato == StatiScontrino.Pagamenti; }
        }

        /// <summary>Nessuna vendita in corso: scontrino nuovo, pagato, annullato o sospeso.</summary>
        public bool ScontrinoChiuso { get { return !Aperto; } }
        /// <summary>Transazione pagata per intero (o movimento di cassa registrato).</summary>
        public bool ScontrinoCompleto { get { return _stato == StatiScontrino.StampaPossibile; } }

        /// <summary>Vendite, resi, varianti e clienti: stati Nuovo e RigheInserite.</summary>
        public bool CanSellItem { get { return _stato == StatiScontrino.Nuovo || _stato == StatiScontrino.RigheInserite; } }
        /// <summary>Sconti e maggiorazioni: stato RigheInserite con almeno un articolo.</summary>
        public bool CanDiscountItem { get { return _stato == StatiScontrino.RigheInserite && Articoli.Length > 0; } }
        /// <summary>Pagamenti: stati RigheInserite e Pagamenti, con subtotale fiscale non negativo.</summary>
        public bool CanPay { get { return Aperto && SubTotaleFiscale >= 0; } }
        /// <summary>Prelievo: solo su scontrino Nuovo.</summary>
        public bool CanCashOUT { get { return _stato == StatiScontrino.Nuovo; } }
        /// <summary>Versamento: solo su scontrino Nuovo.</summary>
        public bool CanCashIN { get { return _stato == StatiScontrino.Nuovo; } }
        /// <summary>Recupero crediti: solo su scontrino Nuovo.</summary>
        public bool CanRecuperoCrediti { get { return _stato == StatiScontrino.Nuovo; } }
        /// <summary>Note: una sola, su scontrino aperto (prima della stampa).</summary>
        public bool CanAddNoteFineScontrino { get { return Aperto && NoteSct == null; } }
        /// <summary>Divisione alla romana: una sola, su scontrino aperto.</summary>
        public bool CanAddContoAllaRomana { get { return Aperto && DivisioneAllaRomana == null; } }

        /// <summary>
        /// Stato di righe caricate in blocco: Nuovo senza righe di vendita, altrimenti
        /// RigheInserite (Pagamenti se ci sono già pagamenti).
        /// </summary>
        void StatoDaRighe()
        {
            if (!ElementiScontrino.Any(ApreScontrino))
                _stato = StatiScontrino.Nuovo;
            else
                _stato = Valide<PagamentoSct>().Any() ? StatiScontrino.Pagamenti : StatiScontrino.RigheInserite;
        }

        /// <summary>Righe che aprono lo scontrino fiscale: vendite, resi, cliente, riferimenti.</summary>
        static bool ApreScontrino(ItemSct item)
        {
            return item is ArticoloSct || item is ClienteSct || item is RiferimentoASct;
        }

        /// <summary>
        /// Una transazione nuova non prosegue una già chiusa (ad esempio la traccia della chiusura
        /// giornaliera): se le righe hanno una chiusura valida si riparte da vuoto.
        /// </summary>
        void NuovaTransazione()
        {
            if (ElementiScontrino.Any(e => e is TrailerSct && e.Validita == FlagValidita.Valido))
                ElementiScontrino.Clear();
        }

        #endregion

        #region Totali

        /// <summary>
        /// Totale dello scontrino: articoli e vuoti, meno resi e sconti, più maggiorazioni.
        /// Contano solo le righe valide (le varianti sono già nel prezzo).
        /// </summary>
        public decimal SubTotale
        {
            get
            {
                return Valide<ArticoloSct>().Sum(a => a.PrezzoFinale)
                    - Valide<ResomerceSct>().Sum(r => r.PrezzoFinale)
                    + Valide<VuotoSct>().Sum(v => v.ValoreFinale)
                    - Valide<ScontoSct>().Sum(s => s.TotaleSconto)
                    + Valide<MaggiorazioneSct>().Sum(m => m.TotaleMaggiorazione);
            }
        }

        /// <summary>Parte del totale in articoli esenti IVA (stampata a parte, fuori dallo scontrino fiscale).</summary>
        public decimal SubTotaleNONFiscale
        {
            get
            {
                return Valide<ArticoloSct>().Where(a => CommonElements.EsenzioneIVA(a.AliquotaIva)).Sum(a => a.PrezzoFinale)
                    - Valide<ResomerceSct>().Where(r => CommonElements.EsenzioneIVA(r.AliquotaIva)).Sum(r => r.PrezzoFinale);
            }
        }

        /// <summary>Parte del totale soggetta a IVA: quella dello scontrino fiscale.</summary>
        public decimal SubTotaleFiscale
        {
            get { return SubTotale - SubTotaleNONFiscale; }
        }

        /// <summary>Somma dei pagamenti validi.</summary>
        public decimal TotalePagato()
        {
            return Valide<PagamentoSct>().Sum(p => p.AmmontarePagamento);
        }

        public decimal RimanenzaDaPagare
        {
            get { return Math.Max(0, SubTotale - TotalePagato()); }
        }

        public decimal RestoScontrino
        {
            get { return Math.Max(0, TotalePagato() - SubTotale); }
        }

        public decimal TotalePagamentiContanti
        {
            get { return Valide<PagamentoSct>().Where(p => p.TipoPagamento == TipologiaPagamento.CONTANTI).Sum(p => p.AmmontarePagamento); }
        }

        /// <summary>Pagato con buoni pasto (ticket restaurant).</summary>
        public decimal TotalePagamentiTicket
        {
            get { return Valide<PagamentoSct>().Where(p => p.TipoPagamento == TipologiaPagamento.CARTEBUONOPASTO).Sum(p => p.AmmontarePagamento); }
        }

        /// <summary>
        /// Pezzi: le quantità intere degli articoli validi (un articolo a peso conta 1), meno i resi.
        /// </summary>
        public int ContatorePezzi
        {
            get { return Valide<ArticoloSct>().Sum(a => Pezzi(a)) - Valide<ResomerceSct>().Sum(r => Pezzi(r)); }
        }

        static int Pezzi(ArticoloSct a)
        {
            return a.QuantitaVenduta == Math.Truncate(a.QuantitaVenduta) ? (int)a.QuantitaVenduta : 1;
        }

        public bool EsenzioniPresenti
        {
            get { return Valide<ArticoloSct>().Any(a => CommonElements.EsenzioneIVA(a.AliquotaIva)); }
        }

        public bool CompletamenteIVAEsente
        {
            get { return Valide<ArticoloSct>().Any() && Valide<ArticoloSct>().All(a => CommonElements.EsenzioneIVA(a.AliquotaIva)); }
        }

        #endregion

        #region Operazioni

        /// <summary>
        /// Scontrino vuoto, stato Nuovo.
        /// </summary>
        public void Init()
        {
            ElementiScontrino = new List<ItemSct>();
            _stato = StatiScontrino.Nuovo;
        }

        /// <summary>
        /// Carica righe in blocco (senza eventi): con sostituisci le righe prendono il posto di
        /// quelle presenti, altrimenti si accodano. Lo stato segue le righe caricate.
        /// </summary>
        public void AddItems(ItemSct[] items, bool sostituisci)
        {
            if (sostituisci)
                ElementiScontrino = new List<ItemSct>(items);
            else
                ElementiScontrino.AddRange(items);
            StatoDaRighe();
        }

        /// <summary>
        /// Aggiunge una riga col progressivo dato dal chiamante. La prima riga di vendita su uno
        /// scontrino Nuovo solleva BeginFiscal (la testata va prima delle righe), il primo
        /// pagamento BeginPayment, il pagamento che copre il totale EndTransactionSlave ed
        /// EndTransaction. Un cliente da fatturare subito porta la testata a FATTURA.
        /// </summary>
        public void AddItemSct(ItemSct item)
        {
            if (_stato == StatiScontrino.Nuovo && ApreScontrino(item))
            {
                NuovaTransazione();
                _stato = StatiScontrino.RigheInserite;
                if (BeginFiscal != null)
                    BeginFiscal();
            }

            bool pagamento = item.GetType() == typeof(PagamentoSct);
            if (pagamento && _stato == StatiScontrino.RigheInserite)
            {
                _stato = StatiScontrino.Pagamenti;
                if (BeginPayment != null)
                    BeginPayment();
            }

            // Le testate vanno dopo l'ultima testata presente, o in cima.
            if (item is HeaderSct)
                ElementiScontrino.Insert(ElementiScontrino.FindLastIndex(e => e is HeaderSct) + 1, item);
            else
                ElementiScontrino.Add(item);

            // Un cliente da fatturare subito (non a fine mese) fa dello scontrino una fattura.
            ClienteSct cliente = item as ClienteSct;
            if (cliente != null && cliente.CanFattura && !cliente.SalvaScontrino)
                Header.TipologiaTransazione = TipoTransazione.FATTURA;

            if (pagamento && _stato == StatiScontrino.Pagamenti && RimanenzaDaPagare == 0)
            {
                _stato = StatiScontrino.StampaPossibile;
                string errMsg;
                if (EndTransactionSlave != null)
                    EndTransactionSlave(this, out errMsg);
                if (EndTransaction != null)
                    EndTransaction();
            }
        }

        /// <summary>
        /// Storno di un articolo: l'ultima riga valida uguale ad art diventa NonValidoStorno, con
        /// i vuoti e le varianti legati e gli sconti e maggiorazioni legati solo a lei. Le righe
        /// stornate tornano da visualizzare.
        /// </summary>
        public void CorrItemSct(ArticoloSct art)
        {
            int i = ElementiScontrino.FindLastIndex(e => e.Equals(art));
            if (i < 0)
                return;
            ArticoloSct stornato = (ArticoloSct)ElementiScontrino[i];
            Storna(stornato);
            foreach (ItemSct legato in ElementiScontrino.Where(e => stornato.LinkedItem.Contains(e.ProgressivoNelloScontrino)))
            {
                bool condiviso = Valide<ArticoloSct>().Any(a => a.LinkedItem.Contains(legato.ProgressivoNelloScontrino));
                if (legato is VuotoSct || legato is VarianteArtSct || ((legato is ScontoSct || legato is MaggiorazioneSct) && !condiviso))
                    Storna(legato);
            }
        }

        static void Storna(ItemSct riga)
        {
            riga.Validita = FlagValidita.NonValidoStorno;
            riga.Visualizzato = false;
        }

        /// <summary>
        /// Annulla la vendita in corso (VoidTransaction: il gestore invalida le righe e chiude).
        /// Su uno scontrino senza vendita in corso non fa nulla.
        /// </summary>
        public void AnnullaSct()
        {
            if (!Aperto)
                return;
            _stato = StatiScontrino.Annullato;
            if (VoidTransaction != null)
                VoidTransaction();
        }

        /// <summary>
        /// Sospende lo scontrino: aggiunge la riga di sospensione, lo scrive su FileScontrin e
        /// solleva SuspendTransaction (il gestore lo copia sul file del tavolo).
        /// </summary>
        public void SospendiSct(string motivazione, string cassa, string operatore)
        {
            ElementiScontrino.Add(new SospensioneSct()
            {
                ProgressivoNelloScontrino = ProgressivoSCTAttuale + 1,
                DataOraVendita = DateTime.Now,
                Motivazione = motivazione,
                Cassa = cassa,
                Operatore = operatore
            });
            ScriviFileScontrin();
            _stato = StatiScontrino.Chiuso;
            if (SuspendTransaction != null)
                SuspendTransaction();
        }

        /// <summary>
        /// Richiama uno scontrino sospeso: le sue righe diventano lo scontrino in corso (scritto su FileScontrin).
        /// </summary>
        public void RichiamaSct(ItemSct[] items)
        {
            AddItems(items, true);
            ScriviFileScontrin();
        }

        /// <summary>
        /// Prelievo: testata (BeginCashOUT), righe del prelievo e chiusura (EndTransaction).
        /// </summary>
        public void AddCashOUT(ItemSct[] items)
        {
            MovimentoCassa(BeginCashOUT, items);
        }

        /// <summary>
        /// Versamento: testata (BeginCashIN), righe del versamento e chiusura (EndTransaction).
        /// </summary>
        public void AddCashIN(ItemSct[] items)
        {
            MovimentoCassa(BeginCashIN, items);
        }

        /// <summary>
        /// Recupero crediti: testata (BeginRecuperoCrediti), pagamento e chiusura (EndTransaction).
        /// </summary>
        public void AddRecuperoCrediti(PagamentoSct pagamento)
        {
            MovimentoCassa(BeginRecuperoCrediti, new ItemSct[] { pagamento });
        }

        void MovimentoCassa(DelegatoSenzaDati inizio, ItemSct[] items)
        {
            NuovaTransazione();
            if (inizio != null)
                inizio();
            ElementiScontrino.AddRange(items);
            _stato = StatiScontrino.StampaPossibile;
            if (EndTransaction != null)
                EndTransaction();
        }

        /// <summary>
        /// Rinumera le righe da primo in poi, aggiornando i legami. Con nuovoTavolo falso le
        /// righe si aggiungono a un conto che ha già la sua testata: testata e chiusura ricevute
        /// si scartano.
        /// </summary>
        public void RiordinaProgressivi(int primo, bool nuovoTavolo)
        {
            if (!nuovoTavolo)
                ElementiScontrino.RemoveAll(e => e is HeaderSct || e is TrailerSct);
            Dictionary<int, int> nuovi = new Dictionary<int, int>();
            for (int i = 0; i < ElementiScontrino.Count; i++)
            {
                nuovi[ElementiScontrino[i].ProgressivoNelloScontrino] = primo + i;
                ElementiScontrino[i].ProgressivoNelloScontrino = primo + i;
            }
            foreach (ItemSct e in ElementiScontrino)
            {
                List<int> legati = e is ArticoloSct ? ((ArticoloSct)e).LinkedItem : e is PagamentoSct ? ((PagamentoSct)e).LinkedItem : null;
                if (legati != null)
                    for (int k = 0; k < legati.Count; k++)
                        if (nuovi.ContainsKey(legati[k]))
                            legati[k] = nuovi[legati[k]];
            }
        }

        /// <summary>
        /// Applica gli storni: toglie le righe stornate, così il conto del tavolo (e la
        /// prenotazione di magazzino) tiene solo le righe vive.
        /// </summary>
        public void ProcessaLogCorrezioni()
        {
            ElementiScontrino.RemoveAll(e => e.Validita == FlagValidita.NonValidoStorno);
        }

        #endregion

        #region Persistenza XML

        /// <summary>
        /// File dello scontrino in corso (passaggio verso i file dei tavoli e degli ombrelloni).
        /// </summary>
        public static string FileScontrin
        {
            get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ScontrinCorrente.dat"); }
        }

        public static void CancellaFileScontrin()
        {
            if (File.Exists(FileScontrin))
                File.Delete(FileScontrin);
        }

        /// <summary>
        /// Scrive lo scontrino in XML su path (FileScontrin se non indicato). 0 = scritto.
        /// </summary>
        public int ScriviFileScontrin(string path = null)
        {
            try
            {
                File.WriteAllText(path ?? FileScontrin, ToXmlString());
                return 0;
            }
            catch (Exception ex)
            {
                CommonElements.LogErrori("ScriviFileScontrin: " + ex.ToString());
                return -1;
            }
        }

        static XmlSerializer Xml
        {
            get { return _xml ?? (_xml = new XmlSerializer(typeof(Scontrino))); }
        }

        /// <summary>
        /// Lo scontrino in XML (dichiarato UTF-8, come i file).
        /// </summary>
        public string ToXmlString()
        {
            using (MemoryStream ms = new MemoryStream())
            {
                using (StreamWriter sw = new StreamWriter(ms, new UTF8Encoding(false)))
                    Xml.Serialize(sw, this);
                return Encoding.UTF8.GetString(ms.ToArray());
            }
        }

        /// <summary>
        /// Legge uno scontrino salvato da ScriviFileScontrin. 0 = letto; altrimenti -1 con il
        /// motivo in errMsg e sct lasciato com'era.
        /// </summary>
        public static int LeggiFileScontrin(string path, ref Scontrino sct, ref string errMsg)
        {
            try
            {
                Scontrino letto;
                using (StreamReader sr = new StreamReader(path))
                    letto = (Scontrino)Xml.Deserialize(sr);
                letto.StatoDaRighe();
                sct = letto;
                return 0;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return -1;
            }
        }

        /// <summary>
        /// Legge lo scontrino in corso da FileScontrin.
        /// </summary>
        public static int LeggiFileScontrin(ref Scontrino sct, ref string errMsg)
        {
            return LeggiFileScontrin(FileScontrin, ref sct, ref errMsg);
        }

        #endregion
    }
}
