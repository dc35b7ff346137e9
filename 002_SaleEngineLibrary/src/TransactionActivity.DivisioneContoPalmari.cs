/*
 * Handles split-bill recall of the current receipt, orders sent by handheld terminals, and
 * registration of handhelds and slave registers. RichiamaScontrinoDivisoneConto loads the portion
 * file into the active receipt and sets _DivisioneConto and _SospendiDivisioneConto.
 * RichiamaDeltaSCT later deletes that portion file and, only while _DivisioneConto is set, reloads
 * the remaining items from the delta file. SalvaComanda runs under the _sincRicezioneComande
 * mutex: it checks the terminal, checks stock, writes the order XML, then merges the order lines
 * into the table's occupied-receipt file. RegistraPalmare and RegistraCassaSlave reject devices
 * that are already stored, then check the restaurant licence and the terminal count before saving
 * the new record.
 */
using System;
using VisualRetail.DriverPeriferiche.Tastiere;
using System.Threading;
using System.IO;
using System.Linq;
using vrcorelib;
using StruttureDati;
using System.Data.SqlClient;
using VisualRetail.DriverPeriferiche.TOUCH;
using CommonLibrary;
using System.Text;
using vrdbInterface;
using vrcorelib.StruttureDati;
using vrcorelib.StruttureDati.Rete_MASTER_SLAVE;
using vrcorelib.StruttureDati.Rete;
using vrcorelib.StruttureDati.Rete.MSG;
using PALMARE = Palmare.FromAndroid;
using System.Collections.Generic;


namespace SaleEngineLibrary
{
    public partial class TransactionActivity
    {
        #region aggiunto il 18/12/2012 per divisione conto e multitavolo.

        /// <summary>
        /// Resets the active receipt and the display, then replaces the receipt contents with the
        /// portion read from FilePorzioneConto. It leaves the split-bill flags set so that
        /// RichiamaDeltaSCT knows to reload the remainder afterwards.
        /// </summary>
        private void RichiamaScontrinoDivisoneConto()
        {
            _IA.Scontrino.Init();
            String errMsg = String.Empty;
            VisualizzaMsg(new String[] {String.Empty, String.Empty}, true , true);

            // BitConverter.GetBytes(bool) yields a single byte, so each panel command carries a
            // one-byte flag: true for panel 2, false for panel 3.
            TouchScreen.InviaAlTouch(TipoDatiTOUCH.DisabilitaPannelloTouch, 2, BitConverter.GetBytes(true));
            TouchScreen.InviaAlTouch(TipoDatiTOUCH.DisabilitaPannelloTouch, 3, BitConverter.GetBytes(false));

            // Clear runs before the state test, so the state checked below is the one left by Init
            // and Clear.
            Clear(ElencoTastiComando.Clear);

            // Any state other than Attivo, PassatoConAcconto or RichiamatoSospeso shows
            // ScontrinoNonAttivo and returns. In that case the portion file is never read and the
            // split flags stay unchanged.
            if (_IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.Attivo &&
                _IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.PassatoConAcconto  &&
                _IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.RichiamatoSospeso)
            {
                VisualizzaErrore(IDMsg.ScontrinoNonAttivo, true);
                return;
            }

            String errMsg2 = String.Empty;
            Scontrino sctAppo = new Scontrino();
            String currentFile = StruttureDati.CommonElements.FilePorzioneConto;
            // Any read error message goes into errMsg2. Nothing below inspects it.
            Scontrino.LeggiFileScontrin(currentFile, ref sctAppo,  ref errMsg2);
            // Only elements whose Validita is Scontrino are recalled. Elements with any other
            // validity flag in the portion file are dropped.
            _IA.Scontrino.RichiamaSct(
                sctAppo.ElementiScontrino.Where(e => e.Validita == FlagValidita.Scontrino).ToArray());



            // The panel-2 disable command is sent again after the recall, before the split-bill
            // title is shown.
            TouchScreen.InviaAlTouch(TipoDatiTOUCH.DisabilitaPannelloTouch, 2, BitConverter.GetBytes(true));
            VisualizzaMsg(new String[] { "DIVISIONE CONTO" }, true, true);
            VisualizzaOutput(false, true);
            // _NeedInit is cleared and the last EAN is forgotten, so the next scan starts on the
            // recalled portion rather than on a fresh receipt.
            _NeedInit = false;
            _UltimoEAN = String.Empty;
            // Both flags are set together. _DivisioneConto is what makes the next RichiamaDeltaSCT
            // reload the remainder.
            _DivisioneConto = true;
            _SospendiDivisioneConto = true;
            // The panel command text is plain ASCII, so "CHIUDI" is sent as six bytes.
            TouchScreen.InviaAlTouch(TipoDatiTOUCH.InviaComandoPerPannello, 8, Encoding.ASCII.GetBytes("CHIUDI"));
        }

        /// <summary>
        /// Ends a split-bill step. It deletes the portion file and, when a split is in progress,
        /// replaces the active receipt with the items stored in FileDeltaSctConto. It shows them
        /// only if at least one of them is a sold article.
        /// </summary>
        private void RichiamaDeltaSCT()
        {
            // The portion file is removed before the flag test, so it is gone on both the split
            // and the non-split path.
            if (File.Exists(CommonElements.FilePorzioneConto))
                File.Delete(CommonElements.FilePorzioneConto);
            // Without a split in progress, only _SospendiDivisioneConto is cleared. The receipt is
            // left as it is.
            if (!_DivisioneConto)
            {
                _SospendiDivisioneConto = false;
                return;
            }
            // The flag is cleared before the delta file is read, so even an empty or unreadable
            // delta ends the split.
            _DivisioneConto = false;
            _IA.Scontrino.Init();
            String errMsg = String.Empty;
            Scontrino sctAppo = new Scontrino();
            Scontrino.LeggiFileScontrin(CommonElements.FileDeltaSctConto, ref sctAppo, ref errMsg);
            // GetType() == typeof(ArticoloSct) is an exact type match. Elements of a class derived
            // from ArticoloSct do not count as sold items here.
            var itemVenduti = sctAppo.ElementiScontrino.Where(
                e => e.Validita == FlagValidita.Scontrino && e.GetType() == typeof (ArticoloSct));
            // If the delta holds no sold article, the receipt stays empty after Init. No message
            // is shown and _SospendiDivisioneConto keeps its value.
            if (itemVenduti.Count() > 0)
            {
                // Every valid element is added, not only the articles counted above. Headers and
                // variants in the delta are therefore recalled too.
                _IA.Scontrino.AddItems(sctAppo.ElementiScontrino.Where(
                    e => e.Validita == FlagValidita.Scontrino).ToArray(), true);
                //riassegna il numero di progressivo
                for (int i=0; i < _IA.Scontrino.ElementiScontrino.Count(); i++)
                {
                    // Each element is read out, renumbered and stored back at the same index, so
                    // positions 0, 1, 2 get progressives 1, 2, 3 in list order. This replaces
                    // whatever numbering the delta file carried.
                    ItemSct itm = _IA.Scontrino.ElementiScontrino[i];
                    itm.ProgressivoNelloScontrino = i + 1;
                    _IA.Scontrino.ElementiScontrino[i] = itm;
                }

                TouchScreen.InviaAlTouch(TipoDatiTOUCH.DisabilitaPannelloTouch, 2, BitConverter.GetBytes(true));
                VisualizzaMsg(new String[] { "RICHIAMO SCONTRINO RIMANEZA" }, true, true);
                VisualizzaOutput(false, true);
                _NeedInit = false;
                _UltimoEAN = String.Empty;
                TouchScreen.InviaAlTouch(TipoDatiTOUCH.InviaComandoPerPannello, 8, Encoding.ASCII.GetBytes("CHIUDI"));
            }
        }


        /// <summary>
        /// Redisplays a recalled receipt. It shows the most recent recall entry and any table-merge
        /// comments, each with the receipt's piece count and subtotal, then refreshes the output
        /// and sends the panel close command.
        /// </summary>
        private void VisualizzaRichiamo()
        {
            var ls = _IA.Scontrino.ElementiScontrino.Where(
                r => r.GetType() == typeof (RichiamoSct));
            // If several RichiamoSct entries exist, Last() picks the one latest in list order.
            // With none, nothing is shown for the recall.
            if (ls.Count() > 0)
            {
                VisualizzaRichiamoScontrino((RichiamoSct)ls.Last(),
                               _IA.Scontrino.ContatorePezzi,
                               _IA.Scontrino.SubTotale);
            }
            // The merge comments may be null, so Righa is read only after the null test. An empty
            // Righa list shows nothing.
            if (_IA.Scontrino.CommentiUnioneTavoli != null)
            {
                if (_IA.Scontrino.CommentiUnioneTavoli.Righa.Count > 0)
                    VisualizzaUnioneTavoli(_IA.Scontrino.CommentiUnioneTavoli,
                                          _IA.Scontrino.ContatorePezzi,
                                          _IA.Scontrino.SubTotale);
            }
            VisualizzaOutput(false, false);
            TouchScreen.InviaAlTouch(TipoDatiTOUCH.InviaComandoPerPannello, 8, Encoding.ASCII.GetBytes("CHIUDI"));
        }

        #endregion

        /// <summary>
        /// Returns 0 when the handheld id is found in the database with an OK message, otherwise -1
        /// with a readable message in errMsg. A null or empty id fails with PalmareNonTrovato
        /// without querying the database.
        /// </summary>
        private Int32 VerificaIdTerminale(String idTerminale, out String errMsg)
        {
            Int32 esito = 0;
            errMsg = String.Empty ;
            try
            {
                IDMsg idMsg = IDMsg.OK;
                if (String.IsNullOrEmpty(idTerminale))
                {
                    esito = -1;
                    errMsg = _messaggi.Messaggio(IDMsg.PalmareNonTrovato);
                }
                else
                {
                    Palmari pAppo = new Palmari();
                    // Failure is reported in two ways: a database result other than Ok, or an Ok
                    // result carrying a message other than OK. Both map idMsg to text.
                    if (_db.LeggiPalmare(idTerminale, ref pAppo, ref idMsg) != InterfacciaDB.RisultatiDB.Ok)
                    {
                        esito = -1;
                        errMsg = _messaggi.Messaggio(idMsg);
                    }
                    else if (idMsg != IDMsg.OK)
                    {
                        esito = -1;
                        errMsg = _messaggi.Messaggio(idMsg);
                    }
                }

            }
            catch (Exception err)
            {
                esito = -1;
                // Unlike the other methods here, an exception is reported with err.ToString(),
                // which includes the stack trace, not just the message.
                errMsg = err.ToString ();
            }
            return esito;
        }

        /// <summary>
        /// Saves one handheld order and returns 0 or -1 with errMsg. The steps run in order:
        /// terminal check, stock check, XML write, then merge into the table receipt. Each step
        /// runs only while esito is still 0, so the first failure skips the rest.
        /// </summary>
        private Int32 SalvaComanda(PALMARE.comanda dati, out string errMsg)
        {

            Int32 esito = 0;
            errMsg = string.Empty ;
            try
            {
                // WaitOne is paired with ReleaseMutex in the finally block. Concurrent orders are
                // processed one at a time, so two orders never read and rewrite the same table
                // file at once.
                _sincRicezioneComande.WaitOne();
                esito = VerificaIdTerminale(dati.info.idTerminale, out errMsg);


                if (esito == 0)
                {
                    Scontrino scAppo = new Scontrino();
                    // Convert.ToInt32 throws on non-numeric text. The catch below turns that into
                    // esito -1 with the exception message.
                    int numSala = Convert.ToInt32(dati.info.sala);
                    // The table files below are addressed with this main table number. The state
                    // lookup and the XML file name use the table number exactly as the terminal
                    // sent it.
                    int numTavolo = vrdbInterface.appoWorkDB.GetNumTavoloPrincipale(numSala ,Convert.ToInt32(dati.info.tavolo));

                    String currentFile = String.Empty;

                    List<ItemSct> fileSct = new List<ItemSct>();
                    String fileTxt = String.Empty;
                    // Numbering starts at 1 because a new receipt's header takes progressive 1.
                    // The first incremented line then gets 2. For an existing table receipt this
                    // value is replaced by its ProgressivoSCTAttuale.
                    int numeroprogressivo = 1;



                    InterfacciaDB db = new InterfacciaDB();
                    // The returned map is keyed by the code the terminal sends and yields the EAN
                    // used to read the article. Only codes present in it are stock-checked.
                    var eanDaCntrMagazzino = db.EanArticoliConScaricoMagazzinoPerPalmari();

                      // The query is lazy, so QtaMagazzinoDisponibile and Decimal.Parse run for
                      // each matching line as the foreach below enumerates it. A parse failure
                      // surfaces there and is caught at the end.
                      var arrliberiche =  (from eanmag in dati.ElencoArticoli.ArrayArticoli where
                                                  eanDaCntrMagazzino.Keys.Contains(eanmag.Codice )
                                          select new
                                          {
                                              ean = eanDaCntrMagazzino[eanmag.Codice],
                                              codice = eanmag.Codice,
                                              descrizione = eanmag.Alfa,
                                              qtadisponibile = db.QtaMagazzinoDisponibile(eanmag.Codice),
                                              QtaVenduta = Decimal.Parse (eanmag.Qta)
                                          });

                    StringBuilder sb = new StringBuilder ();
                    foreach (var artliberodaControllare in  arrliberiche)
                    {
                       Decimal qtaarticolo = artliberodaControllare.QtaVenduta;

                       // A zero quantity is counted as one piece for the stock test.
                       if (qtaarticolo == 0)
                       {
                           qtaarticolo = 1;
                       }
                       else
                       {
                          Articoli appoart = new Articoli();
                           IDMsg messaggio = IDMsg.OK;
                           // Quantities arrive as integers with implied decimals. With
                           // NumeroDecimali 3, Qta "1500" becomes 1500 / 10^3 = 1.5. If the
                           // article read fails, the unscaled value is compared.
                           if (db.LeggiArticolo(artliberodaControllare.ean , ref appoart, ref messaggio) == InterfacciaDB.RisultatiDB.Ok)
                           {
                               if (messaggio == IDMsg.OK)
                                   if (appoart.NumeroDecimali != null && appoart.NumeroDecimali > 0)
                                   {

                                       qtaarticolo = qtaarticolo / (decimal)Math.Pow(10, (int)appoart.NumeroDecimali);
                                   }
                           }
                       }
                       // Each short line sets esito to -1 but the loop continues, so every
                       // shortage is collected. The report prints the quantity as received, not
                       // the scaled one.
                       if (qtaarticolo > artliberodaControllare.qtadisponibile)
                       {
                           esito = -1;
                           // PadLeft(20, '_') on a one-character string gives a row of twenty
                           // underscores, used as a separator around each entry.
                           sb.AppendLine("_".PadLeft(20, '_'));
                           sb.AppendLine(String.Format("Articolo: {0}", artliberodaControllare.descrizione));
                           sb.AppendLine(String.Format("Q.ta venduta = {0}",artliberodaControllare.QtaVenduta.ToString ()));
                           sb.AppendLine(String.Format("Q.ta disponibile = {0}", artliberodaControllare.qtadisponibile.ToString ()));
                           sb.AppendLine(String.Format("differenza = {0}", (artliberodaControllare.qtadisponibile - artliberodaControllare.QtaVenduta ).ToString()));

                           sb.AppendLine("_".PadLeft(20, '_'));
                        
                       }

                    }
                    if (esito != 0)
                    {
                        // The shortage report replaces any message left by VerificaIdTerminale,
                        // which was empty because esito was 0 to get here.
                        errMsg = "Q.TA articoli Insufficiente:\r\n" + sb.ToString();
                    }

                    if (esito == 0)
                    {//salvo ordine per wintouch
                        // The order XML is named from sala and tavolo as sent and placed under
                        // WorkPath. ToXmlFile's result becomes esito, so a failed write stops the
                        // merge.
                        String fileCmd = Path.Combine(
                                       PALMARE.comanda.WorkPath,
                                       PALMARE.comanda.NomeFile(dati.info.sala,
                                                      dati.info.tavolo));

                        esito = dati.ToXmlFile(fileCmd, ref currentFile);

                    }

                    if (esito == 0)
                    {
                        // The table state chooses the base receipt. An occupied-in-bill table
                        // continues its occupied file, a preconto table continues its preconto
                        // file, and any other state starts a new receipt with a header line.
                        switch (elementiGestioneTavoli.stato(Convert.ToInt32(dati.info.sala), Convert.ToInt32(dati.info.tavolo)))
                        {
                            case SituazioneTavolo.occupatoInConto:
                                //il conto si mette direttamente sul file occupato
                                fileTxt = elementiGestioneTavoli.FileTavoloOccupato(numSala, numTavolo);
                                // A stored order that cannot be read is not overwritten: the catch
                                // below returns the error to the terminal.
                                if (Scontrino.LeggiFileScontrin(fileTxt, ref scAppo, ref currentFile) != 0)
                                    throw new IOException(currentFile);
                                // Continuing from the stored progressive means the new lines get
                                // numbers after the existing ones.
                                numeroprogressivo = scAppo.ProgressivoSCTAttuale;

                                break;
                            case SituazioneTavolo.occupatoPreconto:
                                // The preconto content is loaded here and later written out as the
                                // occupied file, after the preconto file is deleted. The table
                                // therefore moves from preconto to occupied.
                                fileTxt = elementiGestioneTavoli.FileTavoloPreConto(numSala, numTavolo);
                                if (Scontrino.LeggiFileScontrin(fileTxt, ref scAppo, ref currentFile) != 0)
                                    throw new IOException(currentFile);
                                numeroprogressivo = scAppo.ProgressivoSCTAttuale;
                                break;
                            default:
                                // The operator code and description are filled only when an
                                // operator is active in the transaction, otherwise they stay
                                // empty.
                                String codOP = String.Empty;
                                String desOP = String.Empty;
                                if (_operatore.AttivoInTransazione)
                                {
                                    codOP = _operatore.Codice;
                                    desOP = _operatore.Descrizione;
                                }
                                // The header takes every numbering field at 1, matching the
                                // starting value of numeroprogressivo. All other values except the
                                // operator and time are fixed literals.
                                fileSct.Add(new HeaderSct
                                    {
                                        Cassa = "1",
                                        CodiceOperatore = codOP,
                                        DescrizioneOperatore = desOP,
                                        DataOraVendita = DateTime.Now,
                                        Negozio = "0001",
                                        MFFpu = "xxx",
                                        NumeroScontrino = 1,
                                        NumeroScontrinoProgressivo = 1,
                                        ProgressivoNelloScontrino = 1,
                                        TipologiaTransazione = TipoTransazione.Finanziaria,
                                        Validita = FlagValidita.Scontrino,
                                        Visualizzato = false,
                                        Stampato = false
                                    });
                                break;
                        }
                        // Each ordered line becomes one ArticoloSct plus one VarianteArtSct per
                        // variant. The variants are added to fileSct before their article.
                        for (int i = 0; i < dati.ElencoArticoli.ListaArticoli.Count; i++)
                        {

                            Palmare.FromAndroid.Articolo art = dati.ElencoArticoli.ListaArticoli[i];
                            ArticoloSct artAppo = new ArticoloSct();
                            artAppo.CodiceProdotto = art.Codice;
                            artAppo.CodiceArticolo = art.Codice;
                            artAppo.DescrizioneArticolo = art.Alfa;
                            // int.Parse rejects a quantity containing a decimal separator. The
                            // exception aborts the whole order through the catch below.
                            artAppo.QuantitaVenduta = int.Parse(art.Qta);
                            IDMsg messaggio = IDMsg.OK;
                            Articoli dettArt = new Articoli();
                            // The database result is not tested. Only messaggio decides between a
                            // catalogue article and a free article.
                            db.LeggiArticolo(art.Codice, ref dettArt, ref messaggio);
                            // Free articles take VAT and price from the terminal in hundredths:
                            // Prezzo "250" becomes 2.50 and Iva "2200" becomes 22.00, each rounded
                            // to two decimals.
                            if (messaggio != IDMsg.OK) //può essre un articolo libero
                            {
                                //Articolo Libero!
                                artAppo.UM = "Pz";
                                artAppo.AliquotaIva = Math.Round(Convert.ToDecimal(art.Iva) / 100, 2);
                                artAppo.PrezzoLordoUnitario = Math.Round(Convert.ToDecimal(art.Prezzo) / 100, 2);
                                if (artAppo.QuantitaVenduta == 0)
                                    artAppo.QuantitaVenduta = 1;
                                // The final price is unit times quantity: 2.50 * 2 = 5.00. A zero
                                // quantity was raised to 1 just before.
                                artAppo.PrezzoFinale = artAppo.PrezzoLordoUnitario * artAppo.QuantitaVenduta;

                                DateTime orasys = DateTime.Now;
                                // The counter is incremented before it is assigned, so each new
                                // element takes the next free progressive.
                                numeroprogressivo++;
                                artAppo.ProgressivoNelloScontrino = numeroprogressivo;
                                artAppo.DataOraVendita = orasys;
                                artAppo.Validita = FlagValidita.Scontrino;
                                // Free articles never unload stock and carry no department.
                                artAppo.ScaricoMagazino = false;
                                artAppo.CodiceReparto = string.Empty;
                                artAppo.DescrizioneReparto = string.Empty;
                            }
                            else
                            {
                                //Articolo Normale:
                                artAppo.UM = dettArt.UnitaMisura;
                                // For catalogue articles the VAT rate and its description come
                                // from the article's department.
                                artAppo.AliquotaIva = (decimal)dettArt.Reparti.AliquoteIva.Aliquota;

                                if (messaggio == IDMsg.OK)
                                    artAppo.DescrizioneAliquota = dettArt.Reparti.AliquoteIva.Descrizione;

                                //*** qta venduta non può essere a zero
                                if (artAppo.QuantitaVenduta == 0)
                                {
                                    artAppo.QuantitaVenduta = 1;
                                }
                                else
                                {
                                    // The same implied-decimal scaling as in the stock check: Qta
                                    // "250" with two decimals gives 2.5.
                                    if (dettArt.NumeroDecimali != null && dettArt.NumeroDecimali > 0)
                                    {

                                        artAppo.QuantitaVenduta = artAppo.QuantitaVenduta / (decimal)Math.Pow(10, (int)dettArt.NumeroDecimali);
                                    }
                                }

                                // The first price marked PrezzoDiVenditaPredefinito is used. With
                                // none marked, PrezzoLordoUnitario keeps its default value.
                                foreach (PrezziDiVendita prezzo in dettArt.PrezziDiVendita)
                                {
                                    if (prezzo.PrezzoDiVenditaPredefinito)
                                    {
                                        artAppo.PrezzoLordoUnitario = prezzo.PrezzoDiVendita;
                                        break;
                                    }
                                }

                                artAppo.PrezzoFinale = artAppo.PrezzoLordoUnitario * artAppo.QuantitaVenduta;

                                DateTime orasys = DateTime.Now;
                                numeroprogressivo++;
                                artAppo.ProgressivoNelloScontrino = numeroprogressivo;
                                artAppo.DataOraVendita = orasys;
                                artAppo.Validita = FlagValidita.Scontrino;
                                // Nullable flags on the article default to false when they have no
                                // value.
                                artAppo.GestisciVarianti = dettArt.GestisciVarianti.HasValue ? (Boolean)dettArt.GestisciVarianti : false;
                                artAppo.ScaricoMagazino = dettArt.GestisciQta.HasValue ? (Boolean)dettArt.GestisciQta : false;


                                artAppo.CodiceReparto = dettArt.Reparti.CodiceReparto;
                                artAppo.DescrizioneReparto = dettArt.Reparti.DescrizioneReparto;
                            }
                            // Each variant takes its own progressive after the article's, and that
                            // number is added to the article's LinkedItem list. Its price delta is
                            // cents / 100 times quantity: Prezzo "50" with quantity 2 adds 1.00 to
                            // the article's final price.
                            for (int j = 0; j < art.varianti.ListaVarianti.Count; j++)
                            {
                                VarianteArtSct varAppo = new VarianteArtSct();

                                DateTime orasys = DateTime.Now;
                                numeroprogressivo++;
                                varAppo.ProgressivoNelloScontrino = numeroprogressivo;
                                varAppo.DataOraVendita = orasys;
                                varAppo.Validita = FlagValidita.Scontrino;
                                varAppo.CodiceVariante = art.varianti.ListaVarianti[j].Codice;
                                varAppo.DescrizioneVariante = art.varianti.ListaVarianti[j].AlfaVariante;
                                varAppo.ModificatorePrezzo = Math.Round((Convert.ToDecimal(art.varianti.ListaVarianti[j].Prezzo) / 100), 2) * artAppo.QuantitaVenduta;
                                artAppo.LinkedItem.Add(numeroprogressivo);
                                artAppo.PrezzoFinale += varAppo.ModificatorePrezzo;
                                // A single "*" is prefixed to the article description once any
                                // variant changes the price. The StartsWith test keeps further
                                // variants from adding another.
                                if (!artAppo.DescrizioneArticolo.StartsWith("*") && varAppo.ModificatorePrezzo != 0)
                                {
                                    artAppo.DescrizioneArticolo = "*" + artAppo.DescrizioneArticolo;
                                }
                                fileSct.Add(varAppo);

                            }
                            fileSct.Add(artAppo);
                        }


                        // When covers are sent, every article of type Coperto becomes a line with
                        // the cover count as quantity: four covers at 2.00 give 8.00. If the
                        // article list cannot be read, no cover line is added and the order is
                        // still saved.
                        int numeroCoperti = Convert.ToInt32(dati.info.coperti);
                        if (numeroCoperti > 0)
                        {
                            IDMsg idMsg = IDMsg.OK;
                            List<Articoli> artAppoList = new List<Articoli>();
                            db.ListaArticoli(ref artAppoList, ref idMsg);
                            if (idMsg == IDMsg.OK)
                            {
                                var clist = artAppoList.Where(item => item.Tipologia == (int)TipologieItems.Coperto);
                                foreach (Articoli dettArtCoperto in clist)
                                {

                                    ArticoloSct artAppo = new ArticoloSct();
                                    artAppo.CodiceProdotto = dettArtCoperto.CodiceArticolo;
                                    artAppo.CodiceArticolo = dettArtCoperto.CodiceArticolo;
                                    artAppo.DescrizioneArticolo = dettArtCoperto.AlfaArticolo;
                                    artAppo.QuantitaVenduta = numeroCoperti;

                                    artAppo.UM = dettArtCoperto.UnitaMisura;
                                    // The cover's VAT rate is taken from the department's
                                    // AliquotaIva value, while its description comes from
                                    // AliquoteIva.
                                    artAppo.AliquotaIva = Convert.ToDecimal(dettArtCoperto.Reparti.AliquotaIva);


                                    artAppo.DescrizioneAliquota = dettArtCoperto.Reparti.AliquoteIva.Descrizione;

                                    foreach (PrezziDiVendita prezzo in dettArtCoperto.PrezziDiVendita)
                                    {
                                        if (prezzo.PrezzoDiVenditaPredefinito)
                                        {
                                            artAppo.PrezzoLordoUnitario = prezzo.PrezzoDiVendita;
                                            break;
                                        }
                                    }

                                    artAppo.PrezzoFinale = artAppo.PrezzoLordoUnitario * artAppo.QuantitaVenduta;

                                    DateTime orasys = DateTime.Now;
                                    numeroprogressivo++;
                                    artAppo.ProgressivoNelloScontrino = numeroprogressivo;
                                    artAppo.DataOraVendita = orasys;
                                    artAppo.Validita = FlagValidita.Scontrino;

                                    // Cover lines never unload stock.
                                    artAppo.ScaricoMagazino = false;


                                    artAppo.CodiceReparto = dettArtCoperto.Reparti.CodiceReparto;
                                    artAppo.DescrizioneReparto = dettArtCoperto.Reparti.DescrizioneReparto;

                                    artAppo.PrezzoFinale = artAppo.PrezzoLordoUnitario * artAppo.QuantitaVenduta;


                                    fileSct.Add(artAppo);

                                }
                            }
                        }
                        //cancello il file prelevato
                        if (File.Exists(elementiGestioneTavoli.FileTavoloPreConto(numSala, numTavolo)))
                            File.Delete(elementiGestioneTavoli.FileTavoloPreConto(numSala, numTavolo));
                        // The new lines are appended after any items already loaded from the
                        // occupied or preconto file.
                        scAppo.AddItems(fileSct.ToArray(), false);

                        // The receipt is suspended with a "SALA: n TAVOLO:m" label, the register
                        // number from _Rete and the operator code.
                        scAppo.SospendiSct(String.Format("SALA: {0} TAVOLO:{1}",
                            numSala.ToString(),
                            numTavolo.ToString()),
                            CommonElements.numCassa(_Rete).ToString (),
                            _operatore.Codice );

                        // Whatever the starting state, the result always lands in the occupied
                        // file for the main table.
                        scAppo.ScriviFileScontrin(elementiGestioneTavoli.FileTavoloOccupato(numSala,
                        numTavolo));
                        // The receipt's articles are then reserved in the warehouse for this
                        // table.
                        vrdbInterface.appoWorkDB.PrenotaArtMagazzinoTavoli(numSala,
                                                numTavolo,
                                                scAppo.Articoli);

                    }

                }
            }
            catch (Exception err)
            {
                // Any failure after the mutex was taken, including parse and IO errors, returns -1
                // with only the exception message.
                esito = -1;
                errMsg = err.Message;

            }
            finally
            {
                // The release sits in finally, so the mutex is freed on success, on failure and on
                // exceptions.
                _sincRicezioneComande.ReleaseMutex();
            }

            return esito;
        }

        /// <summary>
        /// Registers a new handheld and returns 0 or -1 with errMsg. It refuses an id that is
        /// already stored or that cannot be read. It then requires an active restaurant licence and
        /// fewer counted terminals than the licence allows. Any failure is logged in the finally
        /// block.
        /// </summary>
        private Int32 RegistraPalmare(String idPalmare, out String errMsg)
        {
            Int32 esito = 0;
            errMsg = String.Empty;
            try
            {
                IDMsg msg = IDMsg.OK;
                Palmari pAppo = new Palmari();
                InterfacciaDB.RisultatiDB ris = _db.LeggiPalmare(idPalmare, ref pAppo, ref msg);
                // Only a "not found" outcome lets registration proceed. Other database errors and
                // an OK read of an existing handheld both end with ErroreTerminaleNonRegistrato.
                if (ris == InterfacciaDB.RisultatiDB.Errore && msg != IDMsg.PalmareNonTrovato)
                {
                    esito = -1;

                    errMsg = _messaggi.Messaggio(IDMsg.ErroreTerminaleNonRegistrato);
                }
                else if (msg == IDMsg.OK)
                {
                    esito = -1;

                    errMsg = _messaggi.Messaggio(IDMsg.ErroreTerminaleNonRegistrato);
                }

                if (esito == 0)
                {

                    int numTrm = 0;
                    int numCasse = 0;
                    // A negative count means the count failed. errMsg is passed by ref, so
                    // ContatoreSlave can supply the failure text.
                    int app = _db.ContatoreSlave(ref numTrm, ref numCasse, ref errMsg);

                    if (app < 0)
                        esito = -1;
                    else
                    {
                        
                        if (!licenza.LicenzaRistoAttiva)
                        {
                            esito = - 1;
                            errMsg = "LICENZA RISTORANTE NON ATTIVA";
                        }
                        else
                        if (licenza.NumeroTerminaliAutorizzati <= app)
                        {
                            esito = -1;
                            errMsg = _messaggi.Messaggio(IDMsg.LicenzaRistoranteInsufficienteTerminali);
                        }
                        else
                        {
                            // The handheld is stored only after all checks pass. An Errore result
                            // leaves the message set by MemorizzaPalmare.
                            ris = _db.MemorizzaPalmare(idPalmare, ref errMsg);
                            if (ris == InterfacciaDB.RisultatiDB.Errore)
                            {
                                esito = -1;
                            }
                        }
                    }
                }



            }
            catch (Exception err)
            {
                esito = -1;
                errMsg = err.Message;
            }
            finally
            {
                // Failures are logged here, so every return path, including exceptions, writes
                // errMsg to the error log.
                if (esito != 0)
                    CommonElements.LogErrori(errMsg);
            }


            return esito;
        }


        /// <summary>
        /// Registers a slave register identified by dati.SN, with the same duplicate, licence and
        /// terminal-count checks as RegistraPalmare. On success it assigns the first free register
        /// number and writes it back into dati.LastECRNumber, which is why dati is passed by ref.
        /// </summary>
        private Int32 RegistraCassaSlave(ref cfgSlave dati, out String errMsg)
        {
            Int32 esito = 0;
            errMsg = String.Empty;
            try
            {
                IDMsg msg = IDMsg.OK;
                Casse_SLAVE ss = new Casse_SLAVE();

                InterfacciaDB.RisultatiDB ris = _db.LeggiCassaSlave(dati.SN, ref ss, ref msg);
                // A database error other than SLAVE_NON_REGISTRATA is reported with its own
                // message. An OK read means the serial number is already registered.
                if (ris == InterfacciaDB.RisultatiDB.Errore && msg != IDMsg.SLAVE_NON_REGISTRATA)
                {
                    esito = -1;
                    errMsg = _messaggi.Messaggio(msg);
                }
                else if (msg == IDMsg.OK)
                {
                    esito = -1;
                    errMsg = _messaggi.Messaggio(IDMsg.SLAVE_REGISTRATA);
                }

                if (esito == 0)
                {
                    int numTrm = 0;
                    int numCasse = 0;
                    // The same ContatoreSlave count and the same NumeroTerminaliAutorizzati limit
                    // as in RegistraPalmare decide whether another device may be added.
                    int app = _db.ContatoreSlave(ref numTrm, ref numCasse, ref errMsg);

                    if (app < 0)
                        esito = -1;
                    else
                    {
                        if (!licenza.LicenzaRistoAttiva)
                        {
                            esito = -1;
                            errMsg = "LICENZA RISTORANTE NON ATTIVA";
                        }
                        else
                        if (licenza.NumeroTerminaliAutorizzati <= app)
                        {
                            esito = -1;
                            errMsg = _messaggi.Messaggio(IDMsg.LicenzaRistoranteInsufficienteTerminali);
                        }
                        else
                        {
                            ss.DataOraRegistrazione = DateTime.Now;
                            ss.DataOraUltimaModifica = DateTime.Now;
                            int ECRNumber = 0;
                            // The register receives the first free number found in the database.
                            // Both timestamps get the registration time.
                            _db.CercaPrimoNumeroCassaLibero(ref ECRNumber, ref msg);
                            ss.ECRNumber = ECRNumber;
                            ss.HostName = dati.HostName;
                            ss.SN = dati.SN;
                            ss.PreferredIPForDataRecive = dati.PreferredIPForDataRecive;
                            ss.IpServer = dati.IPServer;
                            // If the save reports Errore, esito becomes -1 and LastECRNumber is
                            // not updated.
                            ris = _db.MemorizzaCassa_SLAVE(ss, true, ref errMsg);
                            if (ris == InterfacciaDB.RisultatiDB.Errore)
                            {
                                esito = -1;
                            }
                            else
                            {
                                // LastECRNumber reaches the caller through the ref parameter only
                                // when the save succeeded.
                                dati.LastECRNumber = ss.ECRNumber ;
                            }

                        }
                    }
                }

            }
            catch (Exception err)
            {
                esito = -1;
                errMsg = err.Message;
            }
            finally
            {
                // As in RegistraPalmare, every failure, including exceptions, is logged from
                // finally.
                if (esito != 0)
                    CommonElements.LogErrori(errMsg);
            }


            return esito;
        }
    }
}
