/*
 * Turns the new and cancelled items of a table's receipt into XML order files for production
 * centres, then prints those files on CDP printers. ProduciCPBoxDaScontrino compares the current
 * receipt with the table's backup receipt. It groups the items it finds by production centre and
 * department and writes one CPBox file per copy into comanda.SendPath. InvioFile later reads each
 * file back and prints it in two stages: InvioContinui sends every department without Fincatura as
 * one continuous ticket, then InvioPrefincati sends each Fincatura department as its own ticket.
 * Departments leave the box as they print, so a file written back after a failure holds only what
 * is left, and the next InvioFile call retries it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CommonLibrary;
using StruttureDati;
using vrcorelib;
using vrdbInterface;
using Palmare.FromAndroid;
using VisualRetail.DriverPeriferiche.CDP;
using System.IO;

namespace SaleEngineLibrary
{
    public partial class TransactionActivity
    {
        /// <summary>
        /// Metodo di invio dei dati per le comande con panelli in realtà virtuale
        /// </summary>
        /// <param name="dati">classe contente il backup delle comande</param>
        /// <param name="errMsg">messaggi di errore</param>
        /// <returns>0: nessuni errore</returns>
        private int InvioContinui(ref CPBox dati, out string errMsg)
        {
            // elenco di oggetti, classe Rigatesto utilizzata dal driver CDP per compilare le stampe  dattiloscritte
            List<DriverCDP.Rigatesto> lista = new List<DriverCDP.Rigatesto>();

            // elenco delle intestazioni                
            lista.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = "-".PadLeft(42, '-') });

            // Header block: a 42-dash rule, each Intestazione line centred, another rule, then a
            // row of 42 spaces used as a blank line. ProduciCPBoxDaScontrino fills Intestazione
            // with operator, room, table and timestamp.
            foreach (string intest in dati.Intestazione)
            {
                lista.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = intest });
            }

            lista.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = "-".PadLeft(42, '-') });
            lista.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = " ".PadLeft(42, ' ') });

            // creazione delle stampe di quei articoli inviati al reparto virtuale
            foreach (CPBoxRep rep in dati.elencoReparti.Where(p => !p.Codice.StartsWith("-VOID-")))
            {
                // Departments flagged Fincatura are skipped here; InvioPrefincati prints them on
                // separate tickets.
                if (!rep.Fincatura == true)
                {
                    // The department name is a centred title above its articles.
                    lista.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = rep.Alfa });

                    for (int articolo = 0; articolo < rep.ElencoArt.Count; articolo++)
                    {
                        // dati del articolo
                        Articolo art = rep.ElencoArt[articolo];

                        // Article row, e.g. Qta "2" and Alfa "Margherita" give "2 x Margherita";
                        // for items not sold in pieces, Qta already carries the unit.
                        lista.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.SinistraDestra, DoppiaAltezza = true, DoppiaBattura = true, TXT = art.Qta + " x " + art.Alfa });

                        // varianti del articolo
                        if (art.varianti.ListaVarianti.Count > 0)
                        {
                            // The "Varianti:" label is printed only when the article has at least
                            // one variant, in normal height and normal strike.
                            lista.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.SinistraDestra, DoppiaAltezza = false, DoppiaBattura = false, TXT = "Varianti:" });

                            foreach (Variante var in art.varianti.ListaVarianti)
                            {
                                // On this ticket variant rows use double strike at normal height;
                                // on the Fincatura tickets they use neither.
                                lista.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.SinistraDestra, DoppiaAltezza = false, DoppiaBattura = true, TXT = var.AlfaVariante });
                            }
                        }

                        // The blank 42-space row separates one article from the next.
                        lista.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = " ".PadLeft(42, ' ') });
                    }
                }
            }

            //creo le stampe per gli articoli annullati                
            bool flgIntestazioneAnnulli = false;

            // Second pass over cancelled departments, whose code ProduciCPBoxDaScontrino prefixed
            // with "-VOID-", so on this ticket cancellations come after all new items.
            foreach (CPBoxRep rep in dati.elencoReparti.Where(p => p.Codice.StartsWith("-VOID-")))
            {
                if (!rep.Fincatura == true)
                {

                    // The flag prints the "COMANDE ANNULLATE" banner once, before the first
                    // cancelled department, and not at all when nothing was cancelled.
                    if (!flgIntestazioneAnnulli)
                    {
                        lista.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = "-".PadLeft(42, '-') });
                        lista.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = "COMANDE ANNULLATE" });
                        lista.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = "-".PadLeft(42, '-') });
                        lista.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = " ".PadLeft(42, ' ') });
                        flgIntestazioneAnnulli = true;
                    }

                    lista.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = rep.Alfa });

                    for (int articolo = 0; articolo < rep.ElencoArt.Count; articolo++)
                    {
                        // dati del articolo
                        Articolo art = rep.ElencoArt[articolo];
                        lista.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.SinistraDestra, DoppiaAltezza = true, DoppiaBattura = true, TXT = art.Qta + " x " + art.Alfa });

                        // varianti del articolo
                        if (art.varianti.ListaVarianti.Count > 0)
                        {
                            lista.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.SinistraDestra, DoppiaAltezza = false, DoppiaBattura = false, TXT = "Varianti:" });

                            foreach (Variante var in art.varianti.ListaVarianti)
                            {
                                lista.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.SinistraDestra, DoppiaAltezza = false, DoppiaBattura = true, TXT = var.AlfaVariante });
                            }
                        }

                        lista.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = " ".PadLeft(42, ' ') });
                    }
                }
            }

            // Every non-ruled department, new and cancelled, travels in this single send. A box
            // without any non-ruled department sends nothing.
            errMsg = string.Empty;
            // errMsg is assigned before this check because the out parameter must be set even on
            // the early return.
            if (!dati.elencoReparti.Any(p => p.Fincatura != true))
                return 0;
            // The driver's return code is passed through unchanged; InvioFile treats any non-zero
            // value as failure and keeps the file.
            return DriverCDP.InviaComando(dati.Ip, dati.Porta, lista.ToArray(), true, out errMsg);
        }

        /// <summary>
        /// Invio dei dati con prestampa pre-fincatura
        /// </summary>
        /// <param name="dati">classe contente il backup delle comande</param>
        /// <param name="errMsg">messaggi di errore</param>
        /// <returns>0: nessuni errore</returns>
        private int InvioPrefincati(ref CPBox dati, out string errMsg)
        {
            // Invio holds the first non-zero driver code. Once it is set, neither loop sends
            // anything more, and it is the value returned.
            int Invio = 0;
            errMsg = string.Empty;

            // creazione delle stampe di quei articoli inviati al reparto  fincatura
            foreach (CPBoxRep rep in dati.elencoReparti.Where(p => !p.Codice.StartsWith("-VOID-")).ToList())
            {
                // Only departments with Fincatura. The loop runs over a ToList snapshot, so
                // removing a sent department from elencoReparti does not disturb the enumeration.
                if (rep.Fincatura == true)
                {
                    // Each department gets its own ticket with the full header, so every sheet
                    // names operator, room, table and time.
                    List<DriverCDP.Rigatesto> ritorno = new List<DriverCDP.Rigatesto>();
                    ritorno.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = "-".PadLeft(42, '-') });
                    foreach (string intest in dati.Intestazione)
                    {
                        ritorno.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = intest });
                    }

                    ritorno.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = "-".PadLeft(42, '-') });
                    ritorno.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = " ".PadLeft(42, ' ') });
                    // The department title follows the header's blank row.
                    ritorno.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = rep.Alfa });

                    for (int articolo = 0; articolo < rep.ElencoArt.Count; articolo++)
                    {
                        // dati del articolo
                        Articolo art = rep.ElencoArt[articolo];

                        ritorno.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.SinistraDestra, DoppiaAltezza = true, DoppiaBattura = true, TXT = art.Qta + " x " + art.Alfa });

                        // varianti del articolo
                        if (art.varianti.ListaVarianti.Count > 0)
                        {
                            ritorno.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.SinistraDestra, DoppiaAltezza = false, DoppiaBattura = false, TXT = "Varianti:" });

                            foreach (Variante var in art.varianti.ListaVarianti)
                            {
                                // Variant rows here have no double strike, unlike those on the
                                // continuous ticket.
                                ritorno.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.SinistraDestra, DoppiaAltezza = false, DoppiaBattura = false, TXT = var.AlfaVariante });
                            }
                        }

                        ritorno.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = " ".PadLeft(42, ' ') });
                    }

                    // Once a send has failed, the ticket built above is discarded unsent.
                    if (Invio == 0)
                    {
                        Invio = DriverCDP.InviaComando(dati.Ip, dati.Porta, ritorno.ToArray(), true, out errMsg);
                        // Once printed, the department leaves the box, so a box saved back after
                        // a later failure holds only what is still to print.
                        if (Invio == 0)
                            dati.elencoReparti.Remove(rep);
                    }

                    // Stops at the first failure; the departments not yet sent stay in the box for
                    // InvioFile to write back.
                    if (Invio != 0) 
                        break;
                }
            }

            //creo le stampe per gli articoli annullati
            bool flgIntestazioneAnnulli = false;

            // Cancelled departments with Fincatura, again over a snapshot so Remove is allowed
            // inside the loop.
            foreach (CPBoxRep rep in dati.elencoReparti.Where(p => p.Codice.StartsWith("-VOID-")).ToList())
            {
                if (rep.Fincatura == true)
                {
                    // These tickets carry no Intestazione lines; only the first one opens with the
                    // cancellation banner.
                    List<DriverCDP.Rigatesto> ritorno = new List<DriverCDP.Rigatesto>();

                    // The flag is local, so when a saved box is retried, the first cancelled
                    // department still in it gets the banner again.
                    if (!flgIntestazioneAnnulli)
                    {
                        ritorno.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = "-".PadLeft(42, '-') });
                        ritorno.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = "COMANDE ANNULLATE" });
                        ritorno.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = "-".PadLeft(42, '-') });
                        ritorno.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = " ".PadLeft(42, ' ') });
                        flgIntestazioneAnnulli = true;
                    }

                    ritorno.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = rep.Alfa });

                    for (int articolo = 0; articolo < rep.ElencoArt.Count; articolo++)
                    {
                        // dati del articolo
                        Articolo art = rep.ElencoArt[articolo];

                        ritorno.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.SinistraDestra, DoppiaAltezza = true, DoppiaBattura = true, TXT = art.Qta + " x " + art.Alfa });

                        // varianti del articolo
                        if (art.varianti.ListaVarianti.Count > 0)
                        {
                            ritorno.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.SinistraDestra, DoppiaAltezza = false, DoppiaBattura = false, TXT = "Varianti:" });

                            foreach (Variante var in art.varianti.ListaVarianti)
                            {
                                ritorno.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.SinistraDestra, DoppiaAltezza = false, DoppiaBattura = false, TXT = var.AlfaVariante });
                            }
                        }

                        ritorno.Add(new DriverCDP.Rigatesto() { Centratura = DriverCDP.Rigatesto.TipoCentratura.Centrata, DoppiaAltezza = true, DoppiaBattura = true, TXT = " ".PadLeft(42, ' ') });
                    }

                    // Same guard as for new departments: after a failure nothing else is sent.
                    if (Invio == 0)
                    {
                        Invio = DriverCDP.InviaComando(dati.Ip, dati.Porta, ritorno.ToArray(), true, out errMsg);
                        // Once printed, the department leaves the box, so a box saved back after
                        // a later failure holds only what is still to print.
                        if (Invio == 0)
                            dati.elencoReparti.Remove(rep);
                    }

                    if (Invio != 0) 
                        break;
                }
            }

            // Returns 0 when every Fincatura department printed or there was none; otherwise the
            // code of the first failing send.
            return Invio;
        }

        /// <summary>
        /// Ricerca e invio in stampa dei file
        /// </summary>
        private void InvioFile()
        {
            // valitadire la cartella
            if (!Directory.Exists(comanda.SendPath))
                Directory.CreateDirectory(comanda.SendPath);

            #region ciclo invio files
            // The file list is taken once, before the loop; files written after this point wait
            // for the next call.
            List<string> lista = new List<string>(Directory.GetFiles(comanda.SendPath, "*.*"));
            string outmsg = string.Empty;

            foreach (string path in lista)
            {
                CPBox box = new CPBox();
                // A file that fails to load, or loads with no departments, is neither printed nor
                // deleted and stays in the folder.
                if (CPBox.FromXmlFile(ref box, path, out outmsg) == 0 && box.elencoReparti.Count > 0)
                {
                    // The continuous ticket goes first. If it fails, InvioPrefincati is not tried
                    // and the box is written back unchanged, so the next call prints it in full.
                    int Invio = InvioContinui(ref box, out outmsg);

                    // Once the continuous ticket is printed, only the pre-ruled departments stay in
                    // the box.
                    if (Invio == 0)
                    {
                        // Dropping these departments before InvioPrefincati means a later failure
                        // saves only Fincatura departments, and the continuous ticket is not
                        // printed twice.
                        box.elencoReparti.RemoveAll(p => p.Fincatura != true);
                        Invio = InvioPrefincati(ref box, out outmsg);
                    }

                    // On any failure the box, less the departments already printed, is written
                    // back to the same path. The next call to InvioFile reloads it and sends the
                    // rest.
                    if (Invio != 0)
                    {
                        // se errore scrivo il file in locale
                        CPBox.ToXmlFile(box, path, out outmsg);
                    }
                    else
                    {
                        // The file is deleted only when both stages returned 0.
                        File.Delete(path);
                    }
                }
            }
            #endregion
        }

        /// <summary>
        /// Raggruppa i articoli da stampare in funzione del reparto
        /// </summary>
        /// <param name="t">tavolo sul quale si devono inviare i dati</param>                        
        private void ProduciCPBoxDaScontrino(Tavolo t, bool ChiamataAFineSct)
        {
            // A table that is not set up produces no order files.
            if (!t.Tavolosettato)
                return;

            string m_FileScontrinoCorrente = string.Empty;
            // The backup comes from the occupied-table file when the table is occupied, otherwise
            // from its pre-bill file.
            if (elementiGestioneTavoli.stato(t.Sala, t.Numero) == SituazioneTavolo.Occupato)
                m_FileScontrinoCorrente = elementiGestioneTavoli.FileTavoloOccupato(t.Sala, t.Numero);
            else
                m_FileScontrinoCorrente = elementiGestioneTavoli.FileTavoloPreConto(t.Sala, t.Numero);

            // Printed in every header: day-month-year, three spaces, then hours:minutes.
            string timestamp = DateTime.Now.ToString("dd-MM-yyyy   HH:mm");
            string outmsg = string.Empty;
            //carico il file dello scontrino
            Scontrino ScontrinoDaBackUp = new Scontrino();

            // Items in this saved receipt count as already handled; only items of the current
            // receipt beyond its highest progressive number are treated as new.
            Scontrino.LeggiFileScontrin(m_FileScontrinoCorrente, ref ScontrinoDaBackUp, ref outmsg);
            // cerco l'ultimo progressivo stampato nello scontrino
            int UltimoProgressivoPrecedente = 0;

            // With no backup articles or an empty backup, the threshold stays 0 and every valid
            // item of the current receipt is sent.
            if ((ScontrinoDaBackUp.Articoli != null) && (ScontrinoDaBackUp.ElementiScontrino.Count > 0))
            {
                var ps = (from item in ScontrinoDaBackUp.Articoli orderby item.ProgressivoNelloScontrino select item.ProgressivoNelloScontrino);
                // The Count check avoids calling Max on an empty sequence, which would throw; the
                // ordering does not affect the maximum.
                if (ps.Count() > 0)
                    UltimoProgressivoPrecedente = ps.Max();
            }

            // _IA.Scontrino is the current receipt. New items are its valid ones past the
            // threshold, e.g. backup maximum 5 and current valid items 1 to 7 give items 6 and 7.
            if (_IA.Scontrino.Articoli != null)
            {
                // creo la collezione di articoli che aggiornano lo scontrino del backup
                List<ArticoloSct> collSct = new List<ArticoloSct>();
                // cerco i valori non contenuti nelle precedenti stampe e li carico in memoria
                collSct.AddRange(_IA.Scontrino.Articoli.Where(item => item.ProgressivoNelloScontrino > UltimoProgressivoPrecedente && item.Validita == FlagValidita.Valido).ToList());

                // Cancellations are items valid in the backup that are now NonValido in the
                // current receipt, matched on progressive number and article code. The current,
                // voided item is the one added.
                if ((ScontrinoDaBackUp.Articoli != null) && (ScontrinoDaBackUp.ElementiScontrino.Count > 0))
                {
                    #region gestione ANNULLI
                    //devo inserire gli annulli nelle comande corrispondenti

                    collSct.AddRange((from olditem in ScontrinoDaBackUp.Articoli.Where(p => p.Validita == FlagValidita.Valido)
                                      join voideditem in _IA.Scontrino.Articoli.Where(p => p.Validita == FlagValidita.NonValido)
                                       on new { olditem.ProgressivoNelloScontrino, olditem.CodiceArticolo} equals new
                                                  { voideditem.ProgressivoNelloScontrino, voideditem.CodiceArticolo }
                                       select voideditem).ToList());

                    #endregion
                }

                // elenco gets one CPBox per production centre, each holding departments, each
                // holding the Articolo rows to print.
                List<CPBox> elenco = new List<CPBox>();
                string outfilename = string.Empty;
                // idmsg is shared across iterations and is set by LeggiArticolo for each item.
                IDMsg idmsg = IDMsg.OK;
                foreach (ArticoloSct art in collSct)
                {
                    Articolo av = new Articolo();

                    av.Codice = art.CodiceArticolo;
                    av.Alfa = art.DescrizioneArticolo;
                    // A leading asterisk in the description is dropped from the printed name.
                    if (av.Alfa.StartsWith("*"))
                        av.Alfa = av.Alfa.Substring(1);

                    // Piece items print as a truncated whole number, e.g. 2.7 Pz gives "2". Other
                    // units keep the quantity and append the unit, e.g. 0.5 with "Kg" gives "0.5
                    // Kg", with the decimal separator of the current culture.
                    av.Qta = art.UM.CompareTo("Pz") == 0 ? Math.Truncate(art.QuantitaVenduta).ToString() : (art.QuantitaVenduta + " " + art.UM);

                    // Variants are the VarianteArtSct elements of the current receipt whose
                    // progressive number appears in the item's LinkedItem list.
                    IEnumerable<VarianteArtSct> varlst = from va in _IA.Scontrino.ElementiScontrino.Where(va => va.GetType() == typeof(VarianteArtSct))
                                                         join li in art.LinkedItem on va.ProgressivoNelloScontrino  equals li 
                                                         select (VarianteArtSct)va;

                    foreach (VarianteArtSct var in varlst)
                    {
                        // Price is the modifier times 100, truncated, as text, e.g. 1.5 gives
                        // "150".
                        av.varianti.ListaVarianti.Add(new Variante() { Codice = var.CodiceVariante, AlfaVariante = var.DescrizioneVariante, Prezzo = Math.Truncate((var.ModificatorePrezzo * 100)).ToString() });
                    }

                    Articoli a = new Articoli();
                    _db.LeggiArticolo(art.CodiceArticolo, ref a, ref idmsg);

                    // Items the database read does not return OK for, or whose department has no
                    // production centre code, produce no order rows.
                    if (idmsg == IDMsg.OK)
                    {
                        // se articolo che può essere inviato in uscita...
                        if (a.Reparti.CodiceCProd != null)
                        {
                            // The box takes the centre's IP address, TCP port and copy count;
                            // InvioFile later uses the address and port to reach the printer.
                            CPBox cpb = new CPBox()
                                           {
                                               Codice = a.Reparti.CentriDiProduzione.Codice,
                                               Alfa =
                                                   a.Reparti.CentriDiProduzione.Descrizione,
                                               Ip = a.Reparti.CentriDiProduzione.IndirizzoIP,
                                               Porta = a.Reparti.CentriDiProduzione.PortaTCP,
                                               NumeroCopie =
                                                   a.Reparti.CentriDiProduzione.NumCopie
                                           };

                            // The operator lines and the blank line after them are added only when
                            // the operator description is not blank.
                            if (_operatore.Descrizione.Trim() != string.Empty)
                            {
                                cpb.Intestazione.Add("OPERATORE IN CASSA");
                                cpb.Intestazione.Add(_operatore.Descrizione.Trim());
                                cpb.Intestazione.Add(" ");
                            }

                            cpb.Intestazione.Add("SALA: " + StruttureDati.CommonElements.NomeSalaDelTavolo(t));
                            cpb.Intestazione.Add("TAVOLO: " + t.Numero);
                            cpb.Intestazione.Add(timestamp);

                            // aggiungo il centro di produzione se non esiste
                            if (!elenco.Contains(cpb))
                                elenco.Add(cpb);

                            // Cancelled items get "-VOID-" in front of the department code, which
                            // is how InvioContinui and InvioPrefincati tell them apart from new
                            // items. Finding existing boxes and departments relies on the equality
                            // of CPBox and CPBoxRep. When an equal box already exists, the new cpb
                            // with its header only serves as a search key.
                            CPBoxRep cpr = new CPBoxRep()
                                                              {
                                                                  // solo codice nel caso di annulli
                                                                  Codice = (art.Validita == FlagValidita.NonValido)
                                                                           ? "-VOID-" + a.Reparti.CodiceReparto
                                                                           : a.Reparti.CodiceReparto,
                                                                  Alfa = a.Reparti.DescrizioneReparto,
                                                                  Fincatura = a.Reparti.PreFincaSuCentroDiProduzione,
                                                                  ElencoArt = new List<Articolo>()
                                                              };

                            if (!elenco[elenco.IndexOf(cpb)].elencoReparti.Contains(cpr))
                                elenco[elenco.IndexOf(cpb)].elencoReparti.Add(cpr);

                            // The article is added to the department instance stored in the list,
                            // which may be an earlier equal one rather than cpr.
                            int indc = elenco.IndexOf(cpb);
                            int indr = elenco[indc].elencoReparti.IndexOf(cpr);
                            elenco[indc].elencoReparti[indr].ElencoArt.Add(av);
                        }
                    }
                }

                // One file per copy per centre, and InvioFile prints each file on its own. A
                // centre with NumeroCopie 0 gets no file.
                for (int c = 0; c < elenco.Count; c++)
                {
                    // ciclo per la copie
                    for (int copie = 0; copie < elenco[c].NumeroCopie; copie++)
                    {
                        // se proviene dalla fine del scontrino non gestisco il tavolo
                        outfilename = (ChiamataAFineSct)
                                          ? "C_PAGAM_" + elenco[c].Alfa + "_" + (copie + 1).ToString("000")
                                          : "C_S" + t.Sala + "_T" + t.Numero + "_" + elenco[c].Alfa + "_" + (copie + 1).ToString("000");

                        // E.g. room 1, table 12, centre "CUCINA", first copy:
                        // "C_S1_T12_CUCINA_001", then "_" and the current tick count. With
                        // ChiamataAFineSct the name is "C_PAGAM_CUCINA_001_" plus ticks. The file
                        // has no extension.
                        outfilename = Path.Combine(
                                        comanda.SendPath,
                                        outfilename + "_" + DateTime.Now.Ticks);

                        // outfilename already starts with SendPath.
                        CPBox.ToXmlFile(elenco[c], outfilename, out outmsg);
                    }
                }
            }
        }
    }
}
