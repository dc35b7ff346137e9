/*
 * Applies sale operations to one in-memory receipt: articles, discounts, surcharges, variants,
 * voids, returns, payments, subtotals, invoice customers, and cash-drawer withdrawals, deposits
 * and credit recovery. OperazioneFIscale picks a group by operation kind. A second switch then
 * picks a handler by the item's Tipo string. Most handlers check a permission flag on the receipt,
 * read master data through InterfacciaDB, fill the item and add it. Items take the number after
 * ProgressivoSCTAttuale. Discounts, variants and VuotoSct items point to articles by these numbers
 * through LinkedItem, so they only reach articles already on the receipt. Each handler logs any
 * exception and returns ErroreGenerico.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using vrdbInterface;
using System.Windows.Forms;
using vrcorelib;
using CommonLibrary;
using VisualRetail.DriverPeriferiche;
using VisualRetail.DriverPeriferiche.TOUCH;
using StruttureDati;


namespace SaleEngineLibrary
{
    /// <summary>
    /// Works on the receipt held in _scontrino. Every handler reads and changes that receipt, so
    /// one instance serves one receipt at a time, and swapping the Scontrino property moves all
    /// later operations to the new receipt.
    /// </summary>
    public class ItemActivity
    {
        #region ACTIVITY DI LETTURA/GESTIONE DATI VENDITA

        /// <summary>
        /// The six kinds OperazioneFIscale can route. Each value leads to one dispatcher, which
        /// then chooses by the item's Tipo string.
        /// </summary>
        public enum TipoOperazioneFiscale
        {
            OperazionePositiva,
            Correzione,
            Reso,
            CashOUT,
            CashIN,
            RecuperoCrediti
        }

        /// <summary>
        /// Code value that sends a discount or surcharge down the subtotal path, the same path
        /// taken for TipologiaSconto.Subtotale and Merce. That path links the modifier to every
        /// earlier non-exempt article, not only to the last one.
        /// </summary>
        public const string MODIFICATORESUBTOT = "MODIFICATORESUBTOT";
        /// <summary>
        /// The receipt that all handlers change. The next progressive number is always read from
        /// its ProgressivoSCTAttuale, so items must be added through it for numbering to stay in
        /// order.
        /// </summary>
        Scontrino _scontrino;
        /// <summary>
        /// Setting this replaces the receipt that later operations act on. The class keeps only the
        /// reference it is given.
        /// </summary>
        public Scontrino Scontrino
        {
            get { return _scontrino; }
            set { _scontrino = value; }
        }

        /// <summary>
        /// Source of articles, departments, tenders, variants, customers and VAT rates. Each read
        /// reports through a ref IDMsg, and the handlers test that value before they go on.
        /// </summary>
        InterfacciaDB _db;
        /// <summary>
        /// Holds the price limits: LimiteImpostaPrezzoLibero with MaxPrezzoLibero for the
        /// free-price article "0", and LimiteImpostaPrezzoReparti for department and manually
        /// priced sales.
        /// </summary>
        TransactionCfg _tcfg;

        /// <summary>
        /// Starts with a new receipt and a new TransactionCfg, and keeps the given database and
        /// network settings for the object's whole life.
        /// </summary>
        public ItemActivity(InterfacciaDB db, vrcorelib.StruttureDati.Rete_MASTER_SLAVE.ConfigurazioneRETE Rete)
        {
            _db = db;
            _scontrino = new Scontrino();
            _tcfg = new TransactionCfg(true);
            _Rete = Rete;
        }

        /// <summary>
        /// Network settings. A CfgRete of SLAVE makes QtaInMagazino ask the master in DatiSlave[0]
        /// for stock, and lets ConteggiaQtaVenduta count only items after the last suspension.
        /// </summary>
        vrcorelib.StruttureDati.Rete_MASTER_SLAVE.ConfigurazioneRETE _Rete;

        /// <summary>
        /// Entry point for every item operation. It passes the item to the dispatcher for op and
        /// returns that dispatcher's result unchanged.
        /// </summary>
        public IDMsg OperazioneFIscale(TipoOperazioneFiscale op, ItemSct item)
        {
            IDMsg err = IDMsg.OK;
            // A value of op outside the six enum members matches no case and returns OK without
            // touching the receipt.
            switch (op)
            {
                case TipoOperazioneFiscale.OperazionePositiva:
                    err = OperazionePositiva(item);
                    break;

                case TipoOperazioneFiscale.Correzione:
                    err = Correzione(item);
                    break;

                case TipoOperazioneFiscale.Reso:
                    err = Reso(item);
                    break;

                case TipoOperazioneFiscale.CashOUT:
                    err = CashOut(item);
                    break;

                case TipoOperazioneFiscale.CashIN:
                    err = CashIn(item);
                    break;

                case TipoOperazioneFiscale.RecuperoCrediti:
                    err = RecuperaCredito(item);
                    break;
            }
            return err;
        }

        /// <summary>
        /// Dispatches a positive operation by the item's Tipo string. The cast must match the real
        /// type, or it throws here, outside any handler's try block. TesseraFidelitySct and
        /// ResomerceSct are accepted with OK and change nothing. Any other Tipo gives
        /// OperazioneNonAbilitata.
        /// </summary>
        protected IDMsg OperazionePositiva(ItemSct item)
        {
            IDMsg err = IDMsg.OK;
            switch (item.Tipo)
            {
                case "ClienteSct":
                    err = AttivaClienteFattura((ClienteSct)item);
                    break;
                case "ArticoloSct":
                    err = SellItem((ArticoloSct)item);
                    break;
                case "PagamentoSct":
                    err = PaymentItem((PagamentoSct)item);
                    break;
                case "ScontoSct":
                    err = ScontoItem((ScontoSct)item);
                    break;
                case "MaggiorazioneSct":
                    err = MaggioraItem((MaggiorazioneSct)item);
                    break;
                case "SubTotaleSct":
                    err = SubTotalItem((SubTotaleSct)item);
                    break;
                case "VarianteArtSct":
                    err = VarianteItem((VarianteArtSct)item);
                    break;
                case "TesseraFidelitySct":
                    break;
                case "ResomerceSct":
                    break;
                default:
                    err = IDMsg.OperazioneNonAbilitata;
                    break;
            }
            return err;
        }

        /// <summary>
        /// Adds a discount. Subtotal-type discounts are checked against the fiscal subtotal and
        /// linked to every earlier non-exempt article. Other discounts are linked only to the last
        /// article in Articoli.
        /// </summary>
        private IDMsg ScontoItem(ScontoSct scontoSct)
        {
            IDMsg err = IDMsg.OK;
            List<ItemSct> ItemToAdd = new List<ItemSct>();
            try
            {
                // The permission check comes first; when it fails, no other check runs and nothing
                // is added.
                if (!Scontrino.CanDiscountItem)
                    err = IDMsg.OperazioneNonAbilitata;

                else if (scontoSct.CodiceSconto == MODIFICATORESUBTOT || scontoSct.TipoSconto == TipologiaSconto.Subtotale || scontoSct.TipoSconto == TipologiaSconto.Merce)
                {
                    // A zero discount is refused. Both checks below run, and when both fail the
                    // second result wins.
                    if (scontoSct.TotaleSconto == 0)
                        err = IDMsg.ImportoScontoNonValido;


                    // Example: with SubTotaleFiscale 20.00, a TotaleSconto of 25.00 gives
                    // ValoreScontoSuperioreSubtotale and nothing is added.
                    if (scontoSct.TotaleSconto > Scontrino.SubTotaleFiscale)
                        err = IDMsg.ValoreScontoSuperioreSubtotale;


                    if (err == IDMsg.OK)
                    {
                        DateTime dt = DateTime.Now;

                        // With ProgressivoSCTAttuale 7, the discount takes number 8.
                        int prog = _scontrino.ProgressivoSCTAttuale; prog++;
                        scontoSct.ProgressivoNelloScontrino = prog;
                        scontoSct.DataOraVendita = dt;
                        scontoSct.Validita = FlagValidita.Valido;
                        ItemToAdd.Add(scontoSct);

                        for (int i = 0; i < ItemToAdd.Count; i++)
                            _scontrino.AddItemSct(ItemToAdd[i]);

                        //AGGIORNO GLI ARTICOLI A CUI EFFETTUA LO SCONTO
                        for (int i = 0; i < _scontrino.ElementiScontrino.Count; i++)
                        {
                            // Links the discount to each article numbered below it. Example:
                            // articles 3 (taxed) and 5 (rate exempt by EsenzioneIVA) with discount
                            // 8: only article 3 gets 8 in LinkedItem.
                            if (_scontrino.ElementiScontrino[i].GetType() == typeof(ArticoloSct) && _scontrino.ElementiScontrino[i].ProgressivoNelloScontrino < scontoSct.ProgressivoNelloScontrino)
                            {
                                ArticoloSct art = ((ArticoloSct)_scontrino.ElementiScontrino[i]);
                                if (!CommonElements.EsenzioneIVA(art.AliquotaIva))
                                    art.LinkedItem.Add(scontoSct.ProgressivoNelloScontrino);
                            }
                        }
                    }
                }
                else
                {
                    // Item-level discount: no amount checks are made, and the discount is numbered
                    // and added the same way as above.
                    DateTime dt = DateTime.Now;

                    int prog = _scontrino.ProgressivoSCTAttuale; prog++;
                    scontoSct.ProgressivoNelloScontrino = prog;
                    scontoSct.DataOraVendita = dt;
                    scontoSct.Validita = FlagValidita.Valido;
                    ItemToAdd.Add(scontoSct);

                    int i;
                    for (i = 0; i < ItemToAdd.Count; i++)
                        _scontrino.AddItemSct(ItemToAdd[i]);

                    //AGGIORNO L'UTLIMO ARTICOLO A CUI EFFETTUA LO SCONTO
                    ArticoloSct art = _scontrino.Articoli.Last();
                    // Finds, by progressive number, the element matching the last entry of
                    // Articoli, and adds the discount's number to that article's LinkedItem.
                    for (int x = 0; x < _scontrino.ElementiScontrino.Count; x++)
                        if (_scontrino.ElementiScontrino[x].GetType() == typeof(ArticoloSct) && _scontrino.ElementiScontrino[x].ProgressivoNelloScontrino == art.ProgressivoNelloScontrino)
                        {
                            art = ((ArticoloSct)_scontrino.ElementiScontrino[x]);
                            art.LinkedItem.Add(scontoSct.ProgressivoNelloScontrino);
                        }
                }
            }
            catch (Exception ex)
            {
                err = IDMsg.ErroreGenerico;
                CommonElements.LogErrori(ex.ToString());
            }
            return err;
        }

        /// <summary>
        /// Adds a surcharge. It follows ScontoItem step by step, except that the subtotal path
        /// checks only for a zero amount and has no upper limit.
        /// </summary>
        private IDMsg MaggioraItem(MaggiorazioneSct maggiorazioneSct)
        {
            IDMsg err = IDMsg.OK;
            List<ItemSct> ItemToAdd = new List<ItemSct>();
            try
            {
                if (!Scontrino.CanDiscountItem)
                    err = IDMsg.OperazioneNonAbilitata;

                else if (maggiorazioneSct.CodiceMaggiorazione == MODIFICATORESUBTOT || maggiorazioneSct.TipoMaggiorazione == TipologiaSconto.Subtotale || maggiorazioneSct.TipoMaggiorazione == TipologiaSconto.Merce)
                {
                    // A zero surcharge gives ImportoMaggiorazioneNonValido, and nothing is
                    // numbered or added.
                    if (maggiorazioneSct.TotaleMaggiorazione == 0)
                        err = IDMsg.ImportoMaggiorazioneNonValido;

                    if (err == IDMsg.OK)
                    {
                        DateTime dt = DateTime.Now;

                        // Example: with ProgressivoSCTAttuale 11, the surcharge takes 12 and is
                        // linked to every earlier article whose VAT rate is not exempt.
                        int prog = _scontrino.ProgressivoSCTAttuale; prog++;
                        maggiorazioneSct.ProgressivoNelloScontrino = prog;
                        maggiorazioneSct.DataOraVendita = dt;
                        maggiorazioneSct.Validita = FlagValidita.Valido;
                        ItemToAdd.Add(maggiorazioneSct);

                        for (int i = 0; i < ItemToAdd.Count; i++)
                            _scontrino.AddItemSct(ItemToAdd[i]);

                        //AGGIORNO GLI ARTICOLI A CUI EFFETTUA LO SCONTO
                        for (int i = 0; i < _scontrino.ElementiScontrino.Count; i++)
                        {
                            // Only articles numbered below the surcharge are linked, so articles
                            // sold later are not affected by it.
                            if (_scontrino.ElementiScontrino[i].GetType() == typeof(ArticoloSct) && _scontrino.ElementiScontrino[i].ProgressivoNelloScontrino < maggiorazioneSct.ProgressivoNelloScontrino)
                            {
                                ArticoloSct art = ((ArticoloSct)_scontrino.ElementiScontrino[i]);
                                if (!CommonElements.EsenzioneIVA(art.AliquotaIva))
                                    art.LinkedItem.Add(maggiorazioneSct.ProgressivoNelloScontrino);
                            }
                        }
                    }
                }
                else
                {
                    DateTime dt = DateTime.Now;

                    int prog = _scontrino.ProgressivoSCTAttuale; prog++;
                    maggiorazioneSct.ProgressivoNelloScontrino = prog;
                    maggiorazioneSct.DataOraVendita = dt;
                    maggiorazioneSct.Validita = FlagValidita.Valido;
                    ItemToAdd.Add(maggiorazioneSct);

                    int i;
                    for (i = 0; i < ItemToAdd.Count; i++)
                        _scontrino.AddItemSct(ItemToAdd[i]);

                    //AGGIORNO L'UTLIMO ARTICOLO A CUI EFFETTUA LO SCONTO
                    ArticoloSct art = _scontrino.Articoli.Last();
                    // Item-level surcharge: links it to the article that matches the last entry of
                    // Articoli.
                    for (int x = 0; x < _scontrino.ElementiScontrino.Count; x++)
                        if (_scontrino.ElementiScontrino[x].GetType() == typeof(ArticoloSct) && _scontrino.ElementiScontrino[x].ProgressivoNelloScontrino == art.ProgressivoNelloScontrino)
                        {
                            art = ((ArticoloSct)_scontrino.ElementiScontrino[x]);
                            art.LinkedItem.Add(maggiorazioneSct.ProgressivoNelloScontrino);
                        }
                }
            }
            catch (Exception ex)
            {
                err = IDMsg.ErroreGenerico;
                CommonElements.LogErrori(ex.ToString());
            }
            return err;
        }

        /// <summary>
        /// Applies a coded variant to the most recent article. The variant's data is read from the
        /// database, and its price modifier is added to that article.
        /// </summary>
        private IDMsg VarianteStandard(VarianteArtSct VarArtSct)
        {
            IDMsg err = IDMsg.OK;

            List<ItemSct> ItemToAdd = new List<ItemSct>();
            try
            {
                // A variant needs a receipt that can still sell and an article list; otherwise
                // VarianteNonApplicabile.
                if (!_scontrino.CanSellItem || _scontrino.Articoli == null)
                    err = IDMsg.VarianteNonApplicabile;
                else
                {
                    // A variant always targets the article with the highest progressive number.
                    // Max throws on an empty list, and that ends in the ErroreGenerico result.
                    int maxArtIdSct = _scontrino.Articoli.Select(art => art.ProgressivoNelloScontrino).Max();
                    // First() is safe here because maxArtIdSct was taken from this same list.
                    ArticoloSct artSct = _scontrino.Articoli.Where(art => art.ProgressivoNelloScontrino == maxArtIdSct).First();


                    // Refuses a variant whose code is already applied to the target article,
                    // checked by CommonElements.VarianteGiaApplicata.
                    if (CommonElements.VarianteGiaApplicata(VarArtSct.CodiceVariante, _scontrino, artSct))
                        err = IDMsg.VarianteGiaApplicata;
                    else
                    {

                        DateTime dt = DateTime.Now;
                        // The variant takes the next number, which is the same value the sale
                        // handlers reach with their two-step increment.
                        int prog = _scontrino.ProgressivoSCTAttuale + 1;
                        VarArtSct.ProgressivoNelloScontrino = prog;
                        VarArtSct.DataOraVendita = dt;
                        VarArtSct.Validita = FlagValidita.Valido;

                        vrcorelib.VariantiArticoli varDb = new vrcorelib.VariantiArticoli();
                        _db.LeggiVariante(VarArtSct.CodiceVariante, ref varDb, ref err);
                        // The description and price modifier are copied from the record only when
                        // the read returns OK.
                        if (err == IDMsg.OK)
                        {
                            VarArtSct.DescrizioneVariante = varDb.AlfaVariante;
                            VarArtSct.ModificatorePrezzo = varDb.ModificatorePrezzo;
                        }
                        ItemToAdd.Add(VarArtSct);
                        for (int i = 0; i < ItemToAdd.Count; i++)
                            _scontrino.AddItemSct(ItemToAdd[i]);

                        // Clears Visualizzato on every element. On the target article it links the
                        // variant and adds ModificatorePrezzo to PrezzoFinale. Example: 4.00 with
                        // a +0.50 variant becomes 4.50.
                        for (int x = 0; x < _scontrino.ElementiScontrino.Count; x++)
                        {
                            _scontrino.ElementiScontrino[x].Visualizzato = false;
                            if (_scontrino.ElementiScontrino[x].GetType() == typeof(ArticoloSct) && _scontrino.ElementiScontrino[x].ProgressivoNelloScontrino == maxArtIdSct)
                            {
                                ArticoloSct art = (ArticoloSct)_scontrino.ElementiScontrino[x];
                                art.LinkedItem.Add(VarArtSct.ProgressivoNelloScontrino);
                                art.PrezzoFinale += VarArtSct.ModificatorePrezzo;
                                // Prefixes the description with "*" once, and only for a nonzero
                                // modifier. A second priced variant leaves "*NAME" unchanged.
                                if(!art.DescrizioneArticolo.StartsWith("*") && VarArtSct.ModificatorePrezzo != 0)
                                    art.DescrizioneArticolo = "*" + art.DescrizioneArticolo;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                err = IDMsg.ErroreGenerico;
                CommonElements.LogErrori(ex.ToString());
            }
            return err;
        }

        /// <summary>
        /// Applies the free variant. Nothing is read from the database: the description and
        /// ModificatorePrezzo are used as supplied. The duplicate check compares descriptions
        /// instead of codes.
        /// </summary>
        private IDMsg VarianteLibera(VarianteArtSct VarArtSct)
        {
            IDMsg err = IDMsg.OK;

            List<ItemSct> ItemToAdd = new List<ItemSct>();
            try
            {
                if (!_scontrino.CanSellItem || _scontrino.Articoli == null)
                    err = IDMsg.VarianteNonApplicabile;
                else
                {
                    // The target is the article with the highest progressive number. Max throws on
                    // an empty list, and that ends in ErroreGenerico.
                    int maxArtIdSct = _scontrino.Articoli.Select(art => art.ProgressivoNelloScontrino).Max();
                    ArticoloSct artSct = _scontrino.Articoli.Where(art => art.ProgressivoNelloScontrino == maxArtIdSct).First();


                    // The same free text already applied to the target article gives
                    // VarianteGiaApplicata.
                    if (CommonElements.VarianteLiberaGiaApplicata(VarArtSct.DescrizioneVariante, _scontrino, artSct))
                        err = IDMsg.VarianteGiaApplicata;
                    else
                    {

                        DateTime dt = DateTime.Now;
                        int prog = _scontrino.ProgressivoSCTAttuale + 1;
                        VarArtSct.ProgressivoNelloScontrino = prog;
                        VarArtSct.DataOraVendita = dt;
                        VarArtSct.Validita = FlagValidita.Valido;

                        ItemToAdd.Add(VarArtSct);
                        for (int i = 0; i < ItemToAdd.Count; i++)
                            _scontrino.AddItemSct(ItemToAdd[i]);

                        // Same update as the coded variant: the flag is cleared on all elements,
                        // and the target article takes the link, the price change and the "*"
                        // mark.
                        for (int i = 0; i < _scontrino.ElementiScontrino.Count; i++)
                        {
                            _scontrino.ElementiScontrino[i].Visualizzato = false;
                            if (_scontrino.ElementiScontrino[i].GetType() == typeof(ArticoloSct) && _scontrino.ElementiScontrino[i].ProgressivoNelloScontrino == maxArtIdSct)
                            {
                                ArticoloSct art = (ArticoloSct)_scontrino.ElementiScontrino[i];
                                art.LinkedItem.Add(VarArtSct.ProgressivoNelloScontrino);
                                art.PrezzoFinale += VarArtSct.ModificatorePrezzo;
                                if (!art.DescrizioneArticolo.StartsWith("*") && VarArtSct.ModificatorePrezzo != 0)
                                    art.DescrizioneArticolo = "*" + art.DescrizioneArticolo;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                err = IDMsg.ErroreGenerico;
                CommonElements.LogErrori(ex.ToString());
            }
            return err;
        }

        /// <summary>
        /// The code "vlibera" selects the free variant; every other code goes to VarianteStandard.
        /// </summary>
        private IDMsg VarianteItem(VarianteArtSct VarArtSct)
        {
            if (VarArtSct.CodiceVariante == "vlibera")
                return VarianteLibera(VarArtSct);
            return VarianteStandard(VarArtSct);
        }

        /// <summary>
        /// Dispatches a correction by Tipo. Articles and payments have handlers.
        /// TesseraFidelitySct, ScontoSct, MaggiorazioneSct and ResomerceSct return OK without
        /// changing the receipt, and any other Tipo gives OperazioneNonAbilitata.
        /// </summary>
        protected IDMsg Correzione(ItemSct item)
        {
            IDMsg err = IDMsg.OK;
            switch (item.Tipo)
            {
                case "ArticoloSct":
                    err = VoidItem((ArticoloSct)item);
                    break;
                case "PagamentoSct":
                    err = VoidPaymentItem((PagamentoSct)item);
                    break;
                case "TesseraFidelitySct":
                    break;
                case "ScontoSct":
                    break;
                case "MaggiorazioneSct":
                    break;
                case "ResomerceSct":
                    break;
                default:
                    err = IDMsg.OperazioneNonAbilitata;
                    break;
            }
            return err;
        }

        /// <summary>
        /// Only ResomerceSct can be returned; any other Tipo gives OperazioneNonAbilitata.
        /// </summary>
        protected IDMsg Reso(ItemSct item)
        {
            IDMsg err = IDMsg.OK;
            switch (item.Tipo)
            {
                case "ResomerceSct":
                    err = ReturnItem((ResomerceSct)item);
                    break;
                default:
                    err = IDMsg.OperazioneNonAbilitata;
                    break;
            }
            return err;
        }

        /// <summary>
        /// Sets the VAT rate for the free-price article. The read error is kept locally and never
        /// reaches the caller.
        /// </summary>
        void IvaVenditaLibera(ref ArticoloSct artSct)
        {
            IDMsg err = IDMsg.OK;
            // Fallback used when the rate list cannot be read or is empty.
            decimal ValoreAliquota = 21;
            string DescrizioneAliquota = "ALIQUOTA 21";
            List<AliquoteIva> vatList = new List<AliquoteIva>();
            _db.ListaAliquote(ref vatList, ref err);
            if (err == IDMsg.OK && vatList.Count > 0)
            {
                // Starts from the highest rate. Example: rates 4, 10 and 22 give 22 with its own
                // description.
                ValoreAliquota = (decimal)vatList.Select(i => i.Aliquota).Max();
                // The rate goes back to double for the comparison, so the description of the
                // highest rate is found again.
                DescrizioneAliquota = vatList.Where(i => i.Aliquota == (double)ValoreAliquota).Select(i => i.Descrizione).First();

                var lst = from iva in vatList
                          where iva.AliquotaPrezzoLibero == true
                          select iva;
                // Any rate flagged AliquotaPrezzoLibero overrides the highest one. If several are
                // flagged, the last in list order wins. Example: 4, 10 and 22 with 10 flagged give
                // 10.
                foreach (AliquoteIva i in lst)
                {
                    ValoreAliquota = (decimal)i.Aliquota;
                    DescrizioneAliquota = i.Descrizione;
                }
            }
            artSct.AliquotaIva = ValoreAliquota;
            artSct.DescrizioneAliquota = DescrizioneAliquota;
        }

        /// <summary>
        /// Sells an article by one of three paths: the free-price code "0", a department sale
        /// (BattutaAReparto), or an article read from the database with stock, date, time and price
        /// checks. The article and its VuotoSct items are added only when every check passes. The
        /// method may return a low-stock warning code even after adding the article.
        /// </summary>
        private IDMsg SellItem(ArticoloSct artSct)
        {
            IDMsg err = IDMsg.OK;

            List<ItemSct> ItemToAdd = new List<ItemSct>();
            try
            {
                if (!Scontrino.CanSellItem)
                    err = IDMsg.OperazioneNonAbilitata;
                else if (artSct.CodiceArticolo == "0")
                {
                    // The free-price article gets product code "0" and the rate chosen by
                    // IvaVenditaLibera before the checks run.
                    artSct.CodiceProdotto = "0";
                    IvaVenditaLibera(ref artSct);

                    // A free-price sale needs a typed price. Both checks run, so a missing price
                    // over the limit reports PrezzoSuperiore.
                    if (!artSct.PrezzoImpostatoManualmente)
                        err = IDMsg.PrezzoRichiesto;

                    if (_tcfg.LimiteImpostaPrezzoLibero && artSct.PrezzoLordoUnitario > _tcfg.MaxPrezzoLibero)
                        err = IDMsg.PrezzoSuperiore;


                    // The description is fixed to "LIBERO" and the department to "0", whatever the
                    // caller sent.
                    if (err == IDMsg.OK)
                    {
                        DateTime dt = DateTime.Now;

                        int prog = _scontrino.ProgressivoSCTAttuale;
                        prog++;
                        artSct.ProgressivoNelloScontrino = prog;
                        artSct.DataOraVendita = dt;
                        artSct.Validita = FlagValidita.Valido;
                        artSct.CodiceReparto = "0";
                        artSct.DescrizioneArticolo = "LIBERO";

                        // A zero quantity is taken as one unit.
                        if (artSct.QuantitaVenduta == 0)
                            artSct.QuantitaVenduta = 1;

                        artSct.TipoPlu = TipologieArticoli.PLU;
                        // Example: 2.50 for 3 units gives PrezzoFinale 7.50.
                        artSct.PrezzoFinale = artSct.PrezzoLordoUnitario * artSct.QuantitaVenduta;
                        ItemToAdd.Add(artSct);

                        for (int i = 0; i < ItemToAdd.Count; i++)
                            _scontrino.AddItemSct(ItemToAdd[i]);
                    }

                }
                else if (artSct.BattutaAReparto)
                {
                    // Department sale: the department record supplies the code, the VAT rate, the
                    // descriptions and the price ceiling.
                    Reparti repDb = new Reparti();
                    _db.LeggiReparto(artSct.CodiceReparto, ref repDb, ref err);

                    // The ceiling applies only when the read succeeded and
                    // LimiteImpostaPrezzoReparti is on. Example: MaxImpostazionePrezzo 100 and a
                    // typed 120 give PrezzoSuperiore.
                    if (err == IDMsg.OK && _tcfg.LimiteImpostaPrezzoReparti && artSct.PrezzoLordoUnitario > repDb.MaxImpostazionePrezzo)
                        err = IDMsg.PrezzoSuperiore;

                    if (err == IDMsg.OK)
                    {
                        // Example: department "5" gives product code "REP_5".
                        artSct.CodiceProdotto = "REP_" + repDb.CodiceReparto;
                        artSct.AliquotaIva = (decimal)repDb.AliquotaIva;
                        artSct.DescrizioneAliquota = repDb.AliquoteIva.Descrizione;

                        DateTime dt = DateTime.Now;

                        int prog = _scontrino.ProgressivoSCTAttuale;
                        prog++;
                        artSct.ProgressivoNelloScontrino = prog;
                        artSct.DataOraVendita = dt;
                        artSct.Validita = FlagValidita.Valido;
                        artSct.CodiceReparto = repDb.CodiceReparto;
                        artSct.DescrizioneArticolo = repDb.DescrizioneReparto;
                        artSct.TipoPlu = TipologieArticoli.PLU;
                        artSct.DescrizioneReparto = repDb.DescrizioneReparto;

                        if (artSct.QuantitaVenduta == 0)
                            artSct.QuantitaVenduta = 1;

                        // Department sales are always priced as unit price times quantity.
                        artSct.PrezzoFinale = artSct.PrezzoLordoUnitario * artSct.QuantitaVenduta;
                        ItemToAdd.Add(artSct);

                        for (int i = 0; i < ItemToAdd.Count; i++)
                            _scontrino.AddItemSct(ItemToAdd[i]);
                    }
                }
                else
                {
                    // Article sale: the checks below run in order, and each one runs only while
                    // err is still OK, so the first failure is the one reported.
                    vrcorelib.Articoli artDb = new vrcorelib.Articoli();
                    List<VuotoSct> VuotiArtLst = new List<VuotoSct>();
                    List<ScontoSct> ScontiArtLst = new List<ScontoSct>();
                    _db.LeggiArticolo(artSct.CodiceArticolo, ref artDb, ref err);


                    // An inactive article gives ArticoloDisabilitato. The code below still fills
                    // fields, but nothing is added.
                    if (err == IDMsg.OK && !artDb.Attivo)
                        err = IDMsg.ArticoloDisabilitato;


                    // VeggieCard codes longer than 14 characters are cut to their first 14 before
                    // any stock lookup.
                    if (artDb.Tipologia == (int)TipologieArticoli.VeggieCard && artSct.CodiceArticolo.Length > 14)
                        artSct.CodiceArticolo = artSct.CodiceArticolo.Substring(0, 14);


                    artSct.CodiceProdotto = artDb.CodiceArticolo;

                    // A typed quantity is scaled by the article's decimal count. Example: 1500
                    // with NumeroDecimali 3 becomes 1.5.
                    if (artSct.QuantitaVenduta == 0)
                        artSct.QuantitaVenduta = 1;
                    else if (artDb.NumeroDecimali > 0)
                        artSct.QuantitaVenduta /= (decimal)Math.Pow(10.0, artDb.NumeroDecimali.Value);

                    decimal qtaMag = 0;
                    if (err == IDMsg.OK)
                    {
                        if (artDb.GestisciQta == true)
                        {
                            // Stock comes from QtaInMagazino. When it returns -1,
                            // ConteggiaQtaVenduta is asked to count the whole receipt.
                            qtaMag = QtaInMagazino(artSct.CodiceArticolo, artDb);
                            decimal qtaVenduta = ConteggiaQtaVenduta(artSct.CodiceProdotto, artSct.CodiceArticolo, GesticiVariantiPerArticolo(artDb), qtaMag == -1);

                            // Example: stock 10 with 8 already on the receipt leaves 2, so a
                            // request for 3 fails.
                            decimal qta = qtaMag - qtaVenduta;

                            // Running out of stock gives a different message for VeggieCard than
                            // for ordinary articles. With the -1 marker there is no stock to check.
                            if (qtaMag != -1 && qta - artSct.QuantitaVenduta < 0)
                            {
                                if (artDb.Tipologia == (int)TipologieArticoli.VeggieCard)
                                    err = IDMsg.ArticoloNonDisponibile;
                                else
                                    err = IDMsg.QtRichNonDisponibile;
                            }
                        }
                    }
                    // VeggieCard sales may not exceed one unit.
                    if (err == IDMsg.OK)
                        if (!VerificaMoltiplicazione(artDb, artSct.QuantitaVenduta))
                            err = IDMsg.UnitaAmmessaSuProdottoPesoVariabile;


                    // VeggieCard sales may not have a typed price.
                    if (err == IDMsg.OK)
                        if (!VerificaImpostazionePrezzo(artDb, artSct.PrezzoImpostatoManualmente))
                            err = IDMsg.ImpostazionePrezzoManuale;

                    // Expiry and time window are checked against the current clock.
                    if (err == IDMsg.OK)
                        if (ArticoloScaduto(artDb))
                            err = IDMsg.ArticoloScaduto;

                    if (err == IDMsg.OK)
                        if (ArticoloTimeRestricted(artDb))
                            err = IDMsg.ArticoloInFuoriVendita;

                    // The department ceiling binds only typed prices that did not come from a
                    // price list. Example: a ceiling of 50 refuses a typed 60.
                    if (err == IDMsg.OK)
                        if (_tcfg.LimiteImpostaPrezzoReparti && artSct.PrezzoImpostatoManualmente && !artSct.VendutoDaListino && artSct.PrezzoLordoUnitario > artDb.Reparti.MaxImpostazionePrezzo)
                        {
                            err = IDMsg.PrezzoSuperiore;
                        }

                    if (err == IDMsg.OK)
                    {
                        artSct.UM = artDb.UnitaMisura;
                        artSct.CodiceProdotto = artDb.CodiceArticolo;

                        // The VAT rate and its description always come from the article's
                        // department.
                        artSct.AliquotaIva = (decimal)artDb.Reparti.AliquotaIva;
                        artSct.DescrizioneAliquota = artDb.Reparti.AliquoteIva.Descrizione;

                        //Gestione Varianti
                        artSct.GestisciVarianti = GesticiVariantiPerArticolo(artDb);

                        // Without a typed price, the first price flagged
                        // PrezzoDiVenditaPredefinito is used. If none is flagged, the caller's
                        // unit price stays.
                        if (!artSct.PrezzoImpostatoManualmente)
                        {
                            foreach (PrezziDiVendita pzi in artDb.PrezziDiVendita)
                                if (pzi.PrezzoDiVenditaPredefinito)
                                {
                                    artSct.PrezzoLordoUnitario = pzi.PrezzoDiVendita;
                                    break;
                                }
                        }

                        DateTime dt = DateTime.Now;

                        // The article takes the next number, and each VuotoSct continues from it.
                        // Example: current 7 gives article 8 and two VuotoSct items 9 and 10, and
                        // LinkedItem holds 9 and 10.
                        int prog = _scontrino.ProgressivoSCTAttuale;
                        prog++;
                        artSct.ProgressivoNelloScontrino = prog;
                        artSct.DataOraVendita = dt;
                        artSct.Validita = FlagValidita.Valido;
                        artSct.CodiceReparto = artDb.CodiceReparto;
                        artSct.DescrizioneArticolo = artDb.AlfaArticolo;
                        // Decides whether the sale should move stock; see AttivaScaricoMagazino.
                        artSct.ScaricoMagazino = AttivaScaricoMagazino(artSct.CodiceArticolo,artDb);


                        if (artDb.Reparti != null)
                        {
                            artSct.DescrizioneReparto = artDb.Reparti.DescrizioneReparto;
                        }

                        artSct.TipoPlu = (TipologieArticoli)artDb.Tipologia;

                        // PrezzoFinale depends on the type. A VeggieCard is charged its unit price
                        // once, because its quantity is limited to one above.
                        switch ((TipologieArticoli)artDb.Tipologia)
                        {
                            case TipologieArticoli.VeggieCard:
                                artSct.PrezzoFinale = artSct.PrezzoLordoUnitario;
                                break;

                            case TipologieArticoli.PLU:
                            case TipologieArticoli.ProdottoFresco:
                                artSct.PrezzoFinale = artSct.PrezzoLordoUnitario * artSct.QuantitaVenduta;
                                break;

                            case TipologieArticoli.EAN13:
                            case TipologieArticoli.EAN13Pr:
                            case TipologieArticoli.EAN8:
                            case TipologieArticoli.EAN8Pr:
                            case TipologieArticoli.UPC:
                            case TipologieArticoli.UPCPr:
                                int ppPrc = 0, lenPrc = 0;
                                int ppQt = 0, lenQt = 0;
                                // Weight and price barcodes must be scanned as a single unit. Any
                                // multiplied quantity is refused here: the error is set and the
                                // article is not added below.
                                if (artSct.QuantitaVenduta != 1)
                                {
                                    err = IDMsg.UnitaAmmessaSuProdottoPesoVariabile;
                                    break;
                                }

                                // For a 13-character UPCPr code, this derives the quantity from
                                // the price in the code before PrezzoFinale is set below.
                                QtaVendutaEAN2(artDb, ref artSct);

                                // Price types set the start index and length of the digits read as
                                // price, and quantity types set those for the digits read as
                                // quantity. Only one pair is set for a given type.
                                if (artDb.Tipologia == (int)TipologieArticoli.EAN13Pr)
                                {
                                    ppPrc = 6;
                                    lenPrc = 5;
                                }
                                if (artDb.Tipologia == (int)TipologieArticoli.EAN8Pr)
                                {
                                    ppPrc = 6;
                                    lenPrc = 6;
                                }
                                if (artDb.Tipologia == (int)TipologieArticoli.UPCPr)
                                {
                                    ppPrc = 7;
                                    lenPrc = 5;
                                }

                                if (artDb.Tipologia == (int)TipologieArticoli.EAN13)
                                {
                                    ppQt = 6;
                                    lenQt = 5;
                                }
                                if (artDb.Tipologia == (int)TipologieArticoli.EAN8)
                                {
                                    ppQt = 6;
                                    lenQt = 6;
                                }
                                if (artDb.Tipologia == (int)TipologieArticoli.UPC)
                                {
                                    ppQt = 7;
                                    lenQt = 5;
                                }

                                // For price types, PrezzoFinale is the parsed digit group passed
                                // with 100 to DividiDecimal. For quantity types, the quantity
                                // comes the same way and is then multiplied by the unit price.
                                if (ppPrc > 0 && lenPrc > 0)
                                    artSct.PrezzoFinale = CommonElements.DividiDecimal(decimal.Parse(artSct.CodiceArticolo.Substring(ppPrc, lenPrc)), 100);

                                else if (ppQt > 0 && lenQt > 0)
                                {
                                    artSct.QuantitaVenduta = CommonElements.DividiDecimal(Decimal.Parse(artSct.CodiceArticolo.Substring(ppQt, lenQt)), 100);
                                    artSct.PrezzoFinale = artSct.QuantitaVenduta * artSct.PrezzoLordoUnitario;
                                }

                                break;
                        }

                        // The manual percentage is cut off at two decimals before it is
                        // subtracted. Example: 9.99 at 15% gives 149.85, which is truncated to
                        // 149, so 1.49 is removed and 8.50 is left.
                        if (artSct.PercentualeScontoManuale != 0)
                        {
                            decimal toRemove = Math.Truncate(artSct.PrezzoFinale / 100 * artSct.PercentualeScontoManuale * 100) / 100;
                            artSct.PrezzoFinale -= toRemove;
                        }

                        // Each VuotoSct of the article is created with the article's quantity and
                        // its own following number.
                        if (artDb.Vuoti != null && artDb.Vuoti.Count() > 0)
                            foreach (Vuoti vuoto in artDb.Vuoti)
                            {
                                prog++;
                                VuotiArtLst.Add(new VuotoSct()
                                {
                                    CodiceVuoto = vuoto.CodiceVuoto,
                                    DataOraVendita = DateTime.Now,
                                    DescrizioneVuoto = vuoto.AlfaVuoto,
                                    ProgressivoNelloScontrino = prog,
                                    Quantita = artSct.QuantitaVenduta,
                                    Validita = FlagValidita.Valido,
                                    ValoreUnitario = vuoto.ValoreDelVuoto
                                });
                                artSct.LinkedItem.Add(prog);
                            }

                        // The order added is the article first and then its VuotoSct items, which
                        // matches the numbers given above.
                        ItemToAdd.Add(artSct);

                        foreach (VuotoSct vuot in VuotiArtLst)
                            ItemToAdd.Add(vuot);

                        foreach (ScontoSct sconto in ScontiArtLst)
                            ItemToAdd.Add(sconto);
                        // A quantity refused inside the barcode switch sets err, so nothing from
                        // this sale is added.
                        if (err == IDMsg.OK)
                            for (int i = 0; i < ItemToAdd.Count; i++)
                                _scontrino.AddItemSct(ItemToAdd[i]);

                        // After the sale, the units left are compared with the reorder level.
                        if (err == IDMsg.OK)
                            if (artDb.GestisciQta == true)
                            {
                                // Counts every receipt article with the same code, including the
                                // one just added, with a zero quantity counted as 1.
                                decimal QtaVenduta = 0;
                                if (_scontrino.Articoli != null)
                                {
                                    foreach (ArticoloSct art in _scontrino.Articoli.Where(a => a.CodiceArticolo == artSct.CodiceArticolo))
                                    {
                                        if (art.QuantitaVenduta != 0)
                                            QtaVenduta += art.QuantitaVenduta;
                                        else
                                            QtaVenduta += 1;
                                    }
                                }

                                decimal QtaResidua = qtaMag - QtaVenduta;

                                // VeggieCard, and stock marked -1, never get the low-stock warning.
                                if (qtaMag != -1 && QtaResidua <= (decimal)artDb.SottoScorta.Value && artDb.Tipologia != (int)TipologieArticoli.VeggieCard)
                                {
                                    // Example: stock 10 with 8 on the receipt leaves 2; with
                                    // SottoScorta 2 the warning is raised. Its number is read
                                    // after the additions above.
                                    WarningArtSct alert = new WarningArtSct()
                                    {
                                        CodiceArticolo = artSct.CodiceArticolo,
                                        CodiceProdotto = artSct.CodiceProdotto,
                                        idmsg = IDMsg.AvvisoQtaNonDisponibile110,
                                        DataOraVendita = DateTime.Now,
                                        ProgressivoNelloScontrino = _scontrino.ProgressivoSCTAttuale + 1,
                                        Validita = FlagValidita.Valido,
                                    };
                                    // The duplicate test uses the element equality of the
                                    // receipt's item type.
                                    if (!_scontrino.ElementiScontrino.Contains(alert))
                                    {
                                        _scontrino.AddItemSct(alert);
                                        // The article stays on the receipt, but the method's
                                        // result becomes this warning code instead of OK.
                                        err = IDMsg.AvvisoQtaNonDisponibile110;
                                    }
                                }
                            }
                    }
                }
            }
            catch (Exception ex)
            {
                err = IDMsg.ErroreGenerico;
                CommonElements.LogErrori(ex.ToString());
            }
            return err;
        }

        /// <summary>
        /// Voids an article that is already on the receipt. It rebuilds PrezzoFinale and TipoPlu
        /// the way a sale would, then hands the item to CorrItemSct if the receipt contains it.
        /// </summary>
        private IDMsg VoidItem(ArticoloSct artSct)
        {
            IDMsg err = IDMsg.OK;
            try
            {
                // Voiding needs the same CanSellItem permission as selling.
                if (!Scontrino.CanSellItem)
                    err = IDMsg.OperazioneNonAbilitata;
                else
                {
                    artSct.Validita = FlagValidita.Valido;

                    if (artSct.BattutaAReparto)
                    {
                        // A department item is repriced as unit price times quantity, with zero
                        // taken as 1.
                        artSct.TipoPlu = TipologieArticoli.PLU;
                        if (artSct.QuantitaVenduta == 0)
                            artSct.QuantitaVenduta = 1;
                        artSct.PrezzoFinale = artSct.PrezzoLordoUnitario * artSct.QuantitaVenduta;
                    }
                    else
                    {
                        vrcorelib.Articoli artDb = new vrcorelib.Articoli();
                        // The free-price article "0" has no record: as in SellItem, it is priced
                        // from its typed price.
                        if (artSct.CodiceArticolo != "0")
                            _db.LeggiArticolo(artSct.CodiceArticolo, ref artDb, ref err);

                        // A zero quantity counts as one unit, as it does in a sale.
                        if (artSct.QuantitaVenduta == 0)
                            artSct.QuantitaVenduta=1;

                        // Without a typed price, the default list price from the record replaces
                        // the unit price before repricing.
                        if (!artSct.PrezzoImpostatoManualmente)
                        {
                            foreach (PrezziDiVendita pzi in artDb.PrezziDiVendita)
                                if (pzi.PrezzoDiVenditaPredefinito)
                                {
                                    artSct.PrezzoLordoUnitario = pzi.PrezzoDiVendita;
                                    break;
                                }
                        }

                        artSct.TipoPlu = (TipologieArticoli)artDb.Tipologia;

                        // For a manually priced void, the final price is the unit price times the
                        // quantity, as in the sale.
                        if (artSct.PrezzoImpostatoManualmente)
                            artSct.PrezzoFinale = artSct.PrezzoLordoUnitario * artSct.QuantitaVenduta;
                        else
                        {
                            // Only PLU and barcode types are repriced here. Other types keep the
                            // PrezzoFinale they arrived with.
                            switch ((TipologieArticoli)artDb.Tipologia)
                            {
                                case TipologieArticoli.PLU:
                                    artSct.PrezzoFinale = artSct.PrezzoLordoUnitario * artSct.QuantitaVenduta;
                                    break;

                                case TipologieArticoli.EAN13:
                                case TipologieArticoli.EAN13Pr:
                                case TipologieArticoli.EAN8:
                                case TipologieArticoli.EAN8Pr:
                                case TipologieArticoli.UPC:
                                case TipologieArticoli.UPCPr:
                                    int ppPrc = 0, lenPrc = 0;
                                    int ppQt = 0, lenQt = 0;
                                    // Barcode-priced items can only be voided one at a time, as in
                                    // SellItem.
                                    if (artSct.QuantitaVenduta != 1)
                                    {
                                        err = IDMsg.UnitaAmmessaSuProdottoPesoVariabile;
                                        break;
                                    }

                                    if (artDb.Tipologia == (int)TipologieArticoli.EAN13Pr)
                                    {
                                        ppPrc = 6;
                                        lenPrc = 5;
                                    }
                                    if (artDb.Tipologia == (int)TipologieArticoli.EAN8Pr)
                                    {
                                        ppPrc = 6;
                                        lenPrc = 6;
                                    }
                                    if (artDb.Tipologia == (int)TipologieArticoli.UPCPr)
                                    {
                                        ppPrc = 7;
                                        lenPrc = 5;
                                    }

                                    if (artDb.Tipologia == (int)TipologieArticoli.EAN13)
                                    {
                                        ppQt = 6;
                                        lenQt = 5;
                                    }
                                    if (artDb.Tipologia == (int)TipologieArticoli.EAN8)
                                    {
                                        ppQt = 6;
                                        lenQt = 6;
                                    }
                                    if (artDb.Tipologia == (int)TipologieArticoli.UPC)
                                    {
                                        ppQt = 7;
                                        lenQt = 5;
                                    }

                                    // The same digit offsets as in SellItem, so the voided amount
                                    // matches the sold one.
                                    if (ppPrc > 0 && lenPrc > 0)
                                        artSct.PrezzoFinale = CommonElements.DividiDecimal(decimal.Parse(artSct.CodiceArticolo.Substring(ppPrc, lenPrc)), 100);

                                    else if (ppQt > 0 && lenQt > 0)
                                    {
                                        artSct.QuantitaVenduta = CommonElements.DividiDecimal(Decimal.Parse(artSct.CodiceArticolo.Substring(ppQt, lenQt)), 100);
                                        artSct.PrezzoFinale = artSct.QuantitaVenduta * artSct.PrezzoLordoUnitario;
                                    }
                                    break;
                            }
                        }
                    }

                    // A failed article read or a refused quantity leaves the receipt unchanged.
                    if (err == IDMsg.OK)
                    {
                        // Membership uses the element equality of the receipt's item type. A
                        // missing item gives SceltaNonDisponibile.
                        if (!Scontrino.ElementiScontrino.Contains(artSct))
                            err = IDMsg.SceltaNonDisponibile;
                        else
                            Scontrino.CorrItemSct(artSct);
                    }
                }
            }
            catch (Exception ex)
            {
                err = IDMsg.ErroreGenerico;
                CommonElements.LogErrori(ex.ToString());
            }
            return err;
        }

        /// <summary>
        /// Adds a returned item through a department or an article record. Unlike SellItem, it
        /// makes no stock, expiry, time-window or price-ceiling checks, and it applies no manual
        /// percentage.
        /// </summary>
        private IDMsg ReturnItem(ResomerceSct resoSct)
        {
            IDMsg err = IDMsg.OK;

            List<ItemSct> ItemToAdd = new List<ItemSct>();
            try
            {
                if (!Scontrino.CanSellItem)
                    err = IDMsg.OperazioneNonAbilitata;
                else if (resoSct.BattutaAReparto)
                {
                    Reparti repDb = new Reparti();
                    // The department record supplies the code, the VAT rate and the descriptions.
                    // A failed read leaves the receipt unchanged.
                    _db.LeggiReparto(resoSct.CodiceReparto, ref repDb, ref err);

                    if (err == IDMsg.OK)
                    {
                        // A returned department item stores "REP_" plus the department code in
                        // CodiceArticolo. A sold one stores it in CodiceProdotto.
                        resoSct.CodiceArticolo = "REP_" + repDb.CodiceReparto;
                        resoSct.AliquotaIva = (decimal)repDb.AliquotaIva;
                        resoSct.DescrizioneAliquota = repDb.AliquoteIva.Descrizione;

                        DateTime dt = DateTime.Now;

                        int prog = _scontrino.ProgressivoSCTAttuale;
                        prog++;
                        resoSct.ProgressivoNelloScontrino = prog;
                        resoSct.DataOraVendita = dt;
                        resoSct.Validita = FlagValidita.Valido;
                        resoSct.CodiceReparto = repDb.CodiceReparto;
                        resoSct.DescrizioneArticolo = repDb.DescrizioneReparto;
                        resoSct.DescrizioneReparto = repDb.DescrizioneReparto;

                        // A zero quantity becomes 1, and PrezzoFinale is the unit price times the
                        // quantity.
                        if (resoSct.QuantitaVenduta == 0)
                            resoSct.QuantitaVenduta = 1;

                        resoSct.PrezzoFinale = resoSct.PrezzoLordoUnitario * resoSct.QuantitaVenduta;
                        ItemToAdd.Add(resoSct);

                        for (int i = 0; i < ItemToAdd.Count; i++)
                            _scontrino.AddItemSct(ItemToAdd[i]);
                    }
                }
                else
                {
                    vrcorelib.Articoli artDb = new vrcorelib.Articoli();
                    List<VuotoSct> VuotiArtLst = new List<VuotoSct>();
                    List<ScontoSct> ScontiArtLst = new List<ScontoSct>();
                    // A failed article read ends the return without adding anything.
                    _db.LeggiArticolo(resoSct.CodiceArticolo, ref artDb, ref err);


                    if (err == IDMsg.OK)
                    {
                        // Without a typed price, the first default list price is used; otherwise
                        // the caller's unit price stays.
                        if (!resoSct.PrezzoImpostatoManualmente)
                        {
                            foreach (PrezziDiVendita pzi in artDb.PrezziDiVendita)
                                if (pzi.PrezzoDiVenditaPredefinito)
                                {
                                    resoSct.PrezzoLordoUnitario = pzi.PrezzoDiVendita;
                                    break;
                                }
                        }

                        if (err == IDMsg.OK)
                        {
                            DateTime dt = DateTime.Now;

                            // The return takes the next number, and its VuotoSct items take the
                            // numbers after it.
                            int prog = _scontrino.ProgressivoSCTAttuale;
                            prog++;
                            resoSct.ProgressivoNelloScontrino = prog;
                            resoSct.DataOraVendita = dt;
                            resoSct.Validita = FlagValidita.Valido;
                            resoSct.CodiceReparto = artDb.CodiceReparto;
                            resoSct.DescrizioneArticolo = artDb.AlfaArticolo;

                            // The VAT rate comes from the article's department record.
                            resoSct.AliquotaIva = (decimal)artDb.Reparti.AliquotaIva;
                            resoSct.DescrizioneAliquota = artDb.Reparti.AliquoteIva.Descrizione;

                            if (artDb.Reparti != null)
                            {
                                resoSct.DescrizioneReparto = artDb.Reparti.DescrizioneReparto;
                            }

                            if (resoSct.QuantitaVenduta == 0)
                                resoSct.QuantitaVenduta = 1;

                            // Repricing follows SellItem for PLU and barcode types. Other types
                            // keep the PrezzoFinale they arrived with.
                            switch ((TipologieArticoli)artDb.Tipologia)
                            {
                                case TipologieArticoli.PLU:
                                    resoSct.PrezzoFinale = resoSct.PrezzoLordoUnitario * resoSct.QuantitaVenduta;
                                    break;

                                case TipologieArticoli.EAN13:
                                case TipologieArticoli.EAN13Pr:
                                case TipologieArticoli.EAN8:
                                case TipologieArticoli.EAN8Pr:
                                case TipologieArticoli.UPC:
                                case TipologieArticoli.UPCPr:
                                    int ppPrc = 0, lenPrc = 0;
                                    int ppQt = 0, lenQt = 0;
                                    // Barcode returns are limited to a single unit. The error
                                    // stops the items from being added below.
                                    if (resoSct.QuantitaVenduta != 1)
                                    {
                                        err = IDMsg.UnitaAmmessaSuProdottoPesoVariabile;
                                        break;
                                    }

                                    if (artDb.Tipologia == (int)TipologieArticoli.EAN13Pr)
                                    {
                                        ppPrc = 6;
                                        lenPrc = 5;
                                    }
                                    if (artDb.Tipologia == (int)TipologieArticoli.EAN8Pr)
                                    {
                                        ppPrc = 6;
                                        lenPrc = 6;
                                    }
                                    if (artDb.Tipologia == (int)TipologieArticoli.UPCPr)
                                    {
                                        ppPrc = 7;
                                        lenPrc = 5;
                                    }

                                    if (artDb.Tipologia == (int)TipologieArticoli.EAN13)
                                    {
                                        ppQt = 6;
                                        lenQt = 5;
                                    }
                                    if (artDb.Tipologia == (int)TipologieArticoli.EAN8)
                                    {
                                        ppQt = 6;
                                        lenQt = 6;
                                    }
                                    if (artDb.Tipologia == (int)TipologieArticoli.UPC)
                                    {
                                        ppQt = 7;
                                        lenQt = 5;
                                    }

                                    // Example: for EAN13Pr the digits at index 6, five long, are
                                    // parsed and passed with 100 to DividiDecimal to give
                                    // PrezzoFinale.
                                    if (ppPrc > 0 && lenPrc > 0)
                                        resoSct.PrezzoFinale = CommonElements.DividiDecimal(decimal.Parse(resoSct.CodiceArticolo.Substring(ppPrc, lenPrc)), 100);

                                    else if (ppQt > 0 && lenQt > 0)
                                    {
                                        resoSct.QuantitaVenduta = CommonElements.DividiDecimal(Decimal.Parse(resoSct.CodiceArticolo.Substring(ppQt, lenQt)), 100);
                                        resoSct.PrezzoFinale = resoSct.QuantitaVenduta * resoSct.PrezzoLordoUnitario;
                                    }

                                    break;

                            }


                            if (artDb.Vuoti != null && artDb.Vuoti.Count() > 0)
                                foreach (Vuoti vuoto in artDb.Vuoti)
                                {
                                    // Each VuotoSct is added with quantity 1 whatever the returned
                                    // quantity. Example: returning 3 units still gives each
                                    // VuotoSct a quantity of 1.
                                    prog++;
                                    VuotiArtLst.Add(new VuotoSct()
                                    {
                                        CodiceVuoto = vuoto.CodiceVuoto,
                                        DataOraVendita = DateTime.Now,
                                        DescrizioneVuoto = vuoto.AlfaVuoto,
                                        ProgressivoNelloScontrino = prog,
                                        Quantita = 1,
                                        Validita = FlagValidita.Valido,
                                        ValoreUnitario = vuoto.ValoreDelVuoto
                                    });
                                    resoSct.LinkedItem.Add(prog);
                                }
                            ItemToAdd.Add(resoSct);

                            foreach (VuotoSct vuot in VuotiArtLst)
                                ItemToAdd.Add(vuot);

                            foreach (ScontoSct sconto in ScontiArtLst)
                                ItemToAdd.Add(sconto);
                            // The items are added together, and only when the barcode checks left
                            // err at OK.
                            if (err == IDMsg.OK)
                                for (int i = 0; i < ItemToAdd.Count; i++)
                                    _scontrino.AddItemSct(ItemToAdd[i]);
                        }
                    }

                }
            }
            catch (Exception ex)
            {
                err = IDMsg.ErroreGenerico;
                CommonElements.LogErrori(ex.ToString());
            }
            return err;
        }

        /// <summary>
        /// Sums the quantities already on the receipt for a code and returns 0 for a closed receipt
        /// or an invalid header. With GestisciVarianti, lines are matched by the code sold;
        /// otherwise by CodiceProdotto.
        /// </summary>
        private decimal ConteggiaQtaVenduta(string CodiceProdotto, string CodiceVenduto, bool GestisciVarianti, bool ContatuttoSlave)
        {
            decimal QtaVenduta = 0;

            if (_scontrino.Articoli != null && _scontrino.ScontrinoChiuso == false && _scontrino.Header.Validita == FlagValidita.Valido)
            {
                int PrimoIdValido = 0;

                // On a slave till, when a table is set, only items after the last suspension
                // are counted. That is skipped when the full count is requested.
                if (_Rete.CfgRete == CommonElements.TipoRete.SLAVE && !ContatuttoSlave && _scontrino.TavoloAssociato.Tavolosettato && _scontrino.Articoli != null)
                {
                    var sospensioni = from s in _scontrino.ElementiScontrino
                                 where s.GetType() == typeof(SospensioneSct)
                                 select s;

                    // Example: a suspension numbered 12 makes PrimoIdValido 12, so only articles
                    // numbered 13 and up are counted.
                    if (sospensioni.Count() > 0)
                        PrimoIdValido = sospensioni.Last().ProgressivoNelloScontrino;
                }

                if (GestisciVarianti)
                {
                    foreach (ArticoloSct art in _scontrino.Articoli.Where(a => a.ProgressivoNelloScontrino > PrimoIdValido && a.CodiceArticolo == CodiceVenduto))
                    {
                        // Voided lines (NonValidoStorno) are skipped, and a zero quantity counts
                        // as 1. Example: quantities 2, 0 and 1.5 sum to 4.5.
                        if (art.Validita != FlagValidita.NonValidoStorno)
                        {
                            if (art.QuantitaVenduta != 0)
                                QtaVenduta += art.QuantitaVenduta;
                            else
                                QtaVenduta += 1;
                        }
                    }
                }
                else
                {
                    foreach (ArticoloSct art in _scontrino.Articoli.Where(a => a.ProgressivoNelloScontrino > PrimoIdValido && a.CodiceProdotto == CodiceProdotto))
                    {
                        if (art.Validita != FlagValidita.NonValidoStorno)
                        {
                            if (art.QuantitaVenduta != 0)
                                QtaVenduta += art.QuantitaVenduta;
                            else
                                QtaVenduta += 1;
                        }
                    }
                }
            }
            return QtaVenduta;
        }


        /// <summary>
        /// Decides whether a sale moves stock. A VeggieCard sold under its base code never does.
        /// GestisciQta forces it on. Otherwise, any nonzero stock or reorder level turns it on.
        /// </summary>
        private bool AttivaScaricoMagazino(string CodiceDiVendita, vrcorelib.Articoli art)
        {
            bool attivo = false;
            if (art.Tipologia == (byte)TipologieArticoli.VeggieCard && art.CodiceArticolo == CodiceDiVendita)
                attivo = false;
            else if (art.GestisciQta == true)
                attivo = true;
            else if ((int)art.QtaInMagazino.Value != 0 || (int)art.SottoScorta.Value != 0)
                attivo = true;

            return attivo;
        }

        /// <summary>
        /// Asks for the quantity of the article held on the receipt's table, using the table's Sala
        /// and Numero, so QtaInMagazino can subtract it.
        /// </summary>
        private decimal ConteggiaQtaPrenotata(string CodiceProdotto, string CodiceVenduto, bool GestisciVarianti)
        {
            Tavolo tavola = _scontrino.TavoloAssociato;
            return appoWorkDB.ContaArtMagazzinoTavoli(tavola.Sala, tavola.Numero, CodiceProdotto, CodiceVenduto, GestisciVarianti);
        }
        #endregion ACTIVITY DI LETTURA/GESTIONE DATI VENDITA

        /// <summary>
        /// Replacing this changes the price limits used by every later sale on this instance.
        /// </summary>
        public TransactionCfg Tcfg
        {
            get { return _tcfg; }
            set { _tcfg = value; }
        }

        #region CONTROLLO LOGICO DATI
        /// <summary>
        /// On a slave till the remaining stock is asked from the master in DatiSlave[0]. While
        /// waiting, a notice is shown on the virtual touch screen. If the request fails, the reply
        /// is logged and -1 is returned.
        /// </summary>
        private decimal QtaInMagazino(string CodiceVendita, vrcorelib.Articoli art)
        {
            decimal QtaMag = 0;

            // On a slave till the master's answer is used as given, and no table reservations are
            // subtracted.
            if (_Rete.CfgRete == CommonElements.TipoRete.SLAVE)
            {
                string RispostaServer = string.Empty,
                    LineaUno = "ATTENDERE PREGO".PadRight(35, ' '),
                    LineaDue = string.Empty;

                // Shows the waiting notice before the request, because the request blocks until
                // the master answers.
                VisualRetail.DriverPeriferiche.TOUCH.TouchScreen.InviaAlTouch(CommonLibrary.EnumTipo.vrTouchScreenVirtuale, (byte)vrcorelib.StruttureDati.DatiTouch.CommandTouch.LineeDiTesto, Encoding.UTF8.GetBytes(LineaUno + "\r\n" + LineaDue));

                vrcorelib.StruttureDati.Rete_MASTER_SLAVE.RichiestaQtaResiduaInMag qtaResi = new vrcorelib.StruttureDati.Rete_MASTER_SLAVE.RichiestaQtaResiduaInMag(_Rete.DatiSlave[0], CodiceVendita);
                // A nonzero result from Invia means failure. The server reply is logged and -1
                // marks the stock as unknown.
                if (qtaResi.Invia(ref RispostaServer) != 0)
                {
                    CommonElements.LogErrori(RispostaServer);
                    QtaMag = -1;
                }
                else
                    QtaMag = qtaResi.QtaResidua;
            }
            else
            {
                // For a variant-managed article or a VeggieCard sold by one of its EAN codes, that
                // EAN's stock is used. Sold by the base code, it gives -1; First throws if no EAN
                // matches.
                if ((art.GestisciVarianti == true || art.Tipologia == (byte)TipologieArticoli.VeggieCard) && art.CodiceArticolo != CodiceVendita)
                    QtaMag = (decimal)art.CodiciEAN.Where(a => a.CodiceEAN == CodiceVendita).First().QtaInMagazino;
                else if ((art.GestisciVarianti == true || art.Tipologia == (byte)TipologieArticoli.VeggieCard) && art.CodiceArticolo == CodiceVendita)
                    QtaMag = -1;
                else
                    QtaMag = (decimal)art.QtaInMagazino;

                // Example: stock 10 with 3 reserved on the table leaves 7. A -1 marker is kept as
                // it is.
                if (QtaMag != -1)
                {
                    //cerco se ci sono altri articoli nello stesso tavolo prenotato
                    decimal QtaTavoloContrario = ConteggiaQtaPrenotata(art.CodiceArticolo, CodiceVendita, art.GestisciVarianti == true);
                    QtaMag -= QtaTavoloContrario;
                }
            }

            return QtaMag;
        }

        /// <summary>
        /// Only VeggieCard articles are limited: more than one unit fails. Every other type passes.
        /// </summary>
        private bool VerificaMoltiplicazione(vrcorelib.Articoli art, decimal QtaVenduta)
        {
            bool res = true;
            if (art.Tipologia == (int)TipologieArticoli.VeggieCard && QtaVenduta > 1)
                res = false;
            return res;
        }

        /// <summary>
        /// A typed price fails only on a VeggieCard.
        /// </summary>
        private bool VerificaImpostazionePrezzo(vrcorelib.Articoli art, bool PrezzoImpostatoManualmente)
        {
            bool res = true;
            if (PrezzoImpostatoManualmente && art.Tipologia == (int)TipologieArticoli.VeggieCard)
                res = false;
            return res;
        }

        /// <summary>
        /// A VeggieCard always manages variants. Otherwise the article's flag decides, and a null
        /// flag counts as false.
        /// </summary>
        private bool GesticiVariantiPerArticolo(vrcorelib.Articoli artDb)
        {
            bool res = false;

            if (artDb.Tipologia == (int)TipologieArticoli.VeggieCard)
                res = true;
            else if (artDb.GestisciVarianti != null)
            {
                if (artDb.GestisciVarianti == true)
                    res = true;
                else
                    res = false;
            }
            return res;
        }

        /// <summary>
        /// An article with no DataScadenza never expires. One whose date is before now is expired.
        /// </summary>
        private bool ArticoloScaduto(vrcorelib.Articoli artDb)
        {
            bool Scaduto = false;
            if (artDb.DataScadenza != null)
            {
                if (artDb.DataScadenza < DateTime.Now)
                    Scaduto = true;
            }
            return Scaduto;
        }

        /// <summary>
        /// Without both bounds the article is always on sale. Otherwise only the time of day is
        /// compared, bounds included. Example: 08:00 to 20:00 refuses a sale at 21:15.
        /// </summary>
        private bool ArticoloTimeRestricted(vrcorelib.Articoli artDb)
        {
            bool OutOfSell = false;
            if (artDb.TimeRestrictedStart != null && artDb.TimeRestrictedStop != null)
            {
                DateTime dt = DateTime.Now;
                TimeSpan iniziale = new TimeSpan(artDb.TimeRestrictedStart.Value.Hour, artDb.TimeRestrictedStart.Value.Minute, artDb.TimeRestrictedStart.Value.Second);
                TimeSpan finale = new TimeSpan(artDb.TimeRestrictedStop.Value.Hour, artDb.TimeRestrictedStop.Value.Minute, artDb.TimeRestrictedStop.Value.Second);
                TimeSpan current = new TimeSpan(dt.Hour, dt.Minute, dt.Second);

                if (current.TotalMilliseconds >= iniziale.TotalMilliseconds && current.TotalMilliseconds <= finale.TotalMilliseconds)
                    OutOfSell = false;
                else
                    OutOfSell = true;
            }
            return OutOfSell;
        }


        #endregion CONTROLLO LOGICO DATI

        #region ACTIVITY DS MOVIMENTO CASSA

        /// <summary>
        /// Withdraws money using a drawer movement item. A PagamentoSct is built from the tender
        /// record and added with it through AddCashOUT.
        /// </summary>
        private IDMsg CashOutItem(MovimentoCassettoSct PrelievoSct)
        {
            IDMsg err = IDMsg.OK;
            List<ItemSct> ItemToAdd = new List<ItemSct>();
            try
            {
                if (!Scontrino.CanCashOUT)
                    err = IDMsg.OperazioneNonAbilitata;
                else
                {
                    // The tender item is created here and takes its number right after the
                    // movement.
                    PagamentoSct TenderSct = new PagamentoSct();

                    Tender TenderDb = new Tender();
                    _db.LeggiTender(PrelievoSct.CodicePagamento, ref TenderDb, ref err);

                    if (err == IDMsg.OK)
                    {
                        DateTime dt = DateTime.Now;

                        // Example: current 20 gives the movement 21 and the tender 22.
                        int prog = _scontrino.ProgressivoSCTAttuale;
                        prog++;
                        PrelievoSct.ProgressivoNelloScontrino = prog;
                        prog++;
                        TenderSct.ProgressivoNelloScontrino = prog;
                        TenderSct.DataOraVendita = dt;
                        TenderSct.Validita = FlagValidita.Valido;
                        TenderSct.DescrizionePagamento = TenderDb.AlfaTender;
                        TenderSct.TipoPagamento = ((TipologiaPagamento)TenderDb.Tipologia);
                        TenderSct.AmmontarePagamento = PrelievoSct.AmmontarePagamento;

                        // Change, digital-cash and not-collected tenders cannot be used for a
                        // withdrawal.
                        if (TenderSct.TipoPagamento == TipologiaPagamento.Resto || TenderSct.TipoPagamento == TipologiaPagamento.ContantiDigitali || TenderSct.TipoPagamento == TipologiaPagamento.NonRiscosso)
                            err = IDMsg.TenderPrelievoCassaNonAbilitato;
                        else
                        {
                            ItemToAdd.Add(PrelievoSct);
                            ItemToAdd.Add(TenderSct);
                        }
                    }
                    // Both items go to AddCashOUT as one array, and only when the tender is
                    // allowed.
                    if (err == IDMsg.OK && ItemToAdd.Count > 0)
                        Scontrino.AddCashOUT(ItemToAdd.ToArray());
                }
            }
            catch (Exception ex)
            {
                err = IDMsg.ErroreGenerico;
                CommonElements.LogErrori(ex.ToString());
            }
            return err;
        }
        /// <summary>
        /// Withdraws money using a payment item. A matching MovimentoCassettoSct marked MCCPrelievo
        /// is built from it, and both go to AddCashOUT.
        /// </summary>
        private IDMsg CashOutItem(PagamentoSct PrelievoSct)
        {
            IDMsg err = IDMsg.OK;
            List<ItemSct> ItemToAdd = new List<ItemSct>();
            try
            {
                if (!Scontrino.CanCashOUT)
                    err = IDMsg.OperazioneNonAbilitata;
                else
                {
                    Tender TenderDb = new Tender();
                    _db.LeggiTender(PrelievoSct.CodicePagamento, ref TenderDb, ref err);

                    if (err == IDMsg.OK)
                    {
                        DateTime dt = DateTime.Now;

                        // The payment takes the next number and the movement the one after it.
                        // Example: current 20 gives 21 and 22.
                        int prog = _scontrino.ProgressivoSCTAttuale;
                        prog++;
                        PrelievoSct.ProgressivoNelloScontrino = prog;
                        PrelievoSct.DataOraVendita = dt;
                        PrelievoSct.Validita = FlagValidita.Valido;
                        PrelievoSct.DescrizionePagamento = TenderDb.AlfaTender;
                        PrelievoSct.TipoPagamento = ((TipologiaPagamento)TenderDb.Tipologia);

                        // The same three tender types are refused as in the other withdrawal
                        // method.
                        if (PrelievoSct.TipoPagamento == TipologiaPagamento.Resto || PrelievoSct.TipoPagamento == TipologiaPagamento.ContantiDigitali || PrelievoSct.TipoPagamento == TipologiaPagamento.NonRiscosso)
                            err = IDMsg.TenderPrelievoCassaNonAbilitato;
                        else
                        {
                            // The movement copies the tender code, description, amount and type,
                            // with Causale "0".
                            prog++;
                            MovimentoCassettoSct MCFSct = new MovimentoCassettoSct();
                            MCFSct.ProgressivoNelloScontrino = prog;
                            MCFSct.CodicePagamento = PrelievoSct.CodicePagamento;
                            MCFSct.DescrizioneCausale = PrelievoSct.DescrizionePagamento;
                            MCFSct.Causale = "0";
                            MCFSct.AmmontarePagamento = PrelievoSct.AmmontarePagamento;
                            MCFSct.TipoPagamento = PrelievoSct.TipoPagamento;
                            MCFSct.TipoMCC = TipologiaMCC.MCCPrelievo;
                            ItemToAdd.Add(PrelievoSct);
                            ItemToAdd.Add(MCFSct);
                        }
                    }
                    if (err == IDMsg.OK && ItemToAdd.Count > 0)
                        Scontrino.AddCashOUT(ItemToAdd.ToArray());
                }
            }
            catch (Exception ex)
            {
                err = IDMsg.ErroreGenerico;
                CommonElements.LogErrori(ex.ToString());
            }
            return err;
        }
        /// <summary>
        /// Deposits money: the payment and an MCCVersamento movement are built as for a withdrawal,
        /// but go to AddCashIN under CanCashIN.
        /// </summary>
        private IDMsg CashInItem(PagamentoSct VersamentoSct)
        {
            IDMsg err = IDMsg.OK;
            List<ItemSct> ItemToAdd = new List<ItemSct>();
            try
            {
                if (!Scontrino.CanCashIN)
                    err = IDMsg.OperazioneNonAbilitata;
                else
                {
                    Tender TenderDb = new Tender();
                    _db.LeggiTender(VersamentoSct.CodicePagamento, ref TenderDb, ref err);

                    if (err == IDMsg.OK)
                    {
                        DateTime dt = DateTime.Now;

                        int prog = _scontrino.ProgressivoSCTAttuale;
                        prog++;
                        VersamentoSct.ProgressivoNelloScontrino = prog;
                        VersamentoSct.DataOraVendita = dt;
                        VersamentoSct.Validita = FlagValidita.Valido;
                        VersamentoSct.DescrizionePagamento = TenderDb.AlfaTender;
                        VersamentoSct.TipoPagamento = ((TipologiaPagamento)TenderDb.Tipologia);

                        // Change, digital-cash and not-collected tenders are refused. The error
                        // code is the same one used for withdrawals.
                        if (VersamentoSct.TipoPagamento == TipologiaPagamento.Resto || VersamentoSct.TipoPagamento == TipologiaPagamento.ContantiDigitali || VersamentoSct.TipoPagamento == TipologiaPagamento.NonRiscosso)
                            err = IDMsg.TenderPrelievoCassaNonAbilitato;
                        else
                        {
                            // The movement takes the number after the payment and copies its code,
                            // description, amount and type.
                            prog++;
                            MovimentoCassettoSct MCFSct = new MovimentoCassettoSct();
                            MCFSct.ProgressivoNelloScontrino = prog;
                            MCFSct.CodicePagamento = VersamentoSct.CodicePagamento;
                            MCFSct.DescrizioneCausale = VersamentoSct.DescrizionePagamento;
                            MCFSct.Causale = "0";
                            MCFSct.AmmontarePagamento = VersamentoSct.AmmontarePagamento;
                            MCFSct.TipoPagamento = VersamentoSct.TipoPagamento;
                            MCFSct.TipoMCC = TipologiaMCC.MCCVersamento;
                            ItemToAdd.Add(VersamentoSct);
                            ItemToAdd.Add(MCFSct);
                        }
                    }
                    if (err == IDMsg.OK && ItemToAdd.Count > 0)
                        Scontrino.AddCashIN(ItemToAdd.ToArray());
                }
            }
            catch (Exception ex)
            {
                err = IDMsg.ErroreGenerico;
                CommonElements.LogErrori(ex.ToString());
            }
            return err;
        }

        /// <summary>
        /// Records a credit recovery payment through AddRecuperoCrediti, without a drawer movement
        /// item.
        /// </summary>
        private IDMsg RecuperoCreditiItem(PagamentoSct RecuperoSct)
        {
            IDMsg err = IDMsg.OK;
            List<ItemSct> ItemToAdd = new List<ItemSct>();
            try
            {
                if (!Scontrino.CanRecuperoCrediti)
                    err = IDMsg.OperazioneNonAbilitata;
                else
                {

                    Tender TenderDb = new Tender();
                    _db.LeggiTender(RecuperoSct.CodicePagamento, ref TenderDb, ref err);

                    if (err == IDMsg.OK)
                    {
                        DateTime dt = DateTime.Now;

                        int prog = _scontrino.ProgressivoSCTAttuale;
                        prog++;
                        RecuperoSct.ProgressivoNelloScontrino = prog;
                        RecuperoSct.DataOraVendita = dt;
                        RecuperoSct.Validita = FlagValidita.Valido;
                        RecuperoSct.DescrizionePagamento = TenderDb.AlfaTender;
                        RecuperoSct.TipoPagamento = ((TipologiaPagamento)TenderDb.Tipologia);

                        // Only change and not-collected tenders are refused here; digital cash is
                        // allowed, unlike in cash in and cash out.
                        if (RecuperoSct.TipoPagamento == TipologiaPagamento.Resto || RecuperoSct.TipoPagamento == TipologiaPagamento.NonRiscosso)
                            err = IDMsg.TenderPrelievoCassaNonAbilitato;
                        else
                            ItemToAdd.Add(RecuperoSct);
                    }
                    if (err == IDMsg.OK && ItemToAdd.Count > 0)
                    {
                        // The list holds at most the one payment, which is cast back to
                        // PagamentoSct for the call.
                        for (int i = 0; i < ItemToAdd.Count; i++)
                            Scontrino.AddRecuperoCrediti((PagamentoSct)ItemToAdd[i]);
                    }
                }
            }
            catch (Exception ex)
            {
                err = IDMsg.ErroreGenerico;
                CommonElements.LogErrori(ex.ToString());
            }
            return err;
        }

        /// <summary>
        /// Cash out accepts either a payment or a drawer movement; the Tipo string picks the
        /// overload.
        /// </summary>
        protected IDMsg CashOut(ItemSct item)
        {
            IDMsg err = IDMsg.OK;
            switch (item.Tipo)
            {
                case "PagamentoSct":
                    err = CashOutItem((PagamentoSct)item);
                    break;
                case "MovimentoCassettoSct":
                    err = CashOutItem((MovimentoCassettoSct)item);
                    break;
                default:
                    err = IDMsg.OperazioneNonAbilitata;
                    break;
            }
            return err;
        }

        /// <summary>
        /// Cash in accepts only a payment item.
        /// </summary>
        protected IDMsg CashIn(ItemSct item)
        {
            IDMsg err = IDMsg.OK;
            switch (item.Tipo)
            {
                case "PagamentoSct":
                    err = CashInItem((PagamentoSct)item);
                    break;
                default:
                    err = IDMsg.OperazioneNonAbilitata;
                    break;
            }
            return err;
        }

        /// <summary>
        /// Credit recovery accepts only a payment item.
        /// </summary>
        private IDMsg RecuperaCredito(ItemSct item)
        {
            IDMsg err = IDMsg.OK;
            switch (item.Tipo)
            {
                case "PagamentoSct":
                    err = RecuperoCreditiItem((PagamentoSct)item);
                    break;
                default:
                    err = IDMsg.OperazioneNonAbilitata;
                    break;
            }
            return err;
        }
        #endregion ACTIVITY DS MOVIMENTO CASSA

        #region ACTIVITY TENDERMEDIA, SUBTOTALE, CLIENTEFATTURA
        /// <summary>
        /// The customer code must convert to an integer. Otherwise Convert throws and the result is
        /// ErroreGenerico. The stored data replaces what was sent, and the customer is added only if
        /// CanFattura holds afterwards.
        /// </summary>
        private IDMsg AttivaClienteFattura(ClienteSct cliSct)
        {
            IDMsg err = IDMsg.OK;

            List<ItemSct> ItemToAdd = new List<ItemSct>();
            try
            {
                // Adding an invoice customer needs the CanSellItem permission.
                if (!Scontrino.CanSellItem)
                    err = IDMsg.OperazioneNonAbilitata;
                else
                {
                    Clienti cliDb = new Clienti();
                    _db.LeggiCliente(Convert.ToInt32(cliSct.Codice), ref cliDb, ref err);

                    if (err == IDMsg.OK)
                    {
                        // The stored customer id replaces the code that was sent.
                        cliSct.Codice = cliDb.idCliente.ToString();
                        // Trim removes the leftover space when Nome is empty.
                        cliSct.RagSoc = (cliDb.CognomeRagSoc + " " + cliDb.Nome).Trim();
                        cliSct.PartitaIVA = cliDb.PartitaIva;
                        // A null tax code here throws, and that ends in ErroreGenerico.
                        cliSct.CodiceFiscale = cliDb.CodiceFiscale.ToUpper();
                        // The address is the street and number joined and trimmed.
                        cliSct.Indirizzo = (cliDb.Indirizzo + " " + cliDb.Civico).Trim();
                        cliSct.CAP = cliDb.CAP;
                        cliSct.Citta = cliDb.Citta;
                        cliSct.Provincia = cliDb.Provincia;
                        cliSct.Nazionalita = cliDb.Nazionalita;

                        // CanFattura is tested on the filled item, so missing stored data gives
                        // ClienteFatturaObbligatoMancante and nothing is added.
                        if (!cliSct.CanFattura)
                            err = IDMsg.ClienteFatturaObbligatoMancante;
                        else
                        {
                            ItemToAdd.Add(cliSct);
                            for (int i = 0; i < ItemToAdd.Count; i++)
                                Scontrino.AddItemSct(ItemToAdd[i]);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                err = IDMsg.ErroreGenerico;
                CommonElements.LogErrori(ex.ToString());
            }
            return err;
        }

        #region PREZZI E QTA
        /// <summary>
        /// Derives the quantity from the price in a 13-character UPCPr code. Other lengths and
        /// types leave the item unchanged. Errors are logged and do not stop the sale.
        /// </summary>
        private void QtaVendutaEAN2(vrcorelib.Articoli artDb, ref ArticoloSct artSct)
        {
            try
            {
                if (artSct.CodiceArticolo.Length == 13)
                {
                    TipologieArticoli tipo = ((TipologieArticoli)artDb.Tipologia);
                    string prezzostr;
                    decimal prezzo;

                    switch (tipo)
                    {
                        case TipologieArticoli.UPCPr:
                            prezzostr = artSct.CodiceArticolo.Substring(7, 5);
                            // Example: code "2000000012507" gives "01250" at index 7, which is
                            // 12.50.
                            prezzo = Math.Round(Convert.ToDecimal(prezzostr) / 100, 2);
                            // With unit price 5.00 the quantity is 12.50 / 5.00 = 2.5, rounded to
                            // 3 decimals. A zero unit price gives quantity 1.
                            artSct.QuantitaVenduta = artSct.PrezzoLordoUnitario != 0 ? Math.Round(prezzo / artSct.PrezzoLordoUnitario, 3) : 1;
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                CommonElements.LogErrori("CALCOLO QTA EAN 2, " + ex.ToString());
            }
        }
        #endregion PREZZI E QTA
        /// <summary>
        /// Adds a subtotal line holding the receipt's current subtotal. It checks no permission
        /// flag.
        /// </summary>
        private IDMsg SubTotalItem(SubTotaleSct subtotSct)
        {
            IDMsg err = IDMsg.OK;
            List<ItemSct> ItemToAdd = new List<ItemSct>();
            try
            {
                DateTime dt = DateTime.Now;

                int prog = _scontrino.ProgressivoSCTAttuale;
                prog++;
                subtotSct.ProgressivoNelloScontrino = prog;
                subtotSct.DataOraVendita = dt;
                subtotSct.Validita = FlagValidita.Valido;
                // The value is read before the line is added, so it does not include the line
                // itself.
                subtotSct.SubTotaleTransazione = ValoreSubtotale();
                ItemToAdd.Add(subtotSct);

                for (int i = 0; i < ItemToAdd.Count; i++)
                    _scontrino.AddItemSct(ItemToAdd[i]);
            }
            catch (Exception ex)
            {
                err = IDMsg.ErroreGenerico;
                CommonElements.LogErrori(ex.ToString());
            }
            return err;
        }

        /// <summary>
        /// Returns the receipt's SubTotale, or 0 if reading it throws.
        /// </summary>
        public decimal ValoreSubtotale()
        {

            decimal valore = 0;
            try
            {
                valore = _scontrino.SubTotale;
            }
            catch
            { }

            return valore;
        }

        /// <summary>
        /// Adds a payment. The tender's description and type come from the database, except for
        /// PREPAY, which is built in place.
        /// </summary>
        private IDMsg PaymentItem(PagamentoSct TenderSct)
        {
            IDMsg err = IDMsg.OK;

            List<ItemSct> ItemToAdd = new List<ItemSct>();
            try
            {
                if (!Scontrino.CanPay)
                {
                    // A refused payment on a negative fiscal subtotal, outside a
                    // PagamentoScontrino transaction, gets its own message.
                    if (Scontrino.Header != null && Scontrino.Header.TipologiaTransazione != TipoTransazione.PagamentoScontrino && Scontrino.SubTotaleFiscale < 0)
                        err = IDMsg.OperazioneNonAbilitataSubtZero;
                    else err = IDMsg.OperazioneNonAbilitata;
                }
                else
                {
                    Tender TenderDb = new Tender();
                    List<ScontoSct> ScontiLst = new List<ScontoSct>();
                    // The PREPAY code skips the database read and uses a fixed description and the
                    // PrePay type.
                    if (TenderSct.CodicePagamento.CompareTo("PREPAY") == 0)
                    {
                        TenderDb.CodiceTender = "PREPAY";
                        TenderDb.AlfaTender = "CARTA PREPAGATA";
                        TenderDb.Tipologia = (byte)StruttureDati.TipologiaPagamento.PrePay;
                    }
                    else
                        _db.LeggiTender(TenderSct.CodicePagamento, ref TenderDb, ref err);


                    if (err == IDMsg.OK)
                    {
                        DateTime dt = DateTime.Now;

                        // The payment takes the next number.
                        int prog = _scontrino.ProgressivoSCTAttuale;
                        prog++;
                        TenderSct.ProgressivoNelloScontrino = prog;
                        TenderSct.DataOraVendita = dt;
                        TenderSct.Validita = FlagValidita.Valido;
                        TenderSct.DescrizionePagamento = TenderDb.AlfaTender;
                        TenderSct.TipoPagamento = ((TipologiaPagamento)TenderDb.Tipologia);
                        foreach (ScontoSct sco in ScontiLst)
                            ItemToAdd.Add(sco);

                        ItemToAdd.Add(TenderSct);
                    }

                    // Items are added only when the tender lookup succeeded.
                    if (err == IDMsg.OK)
                        for (int i = 0; i < ItemToAdd.Count; i++)
                            Scontrino.AddItemSct(ItemToAdd[i]);

                }
            }
            catch (Exception ex)
            {
                err = IDMsg.ErroreGenerico;
                CommonElements.LogErrori(ex.ToString());
            }
            return err;
        }

        /// <summary>
        /// Voids a payment already on the receipt by marking it, and the items it links to,
        /// NonValidoStorno.
        /// </summary>
        private IDMsg VoidPaymentItem(PagamentoSct TenderSct)
        {
            IDMsg err = IDMsg.OK;

            try
            {
                if (!Scontrino.CanPay)
                    err = IDMsg.OperazioneNonAbilitata;
                else
                {
                    // Membership uses the element equality of the receipt's item type.
                    if (!Scontrino.ElementiScontrino.Contains(TenderSct))
                        err = IDMsg.SceltaNonDisponibile;
                    else
                    {
                        int ind = Scontrino.ElementiScontrino.IndexOf(TenderSct);

                        Scontrino.ElementiScontrino[ind].Validita = FlagValidita.NonValidoStorno;
                        // Finds every element whose number is listed in the payment's LinkedItem.
                        foreach (ItemSct legato in Scontrino.ElementiScontrino.Where(e => ((PagamentoSct)Scontrino.ElementiScontrino[ind]).LinkedItem.Contains(e.ProgressivoNelloScontrino)))
                        {
                            switch (legato.Tipo)
                            {
                                // Linked discounts keep their validity; every other linked item is
                                // voided together with the payment.
                                case "ScontoSct":
                                    break;

                                default:
                                    legato.Validita = FlagValidita.NonValidoStorno;
                                    break;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                err = IDMsg.ErroreGenerico;
                CommonElements.LogErrori(ex.ToString());
            }
            return err;
        }

        #endregion ACTIVITY TENDERMEDIA, SUBTOTALE, CLIENTEFATTURA
    }
}
