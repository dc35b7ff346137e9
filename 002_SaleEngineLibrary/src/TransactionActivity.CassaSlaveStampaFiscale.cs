/*
 * Merges table orders that a slave till receives into the stored order file for each table. It
 * also moves a table's order to another table, and appends sales received from the master to the
 * sales files kept per day and per till. The rest keys in a split-bill divisor and drives the
 * fiscal printer driver over the current receipt's items, for sales, invoices, credit notes, cash
 * withdrawals and deposits. The table methods take and release the same mutex,
 * _sincRicezioneComande, so they do not touch the table files at the same time. The printing loops
 * mark each item Stampato once the driver accepts it, so a run repeated after an error starts from
 * the first item not yet accepted.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using StruttureDati;
using vrdbInterface;
using VisualRetail.DriverPeriferiche;
using FPU = VisualRetail.DriverPeriferiche.FPU;
using System.Windows.Forms;
using System.IO.Ports;
using System.Collections;
using System.Xml.Serialization;
using System.Data;

namespace SaleEngineLibrary
{
    public partial class TransactionActivity
    {
        /// <summary>
        /// Returns 0 on success, or -1 with errMsg holding the reason. Each received item is
        /// appended after the items already stored for the table, then the table is saved as
        /// occupied and its articles are reserved in stock.
        /// </summary>
        private int SalvaComandaCassaSLAVE(Scontrino datiricevuti, out string errMsg)
        {
            int retVal = 0;
            errMsg = string.Empty;
            try
            {
                // Held until the finally block, so this method and MigrazioneTavolo never read or
                // write the table files at the same time.
                _sincRicezioneComande.WaitOne();
                bool IsAggiuntaArticoli = false;
                // Room and table come from the last suspension item's Motivazione. Without such an
                // item both strings stay empty and are then checked as they are.
                IEnumerable<ItemSct> sospensioni = datiricevuti.ElementiScontrino.Where<ItemSct>(s => s.GetType() == typeof(SospensioneSct));
                String stringaSala = String.Empty;
                String stringaTavolo = String.Empty;
                if (sospensioni.Count<ItemSct>() > 0)
                {
                    // Example: "SALA: 2 TAVOLO: 14" splits into "SALA: 2 " and " 14", which gives
                    // room "2" and table "14". A text without "TAVOLO:" gives a single element, so
                    // motivazione[1] throws and the catch below returns -1 with the exception
                    // message.
                    List<String> motivazione = new List<string>(((SospensioneSct)sospensioni.Last()).Motivazione.Split(new string[] { "TAVOLO:" }, StringSplitOptions.None));
                    stringaSala = motivazione[0].Replace("SALA:", string.Empty).Trim();
                    stringaTavolo = motivazione[1].Replace("TAVOLO:", string.Empty).Trim();
                }

                // Both checks run before returning, so errMsg can list both problems, one per
                // line.
                if (!CommonElements.isNumeric(stringaSala))
                {
                    retVal = -1;
                    errMsg += "SALA NON VALIDA\r\n";
                }
                if(!CommonElements.isNumeric(stringaTavolo))
                {
                    retVal = -1;
                    errMsg += "TAVOLO NON VALIDA\r\n";
                }
                if (retVal == 0)
                {
                    Scontrino ScontrinoDaElavorare = new Scontrino();
                    int Sala = Convert.ToInt32(stringaSala);
                    // The table number is replaced by the one GetNumTavoloPrincipale returns for
                    // it, and the file names and the stock reservation below use that number. The
                    // state switch still uses the table number as received.
                    int Tavolo = appoWorkDB.GetNumTavoloPrincipale(Sala, Convert.ToInt32(stringaTavolo));
                    int tavoloPrincipale = Tavolo;

                    String mssDiag = string.Empty;
                    List<ItemSct> ElmenenstiTavolo = new List<ItemSct>();
                    string fileNamePre = string.Empty;
                    int ProgSct = 1;
                    if (retVal == 0)
                    {
                        // The table's state decides where the order starts from. An occupied or
                        // pre-bill table reloads its stored receipt, while a free table starts
                        // from an empty Scontrino.
                        switch (elementiGestioneTavoli.stato(Convert.ToInt32(stringaSala), Convert.ToInt32(stringaTavolo)))
                        {
                            case SituazioneTavolo.OCCUPATO:
                                fileNamePre = elementiGestioneTavoli.FileTavoloOccupato(Sala, Tavolo);
                                // A stored order that cannot be read is not overwritten: the catch
                                // below returns the error to the sender.
                                if (Scontrino.LeggiFileScontrin(fileNamePre, ref ScontrinoDaElavorare, ref mssDiag) != 0)
                                    throw new IOException(mssDiag);
                                // The new items are numbered after the highest progressive already
                                // in the stored receipt. For example, stored items numbered up to
                                // 7 give ProgSct = 8.
                                ProgSct = ScontrinoDaElavorare.ProgressivoSCTAttuale + 1;    //aggiorno il progressivo degli elementi
                                break;
                            case SituazioneTavolo.PRECONTO:
                                fileNamePre = elementiGestioneTavoli.FileTavoloPreConto(Sala, Tavolo);
                                if (Scontrino.LeggiFileScontrin(fileNamePre, ref ScontrinoDaElavorare, ref mssDiag) != 0)
                                    throw new IOException(mssDiag);
                                ProgSct = ScontrinoDaElavorare.ProgressivoSCTAttuale + 1;    //aggiorno il progressivo degli elementi
                                break;
                            // A free table, or any state not listed, starts a new order.
                            // IsAggiuntaArticoli is set only on this path and is passed to
                            // RiordinaProgressivi.
                            case SituazioneTavolo.LIBERO:
                            default:
                                IsAggiuntaArticoli = true;
                                IEnumerable<ItemSct> hd = datiricevuti.ElementiScontrino.Where<ItemSct>(h => h.GetType() == typeof(HeaderSct));

                                // The incoming order carries no header, so one is built here.
                                // Operator code and description are filled only when an operator
                                // is active in the transaction; otherwise they stay empty.
                                if (hd.Count<ItemSct>() == 0)
                                {
                                    string opCode = string.Empty;
                                    string opDesc = string.Empty;
                                    if (_operatore.AttivoInTransazione)
                                    {
                                        opCode = _operatore.Codice;
                                        opDesc = _operatore.Descrizione;
                                    }
                                    ElmenenstiTavolo.Add(new HeaderSct
                                    {
                                        Cassa = "1",
                                        CodiceOperatore = opCode,
                                        DescrizioneOperatore = opDesc,
                                        DataOraVendita = DateTime.Now,
                                        Negozio = "0001",
                                        MFFpu = "xxx",
                                        NumeroScontrino = 1,
                                        NumeroScontrinoProgressivo = 1,
                                        ProgressivoNelloScontrino = 1,
                                        TipologiaTransazione = TipoTransazione.FISCALE,
                                        Validita = FlagValidita.VALIDO,
                                        Visualizzato = false,
                                        Stampato = false
                                    });
                                    // The built header holds progressive 1, so the received items
                                    // are numbered from 2.
                                    ProgSct = 2;
                                }
                                else
                                {
                                    ProgSct = 1;
                                }
                                break;
                        }
                        // Renumbers the received items from the ProgSct chosen above, before they
                        // are appended, so their progressives follow the existing ones.
                        datiricevuti.RiordinaProgressivi(ProgSct, IsAggiuntaArticoli);
                        for (int i = 0; i < datiricevuti.ElementiScontrino.Count<ItemSct>(); i++)
                        {
                            ElmenenstiTavolo.Add(datiricevuti.ElementiScontrino[i]);
                        }

                        // Any pre-bill file of the table is removed, and the merged order is
                        // written below as the occupied file. A table in pre-bill that receives
                        // new items therefore goes back to occupied.
                        if (File.Exists(elementiGestioneTavoli.FileTavoloPreConto(Sala, tavoloPrincipale)))
                            File.Delete(elementiGestioneTavoli.FileTavoloPreConto(Sala, tavoloPrincipale));

                        // Existing items, then a built header if there is one, then the received
                        // items, are added in that order.
                        ScontrinoDaElavorare.AddItems(ElmenenstiTavolo.ToArray<ItemSct>(), false);
                        ScontrinoDaElavorare.ProcessaLogCorrezioni();

                        // Written under the number from GetNumTavoloPrincipale, which is also the
                        // name the OCCUPATO and PRECONTO cases read from.
                        ScontrinoDaElavorare.ScriviFileScontrin(elementiGestioneTavoli.FileTavoloOccupato(Sala, tavoloPrincipale));
                        // Stock is reserved from all the articles of the merged receipt, old and
                        // new.
                        appoWorkDB.PrenotaArtMagazzinoTavoli(Sala, tavoloPrincipale, ScontrinoDaElavorare.Articoli);
                    }
                }
            }
            catch (Exception e)
            {
                // Any exception, including a failed read of the stored order, gives -1 and only
                // the exception message.
                retVal = -1;
                errMsg = e.Message;
            }
            finally
            {
                // Released on every path, including errors, so the next call to
                // SalvaComandaCassaSLAVE or MigrazioneTavolo can go ahead.
                _sincRicezioneComande.ReleaseMutex();
            }
            return retVal;
        }

        /// <summary>
        /// Moves a table's stored order to another table. Returns 0, or -1 with errMsg when the
        /// destination is busy or a file operation throws.
        /// </summary>
        public int MigrazioneTavolo(Tavolo source, Tavolo dest, out string errMsg)
        {
            int retVal = 0;
            errMsg = string.Empty;
            try
            {
                _sincRicezioneComande.WaitOne();
                // Only a free destination is accepted. Merging two busy tables is left to a
                // separate function, as the message says.
                if (StruttureDati.elementiGestioneTavoli.stato(dest.Sala,dest.Numero) != SituazioneTavolo.LIBERO)
                {
                    retVal = -1;
                    errMsg = "Il tavolo di destinazione è occupato.\r\nPer unire i tavoli utilizzare l'apposita funzione";
                }
                else
                {
                    string sorgente = StruttureDati.elementiGestioneTavoli.NomeFileSemaforo(source.Sala, source.Numero);
                    // The source's state decides the destination's file: a source in pre-bill
                    // becomes a pre-bill file on the destination, and any other state becomes an
                    // occupied file.
                    string destinazione = (StruttureDati.elementiGestioneTavoli.stato(source.Sala, source.Numero) == SituazioneTavolo.PRECONTO) ? 
                        StruttureDati.elementiGestioneTavoli.FileTavoloPreConto(dest.Sala, dest.Numero) : StruttureDati.elementiGestioneTavoli.FileTavoloOccupato(dest.Sala, dest.Numero);
                    // Copy with overwrite, then delete. If the copy throws, the source file is
                    // left where it was.
                    File.Copy(sorgente, destinazione, true);
                    File.Delete(sorgente);
                }
            }
            catch (Exception e)
            {
                retVal = -1;
                // Unlike SalvaComandaCassaSLAVE, errMsg here gets the full exception text, not
                // just the message.
                errMsg = e.ToString();
            }
            finally
            {
                _sincRicezioneComande.ReleaseMutex();
            }
            return retVal;
        }

        /// <summary>
        /// Funzione che tratta le vendite ricevute dal modulo MASTER
        /// raggruppa gli scontrini per data di vendita;
        /// per ogni data
        /// {
        ///     raggruppa gli scontrini per cassa;
        ///     per ogni cassa
        ///     {
        ///         carica il file di vendite nella cartella di registrazione delle vendite;
        ///         scarica le giacenze di ogni scontrino e lo aggiunge al file;
        ///     }
        /// }
        /// </summary>
        private int SalvaVenditeSLAVE(List<Scontrino> datiricevuti, out string errMsg)
        {
            int retVal = 0;
            errMsg = string.Empty;
            try
            {
                // The grouping key is the sale date written as six digits, day, month and year.
                // All receipts of one day go to the same file whatever their time.
                var byDate = from sct in datiricevuti
                             group sct by sct.Header.DataOraVendita.ToString("ddMMyy") into g
                             select new { DataVendita = g.Key, Scontrini = g.ToList<Scontrino>() };
                foreach (var sctDate in byDate)
                {
                    // The file name is "SC", then those six digits, then ".xml". The same name is
                    // used in every till's folder.
                    string nomeFileVendite = @"SC" + sctDate.DataVendita + ".xml";
                    var byCassa = from sct in sctDate.Scontrini
                                  group sct by sct.Header.Cassa into g
                                  select new { Cassa = g.Key, SctByCassa = g.ToList<Scontrino>() };
                    foreach (var sctCassa in byCassa)
                    {
                        DataCollection dt = new DataCollection();

                        // Each till gets its own folder, Vendite\CASSA_ followed by the Cassa
                        // value of the header, under the application's base directory.
                        string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"Vendite", "CASSA_" + sctCassa.Cassa);
                        if (!Directory.Exists(path))
                            Directory.CreateDirectory(path);

                        // A file that fails to load stops here with its error, so it is never
                        // saved back holding only the new sales.
                        retVal = dt.Carica(Path.Combine(path, nomeFileVendite), ref errMsg);
                        if (retVal != 0)
                            return retVal;

                        int newest = 0;
                        // Receipts are appended in ascending NumeroScontrinoProgressivo order,
                        // whatever order they arrived in.
                        foreach (Scontrino sct in from p in sctCassa.SctByCassa
                                                  orderby p.Header.NumeroScontrinoProgressivo
                                                  select p)
                        {
                            // Stock is discharged for each receipt before it is added to the file.
                            // A throw here stops every remaining group, and the file of the
                            // current group is not saved.
                            ScaricaMagazzino(sct);

                            dt.ElencoScontrini.Add(sct);
                            newest++;
                        }
                        if (newest > 0)
                        {
                            dt.Salva(Path.Combine(path, nomeFileVendite));
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Day and till groups saved before an error stay saved, because each group writes
                // its own file. The full exception is also logged.
                retVal = -1;
                errMsg = e.Message;
                CommonElements.LogErrori(e.ToString());
            }
            return retVal;
        }

        private void ContoAllaRomana()
        {
            try
            {
                string idRomana;
                // An empty idRomana means no number was keyed, and nothing happens.
                ElaboraSequenzaNumerica(out idRomana);
                if (idRomana != String.Empty)
                {
                    // The receipt decides whether a split-bill item is allowed. If not, an error
                    // is shown and nothing is added.
                    if (!_IA.Scontrino.CanAddContoAllaRomana)
                        VisualizzaErrore(IDMsg.OperazioneNonConsentita, true);
                    else
                    {
                        ContoAllaRomana eRomana = new ContoAllaRomana();
                        // The split-bill item takes the next progressive after the receipt's
                        // current highest one.
                        int progItem = _IA.Scontrino.ProgressivoSCTAttuale;
                        progItem++;
                        eRomana.ProgressivoNelloScontrino = progItem;
                        // The divisor comes from the numeric sequence typed by the operator. A
                        // zero value is refused, since the split-bill division could not print.
                        eRomana.Divisore = Convert.ToInt32(idRomana);
                        if (eRomana.Divisore == 0)
                        {
                            VisualizzaErrore(IDMsg.Formato_dati_errato, true);
                            return;
                        }
                        _IA.Scontrino.AddItemSct(eRomana);
                        VisualizzaOutput();
                    }
                }
            }
            catch (Exception e)
            {
                CommonElements.LogErrori(e.ToString());
                VisualizzaErrore(IDMsg.ErroreGenerico, true);
            }
        }
        /// <summary>
        /// Converts the receipt's payment type into the printer driver's payment type. Cheque and
        /// bill of exchange both print as ASSEGNO, cash prints as CONTANTI, and every other type,
        /// known or not, prints as BUONO.
        /// </summary>
        private FPU.TipoPagamento paytype(TipologiaPagamento tipo)
        {
            FPU.TipoPagamento _paytype = FPU.TipoPagamento.BUONO;
            switch (tipo)
            {
                case TipologiaPagamento.ASSEGNO:
                case TipologiaPagamento.TRATTA:
                    _paytype = FPU.TipoPagamento.ASSEGNO;
                    break;
                case TipologiaPagamento.CONTANTI:
                    _paytype = FPU.TipoPagamento.CONTANTI;
                    break;
                case TipologiaPagamento.BUONO:
                case TipologiaPagamento.CARTADICREDITO:
                case TipologiaPagamento.CARTEBUONOPASTO:
                case TipologiaPagamento.TITOLIPAYBOX:
                case TipologiaPagamento.VOUCHER:
                default:
                    _paytype = FPU.TipoPagamento.BUONO;
                    break;
            }
            return _paytype;
        }
        /// <summary>
        /// True while the fiscal receipt is in any state except cancelled, closed or displayed.
        /// </summary>
        private Boolean ScontrinoAperto()
        {
            bool retVal = false;
            if (_IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.SCONTRINO_ANNULLATO
                && _IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.SCONTRINO_CHIUSO
                && _IA.Scontrino.StatoScontrinoFiscale != StatiScontrino.SCONTRINO_VISUALIZZATO)
                retVal = true;

            return retVal;
        }
        /// <summary>
        /// Returns the last fiscal client of the receipt that CanFattura. With none, dati is a new
        /// ClienteSct; callers check its CanFattura. An exception gives 701 and the full exception
        /// text.
        /// </summary>
        private int PreparaClienteFattura(out ClienteSct dati, out string msgErr)
        {
            int retVal = 0;
            msgErr = string.Empty;
            dati = new ClienteSct();
            try
            {
                // Each matching client overwrites dati, so the last one in the list wins.
                foreach (ClienteSct client in _IA.Scontrino.ClientiFiscali.Where<ClienteSct>(c => c.CanFattura))
                    dati = client;
            }
            catch (Exception e)
            {
                retVal = 701;
                msgErr = e.ToString();
            }
            return retVal;
        }
        /// <summary>
        /// Decides whether the receipt may go to the printer. It returns false only when a trailer
        /// exists, its total is zero, the driver cannot sell zero-value items, and no valid article
        /// has a non-zero final price. A missing trailer always gives true.
        /// </summary>
        private bool StampaScontrino()
        {
            bool RetVal = true;
            // Starts true, so a receipt with no valid articles counts as all free of charge.
            bool OmaggioPresente = true;
            foreach (ArticoloSct art in _IA.Scontrino.Articoli)
            {
                if (art.Validita == FlagValidita.VALIDO && art.PrezzoFinale != 0)
                {
                    OmaggioPresente = false;
                    break;
                }
            }

            if (_IA.Scontrino.Trailer != null)
            {
                if (_IA.Scontrino.Trailer.TotaleTransazione == 0 && !_sf.Output.driverFPU.CanSaleZeroPluValue)
                {
                    if (OmaggioPresente)
                        RetVal = false;
                }
            }
            return RetVal;
        }


        /// <summary>
        /// Sends the current receipt to the fiscal printer item by item, in list order. It stops at
        /// the first error the driver returns and shows that code as an IDMsg. _InStampa stays true
        /// after a printer reset that still fails, or after a driver error; it is cleared only when
        /// every item has been sent.
        /// </summary>
        private void StampaScontrinoFiscale()
        {
            int result = 0;
            string errMsg = string.Empty;
            _InStampa = true;
            StringBuilder _Descrizione = new StringBuilder(string.Empty,40);
            // A receipt that cannot be printed, such as a zero total made only of free items on a
            // driver without zero-value sales, is saved without touching the printer.
            if (!StampaScontrino())
            {
                SalvaDATACollection();
                _InStampa = false;
                return;
            }
            // initFP may clear _FpuNeedReset. If the flag is still set after it, no item is sent.
            if (_FpuNeedReset)
                initFP();

            if (!_FpuNeedReset)
            {
                for (int index = 0; index < _IA.Scontrino.ElementiScontrino.Count; index++)
                {
                    _Descrizione.Clear();
                    ItemSct item = _IA.Scontrino.ElementiScontrino[index];
                    // Reference items are skipped before the Stampato step, so they are never
                    // marked as printed.
                    if (item.GetType() == typeof(RiferimentoASct))
                        continue;
                    // Invalid items and items already printed fall through to the Stampato step
                    // with result 0, so they are marked printed without going to the printer.
                    if (item.Validita == FlagValidita.VALIDO)
                    {
                        if (result == 0)
                        {
                            if (!item.Stampato)
                            {
                                // Dispatches on the item's type name, so a subclass with a
                                // different Tipo string matches no case and is only marked
                                // printed.
                                switch (item.Tipo)
                                {
                                    case "HeaderSct":
                                        List<string> noteSct = new List<string>();
                                        // The header lines are built from the receipt's notes,
                                        // then the split-bill line, then, for a fiscal receipt,
                                        // the Motivazione of the last recall item.
                                        if (_IA.Scontrino.NoteSct != null)
                                        {
                                            noteSct.AddRange(_IA.Scontrino.NoteSct.Testo);
                                        }

                                        if (_IA.Scontrino.DivisioneAllaRomana != null)
                                        {
                                            // Integer split rounded to 2 decimals: a total of
                                            // 100.00 over 3 gives 33.33 per share, and the three
                                            // shares add up to 99.99. The line only informs the
                                            // customer and does not alter the amounts sent to the
                                            // printer. A Divisore of zero, refused when keyed,
                                            // would throw DivideByZeroException here.
                                            decimal importoDiviso = Math.Round(_IA.Scontrino.Trailer.TotaleTransazione / _IA.Scontrino.DivisioneAllaRomana.Divisore, 2);
                                            string riga = "DIVISIONE CONTO: " + _IA.Scontrino.DivisioneAllaRomana.Divisore.ToString() + " x " + importoDiviso.ToString("#.00");
                                            // When the split line is wider than the non-fiscal
                                            // column count, it is printed as two lines: the label
                                            // on the first, divisor and share on the second.
                                            if (riga.Length <= _sf.Output.driverFPU.ColonneFPUSctNonFiscale)
                                                noteSct.Add(riga);
                                            else
                                            {
                                                noteSct.Add("DIVISIONE CONTO: ");
                                                noteSct.Add(_IA.Scontrino.DivisioneAllaRomana.Divisore.ToString() + " x " + importoDiviso.ToString("#.00"));
                                            }
                                        }
                                        if (((HeaderSct)item).TipologiaTransazione == TipoTransazione.FISCALE)
                                        {
                                            IEnumerable<ItemSct> richiami = _IA.Scontrino.ElementiScontrino.Where<ItemSct>(r => r.GetType() == typeof(RichiamoSct));
                                            if (richiami.Count<ItemSct>() > 0)
                                            {
                                                noteSct.Add(((RichiamoSct)richiami.Last()).Motivazione);
                                            }
                                        }
                                        // An invoice without a client that can be invoiced, or
                                        // whose client lookup failed, is turned into a fiscal
                                        // receipt. The FISCALE check further down then opens a
                                        // normal sale receipt.
                                        if (((HeaderSct)item).TipologiaTransazione == TipoTransazione.FATTURA || ((HeaderSct)item).TipologiaTransazione == TipoTransazione.RIMBORSOFATTURA)
                                        {
                                            ClienteSct cliente = new ClienteSct();
                                            int iRetPrep = PreparaClienteFattura(out cliente, out errMsg);
                                            if (iRetPrep != 0 || !cliente.CanFattura)
                                            {
                                                /// si è verificato un errore, vendo come fiscale
                                                ((HeaderSct)item).TipologiaTransazione = TipoTransazione.FISCALE;
                                                CommonElements.LogErrori(errMsg);
                                            }
                                            else
                                            {
                                                // A fully VAT-exempt invoice opens nothing here and
                                                // result stays 0. Exempt articles are skipped in the
                                                // article case and printed after closing.
                                                if (!_IA.Scontrino.CompletamenteIVAEsente)
                                                {
                                                    result = _sf.Output.driverFPU.InizioFattura(noteSct.ToArray(), cliente.PartitaIVA, cliente.CodiceFiscale, cliente.RagSoc, cliente.Indirizzo, cliente.CAP, cliente.Citta, cliente.Provincia, cliente.Nazionalita, ref errMsg);
                                                }
                                            }
                                        }
                                        if (((HeaderSct)item).TipologiaTransazione == TipoTransazione.NOTADICREDITO)
                                        {
                                            result = _sf.Output.driverFPU.InizioNotaDiCredito(ref errMsg);
                                        }

                                        if (((HeaderSct)item).TipologiaTransazione == TipoTransazione.FISCALE)
                                        {
                                            result = _sf.Output.driverFPU.InizioVendita(noteSct.ToArray(), ref errMsg);  //apre sempre lo scontrino fiscale
                                        }
                                        // This break leaves the switch, not the loop. The check
                                        // after the switch shows the error and stops the loop.
                                        if (result != 0)
                                            break;

                                        int numeroscontrino = 0;
                                        if (((HeaderSct)item).TipologiaTransazione == TipoTransazione.FATTURA || ((HeaderSct)item).TipologiaTransazione == TipoTransazione.RIMBORSOFATTURA)
                                            result = _sf.Output.driverFPU.NumeroUltimoScontrinoFattura(ref numeroscontrino, ref errMsg);
                                        else
                                            result = _sf.Output.driverFPU.NumeroUltimoScontrinoFiscale(ref numeroscontrino, ref errMsg);

                                        // The receipt number shown by the program is aligned with
                                        // the printer: the last number the printer reports plus
                                        // one, read from the invoice or fiscal counter to match
                                        // the document type.
                                        if (result != 0)
                                            break;

                                        ///Richiedo l'ultimo numero di scontrino utilizzato da SK per allineare il numero di scontrino di visual (salvato esternamente
                                        _IA.Scontrino.Header.NumeroScontrino = numeroscontrino + 1;
                                        break;
                                    case "ArticoloSct":
                                        ArticoloSct art = (ArticoloSct)item;
                                        // VAT-exempt articles are not sent here.
                                        // StampaArticoliInEsenzione prints them after the receipt
                                        // is closed.
                                        if (CommonElements.EsenzioneIVA(art.AliquotaIva))
                                            break;
                                        // Quantities above 1 prefix the description. For example,
                                        // quantity 2 of "ACQUA" gives "  2 x ACQUA", the number
                                        // padded to three characters.
                                        if (art.QuantitaVenduta > 1)
                                            _Descrizione.Append(art.QuantitaVenduta.ToString().PadLeft(3, ' ') + " x ");
                                        _Descrizione.Append(art.DescrizioneArticolo);
                                        // The document type is read from the receipt header. A
                                        // credit note uses the driver's credit-note item call, and
                                        // every other type uses a normal sale.
                                        switch (_IA.Scontrino.Header.TipologiaTransazione)
                                        {
                                            case TipoTransazione.NOTADICREDITO:
                                                result = _sf.Output.driverFPU.ItemNotaDiCredito(_Descrizione.ToString(), art.PrezzoFinale, art.AliquotaIva, ref errMsg);
                                                break;
                                            default:
                                                result = _sf.Output.driverFPU.Vendita(_Descrizione.ToString(), art.PrezzoFinale, art.AliquotaIva, ref errMsg);
                                                break;
                                        }
                                        // Variant descriptions are wrapped into comment lines as
                                        // wide as the fiscal receipt. After the first failure the
                                        // remaining lines are not sent, and the same code carries
                                        // on to the error check.
                                        foreach (string riga in CommonElements.RigheCommentoVariazione(_sf.Output.driverFPU.ColonneFPUSctFiscale,
                                                        CommonElements.CaricaDescrizioneVarianti(art, _IA.Scontrino, false)))
                                        {
                                            if (result == 0)
                                                result = _sf.Output.driverFPU.RigaCommento(riga, ref errMsg);
                                        }
                                        break;
                                    case "VuotoSct":
                                        VuotoSct vuoto = (VuotoSct)item;
                                        decimal aliquotaVuoto;
                                        // An empty-container item takes the VAT rate of the first
                                        // article whose LinkedItem lists its progressive. With no
                                        // such article, First throws InvalidOperationException,
                                        // and nothing in this method catches it.
                                        aliquotaVuoto = _IA.Scontrino.Articoli.Where<ArticoloSct>(a => a.LinkedItem.Contains<int>(vuoto.ProgressivoNelloScontrino)).Select<ArticoloSct, decimal>(a => a.AliquotaIva).First<decimal>();
                                        result = _sf.Output.driverFPU.Vendita(vuoto.DescrizioneVuoto, vuoto.ValoreFinale, aliquotaVuoto, ref errMsg);
                                        break;
                                    case "ResomerceSct":
                                        ResomerceSct resmerce = (ResomerceSct)item;
                                        if (resmerce.QuantitaVenduta > 1)
                                            _Descrizione.Append(resmerce.QuantitaVenduta.ToString().PadLeft(3, ' ') + " x ");
                                        _Descrizione.Append(resmerce.DescrizioneArticolo);
                                        result = _sf.Output.driverFPU.ResoMerce(_Descrizione.ToString(), resmerce.PrezzoFinale, resmerce.AliquotaIva, ref errMsg);
                                        break;
                                    case "PagamentoSct":
                                        // Invoice heading, comments and the prepaid summary run
                                        // for every unprinted payment item. The summary is printed
                                        // only if the comments succeeded.
                                        IntestazioneFattura();
                                        result = StampaCommenti();
                                        if (result == 0)
                                            StampaRiepilogoPrepagate();

                                        // When the receipt has exemptions, the payment is not sent
                                        // to the printer, and the item is still marked printed
                                        // because result is 0.
                                        if (result != 0 || _IA.Scontrino.EsenzioniPresenti)
                                            break;
                                        PagamentoSct pssct = (PagamentoSct)item;
                                        result = _sf.Output.driverFPU.Pagamento(paytype(pssct.TipoPagamento), pssct.DescrizionePagamento, pssct.AmmontarePagamento, ref errMsg);
                                        break;
                                    case "ClienteSct":
                                        ClienteSct clisct = (ClienteSct)item;
                                        // Speaking-receipt tax codes are sent only for documents
                                        // other than invoices, only for clients marked
                                        // CanScontrinoParlante and not SalvaScontrino, and only if
                                        // the receipt is not fully VAT-exempt.
                                        if (_IA.Scontrino.Header.TipologiaTransazione != TipoTransazione.FATTURA && _IA.Scontrino.Header.TipologiaTransazione != TipoTransazione.RIMBORSOFATTURA)
                                        {
                                            if (clisct.CanScontrinoParlante && !clisct.SalvaScontrino && !_IA.Scontrino.CompletamenteIVAEsente)
                                                result = _sf.Output.driverFPU.DatiScontrinoParlante(clisct.PartitaIVA, clisct.CodiceFiscale, ref errMsg);
                                        }
                                        break;
                                    case "ScontoSct":
                                        ScontoSct sconto = (ScontoSct)item;
                                        // Discounts and surcharges are sent with their total and 0
                                        // as the third argument.
                                        result = _sf.Output.driverFPU.Sconto(sconto.DescrizioneSconto, sconto.TotaleSconto, 0, ref errMsg);

                                        break;
                                    case "MaggiorazioneSct":
                                        MaggiorazioneSct magg = (MaggiorazioneSct)item;
                                        result = _sf.Output.driverFPU.Maggiorazione(magg.DescrizioneMaggiorazione, magg.TotaleMaggiorazione,0, ref errMsg);
                                        break;
                                    case "TrailerSct":

                                        // Exempt articles are printed only after the fiscal
                                        // receipt closes without error.
                                        result = _sf.Output.driverFPU.ChiusuraScontrino(ref errMsg);
                                        if (result == 0)
                                            result = StampaArticoliInEsenzione(out errMsg);
                                        // Saving, stock discharge, invoice-file removal, the
                                        // per-client copy and the change on the meal-voucher
                                        // ticket run only when closing and the exempt print both
                                        // succeeded. A failure at this point therefore leaves the
                                        // stock untouched.
                                        if (result == 0)
                                        {
                                            SalvaDATACollection();
                                            ScaricaMagazzino(_IA.Scontrino);
                                            CancellaFileFattura();
                                            SalvaScontrinoPerCliente();
                                            StampaRestoSuTicketResourant();
                                        }
                                        break;
                                }
                            }
                        }
                    }
                    // Marking each accepted item lets a later call continue from the failed item
                    // without reprinting what the printer already took.
                    if (result == 0)
                        item.Stampato = true;
                    else
                    {
                        VisualizzaErrore((IDMsg)result, true);
                        break;
                    }
                }
                // After a complete run, _InStampa is cleared and RichiamaDeltaSCT is called. After
                // an error neither happens.
                if (result == 0)
                {
                    _InStampa = false;
                    RichiamaDeltaSCT();
                }
            }
        }
        /// <summary>
        /// With the Sky driver, deposits print as a non-fiscal slip. Every other driver prints the
        /// fiscal cash-in.
        /// </summary>
        private void StampaVersamento()
        {
            if (_sf.Output.driverFPU.GetType() == typeof(VisualRetail.DriverPeriferiche.FPU.DriverFPUSky))
            {
                StampaPrelievoVersamentoNONFiscale();
                return;
            }
            StampaVersamentoFiscale();
        }
        /// <summary>
        /// Same choice for withdrawals: the Sky driver prints a non-fiscal slip, and any other
        /// driver prints the fiscal cash-out.
        /// </summary>
        private void StampaPrelievo()
        {
            if (_sf.Output.driverFPU.GetType() == typeof(VisualRetail.DriverPeriferiche.FPU.DriverFPUSky))
            {
                StampaPrelievoVersamentoNONFiscale();
                return;
            }
            StampaPrelievoFiscale();
        }

        /// <summary>
        /// Prints a cash withdrawal. Header opens the cash-out, a drawer movement prints its cause
        /// between two ruler lines, each payment becomes a withdrawal, and the trailer closes the
        /// cash-out.
        /// </summary>
        private void StampaPrelievoFiscale()
        {
            int result = 0;
            string errMsg = string.Empty;
            _InStampa = true;
            if (_FpuNeedReset)
                initFP();

            if (!_FpuNeedReset)
            {
                for (int index = 0; index < _IA.Scontrino.ElementiScontrino.Count; index++)
                {
                    ItemSct item = _IA.Scontrino.ElementiScontrino[index];
                    if (item.Validita == FlagValidita.VALIDO)
                    {
                        if (!item.Stampato)
                        {
                            // The printer status is checked before every item still to print. A
                            // non-zero status stops the run just like a failed command.
                            result = _sf.Output.driverFPU.StatusRequest(ref errMsg);
                            if (result == 0)
                            {
                                switch (item.Tipo)
                                {
                                    case "HeaderSct":
                                        result = _sf.Output.driverFPU.BeginCashOut(ref errMsg);
                                        break;
                                    case "MovimentoCassettoSct":
                                        // "-".PadLeft(n, '-') gives a ruler of n dashes, n being
                                        // the fiscal column count. For example, 32 columns give 32
                                        // dashes.
                                        MovimentoCassettoSct mcs = (MovimentoCassettoSct)item;
                                        // An error on one of the three comment lines stops the
                                        // following ones and the slip.
                                        result = _sf.Output.driverFPU.RigaCommento("-".PadLeft(_sf.Output.driverFPU.ColonneFPUSctFiscale, '-'), ref errMsg);
                                        if (result == 0)
                                            result = _sf.Output.driverFPU.RigaCommento(CommonElements.Centratura(mcs.DescrizioneCausale, _sf.Output.driverFPU.ColonneFPUSctFiscale), ref errMsg);
                                        if (result == 0)
                                            result = _sf.Output.driverFPU.RigaCommento("-".PadLeft(_sf.Output.driverFPU.ColonneFPUSctFiscale, '-'), ref errMsg);
                                        break;

                                    case "PagamentoSct":
                                        PagamentoSct ps = (PagamentoSct)item;
                                        result = _sf.Output.driverFPU.Prelievo(paytype(ps.TipoPagamento), ps.DescrizionePagamento, ps.AmmontarePagamento, ref errMsg);
                                        break;
                                    case "TrailerSct":

                                        result = _sf.Output.driverFPU.EndCashOut(ref errMsg);
                                        break;
                                }
                            }
                        }
                    }
                    // As in the sales receipt, accepted, invalid and already printed items are
                    // marked Stampato, and the first error is shown and stops the loop.
                    if (result == 0)
                        item.Stampato = true;
                    else
                    {
                        VisualizzaErrore((IDMsg)result, true);
                        break;
                    }
                }
                // After all items print, _NeedInit is set, EndCashOut is sent once more and the
                // data collection is saved.
                if (result == 0)
                {
                    _InStampa = false;
                    _NeedInit = true;
                    result=_sf.Output.driverFPU.EndCashOut(ref errMsg);
                    SalvaDATACollection();
                }
            }
        }
        /// <summary>
        /// Prints a cash deposit with the same flow as the withdrawal. Header opens the cash-in,
        /// each payment becomes a deposit, and the trailer closes it.
        /// </summary>
        private void StampaVersamentoFiscale()
        {
            int result = 0;
            string errMsg = string.Empty;
            _InStampa = true;
            if (_FpuNeedReset)
                initFP();

            if (!_FpuNeedReset)
            {
                for (int index = 0; index < _IA.Scontrino.ElementiScontrino.Count; index++)
                {
                    ItemSct item = _IA.Scontrino.ElementiScontrino[index];
                    if (item.Validita == FlagValidita.VALIDO)
                    {
                        if (!item.Stampato)
                        {
                            result = _sf.Output.driverFPU.StatusRequest(ref errMsg);
                            if (result == 0)
                            {
                                // Drawer movement items have no case here, so in a deposit they
                                // send nothing and are only marked printed.
                                switch (item.Tipo)
                                {
                                    case "HeaderSct":
                                        result = _sf.Output.driverFPU.BeginCashIN(ref errMsg);
                                        break;

                                    case "PagamentoSct":
                                        PagamentoSct ps = (PagamentoSct)item;
                                        result = _sf.Output.driverFPU.Versamento(paytype(ps.TipoPagamento), ps.DescrizionePagamento, ps.AmmontarePagamento, ref errMsg);
                                        break;
                                    case "TrailerSct":

                                        result = _sf.Output.driverFPU.EndCashIN(ref errMsg);
                                        break;
                                }
                            }
                        }
                    }
                    if (result == 0)
                        item.Stampato = true;
                    else
                    {
                        VisualizzaErrore((IDMsg)result, true);
                        break;
                    }
                }
                // Clearing _InStampa, setting _NeedInit and saving happen only when every item was
                // accepted. After an error _InStampa stays true.
                if (result == 0)
                {
                    _InStampa = false;
                    _NeedInit = true;
                    SalvaDATACollection();
                }
            }
        }
    }
}
