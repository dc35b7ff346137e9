/*
 * Shows sale events on up to four outputs: the customer display, the cashier display, the fiscal
 * unit's DPL comment lines and the touch screen. Those events are tax code, VAT number,
 * empty-container sales, payments, subtotals, receipt references, end notes, bill splits, free
 * messages and errors. Most methods first need the customer display's channel open and cable
 * connected, else they return Errore_MancanzaComunicazioneDisplay and show nothing; the cashier
 * display is then written only if its own channel and cable are up. Touch payloads are UTF-8 or
 * BitConverter bytes tagged with an event type and code. The methods read the shared
 * _sequenzaAttiva and _IA.Scontrino, and VisualizzaErrore switches _sequenzaAttiva to Errore.
 */
using System;
using System.Data.SqlClient;
using System.Text;
using Microsoft.Win32;
using StruttureDati;
using VisualRetail.DriverPeriferiche.TOUCH;
using VisualRetail.DriverPeriferiche;
using CommonLibrary;

namespace SaleEngineLibrary
{
    public partial class TransactionActivity
    {
        #region gestione_visualizzazione_DPL
        /// <summary>
        /// Shows the customer's tax code on the cashier display and the touch screen only. The
        /// customer display is checked but never written here; when it is unavailable, nothing is
        /// shown and Errore_MancanzaComunicazioneDisplay is returned.
        /// </summary>
        private IDMsg VisualizzaCodiceFiscale(bool VisuCLi, ClienteSct cli)
        {
            // Starts as OK and changes only when the customer display check below fails, so a
            // cashier display that is down still gives OK.
            StruttureDati.IDMsg ret = StruttureDati.IDMsg.OK;
            // Either a closed channel or a disconnected cable is enough to skip every output, the
            // touch screen included.
            if (!_sf.Output.driverDplCliente.CanaleDisplayAperto || !_sf.Output.driverDplCliente.CavoDisplayConnesso)
            { ret = StruttureDati.IDMsg.Errore_MancanzaComunicazioneDisplay; }
            else
            {
                string btn = string.Empty, strValTot = string.Empty;
                btn = "CODICE FISCALE:";
                strValTot = cli.CodiceFiscale;
                if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
                {
                    _sf.Output.driverDplCassiere.SendToDisplay(1, btn.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                    _sf.Output.driverDplCassiere.SendToDisplay(2, strValTot.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                }
                // The level-1 payload is two 35-character fields joined by CRLF, the same two-line
                // layout every method here sends at this level.
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_1, Encoding.UTF8.GetBytes((btn.PadRight(35) + "\r\n" + strValTot.PadLeft(35))));
                // Four level-2 lines follow: a ten-dash rule, the caption, the tax code and
                // another rule, each passed through CommonElements.Centratura with width 40.
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes(CommonElements.Centratura(string.Empty.PadRight(10, '-'), 40)));
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes(CommonElements.Centratura("CODICE FISCALE:", 40)));
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes(CommonElements.Centratura(cli.CodiceFiscale, 40)));
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes(CommonElements.Centratura(string.Empty.PadRight(10, '-'), 40)));
            }
            return ret;
        }
        /// <summary>
        /// Mirrors VisualizzaCodiceFiscale for the VAT number: it needs the customer display
        /// reachable but writes only the cashier display and the touch screen, returning
        /// Errore_MancanzaComunicazioneDisplay and showing nothing otherwise.
        /// </summary>
        private IDMsg VisualizzaPartitaIVA(bool VisuCLi, ClienteSct cli)
        {
            StruttureDati.IDMsg ret = StruttureDati.IDMsg.OK;

            if (!_sf.Output.driverDplCliente.CanaleDisplayAperto || !_sf.Output.driverDplCliente.CavoDisplayConnesso)
            { ret = StruttureDati.IDMsg.Errore_MancanzaComunicazioneDisplay; }
            else
            {
                string btn = string.Empty, strValTot = string.Empty;

                btn = "PARTITA IVA:";
                strValTot = cli.PartitaIVA;


                // The cashier display is optional: when it is down, only the touch screen gets the
                // lines.
                if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
                {
                    _sf.Output.driverDplCassiere.SendToDisplay(1, btn.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                    _sf.Output.driverDplCassiere.SendToDisplay(2, strValTot.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                }
                // Touch output matches the tax code layout: a 35+CRLF+35 level-1 block, then a
                // framed, width-40 level-2 group.
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_1, Encoding.UTF8.GetBytes((btn.PadRight(35) + "\r\n" + strValTot.PadLeft(35))));
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes(CommonElements.Centratura(string.Empty.PadRight(10, '-'), 40)));
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes(CommonElements.Centratura("PARTITA IVA:", 40)));
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes(CommonElements.Centratura(cli.PartitaIVA, 40)));
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes(CommonElements.Centratura(string.Empty.PadRight(10, '-'), 40)));
            }
            return ret;
        }
        /// <summary>
        /// Shows an empty-container line. VisuCLi gates the customer display and the fiscal unit
        /// DPL. The cashier display and touch screen follow their usual rules, and the touch screen
        /// also gets the piece counter and transaction total.
        /// </summary>
        private IDMsg VisualizzaVenditaVuoto(bool VisuCLi, VuotoSct vuoto, int ContatorePezzi, decimal TotaleTransazione)
        {

            StruttureDati.IDMsg ret = StruttureDati.IDMsg.OK;

            if (!_sf.Output.driverDplCliente.CanaleDisplayAperto || !_sf.Output.driverDplCliente.CavoDisplayConnesso)
            { ret = StruttureDati.IDMsg.Errore_MancanzaComunicazioneDisplay; }
            else
            {
                // The amount uses the current culture's separators; with a dot decimal and comma
                // group, ValoreFinale 1234.5 gives "€ 1,234.50".
                string btn = vuoto.DescrizioneVuoto, strValTot = '€' + " " + vuoto.ValoreFinale.ToString("###,##0.00");
                // Corrected lines get the "[CORR]" prefix on every display; the touch level-2 row
                // further down uses the raw description and shows the value negated.
                if (vuoto.Validita == FlagValidita.CORRETTO) btn = "[CORR]" + btn;
                if (VisuCLi)
                {
                    _sf.Output.driverDplCliente.SendToDisplay(1, btn.PadRight(_sf.Output.driverDplCliente.ColonneDisplay), false);
                    _sf.Output.driverDplCliente.SendToDisplay(2, strValTot.PadLeft(_sf.Output.driverDplCliente.ColonneDisplay), false);
                    // The fiscal unit line spells the currency as "Eur" in place of the € sign
                    // used on the other outputs.
                    string strValTotPart2 = "Eur" + " " + vuoto.ValoreFinale.ToString("###,##0.00");
                    string ret1;
                    _sf.Output.driverFPU.RigaCommentoDPL(btn.PadRight(_sf.Output.driverFPU.ColonneDPL), 1, out ret1);
                    _sf.Output.driverFPU.RigaCommentoDPL(strValTotPart2.PadLeft(_sf.Output.driverFPU.ColonneDPL), 2, out ret1);
                }
                if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
                {
                    _sf.Output.driverDplCassiere.SendToDisplay(1, btn.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                    _sf.Output.driverDplCassiere.SendToDisplay(2, strValTot.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                }

                // The touch screen gets three binary messages before the text: a true flag for the
                // Touch peripheral class, ContatorePezzi as int bytes and TotaleTransazione as
                // double bytes, all in machine byte order.
                TouchScreen.InviaAlTouch(EnumTipo.InterfaccePeriferica, (byte)EnumClassePeriferica.Touch, BitConverter.GetBytes(true));
                TouchScreen.InviaAlTouch(EnumTipo.Mathematics, (byte)EnumOperator.Assegna_Int, BitConverter.GetBytes(ContatorePezzi));
                // The decimal total is converted to double before its bytes are taken, so the
                // touch side receives a binary floating-point value.
                TouchScreen.InviaAlTouch(EnumTipo.Mathematics, (byte)EnumOperator.Assegna_Double, BitConverter.GetBytes(Convert.ToDouble(TotaleTransazione)));
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_1, Encoding.UTF8.GetBytes((btn.PadRight(35) + "\r\n" + strValTot.PadLeft(35))));
                // The level-2 row is a 6-character quantity field, a 20-character description, the
                // € sign and a 13-character amount, 40 characters in total.
                StringBuilder sb = new StringBuilder(string.Empty, 40);
                // Quantita 3 gives "  3 x "; 1 or less gives six spaces; a quantity above 999
                // widens the field past 6.
                if (vuoto.Quantita > 1) { sb.Append(vuoto.Quantita.ToString().PadLeft(3, ' ') + " x "); }
                else { sb.Append(" ".PadLeft(6, ' ')); }
                // Descriptions longer than 20 characters are cut to 20, shorter ones padded, which
                // keeps the € sign at column 27.
                if (vuoto.DescrizioneVuoto.Length > 20) { sb.Append(vuoto.DescrizioneVuoto.Substring(0, 20)); }
                else { sb.Append(vuoto.DescrizioneVuoto.PadRight(20)); }
                sb.Append('€');
                // Corrected lines show the value negated: ValoreFinale 0.10 prints as "-0.10"
                // right-aligned in 13 characters.
                if (vuoto.Validita == FlagValidita.CORRETTO) { sb.Append(((-1) * vuoto.ValoreFinale).ToString("###,##0.00").PadLeft(13)); }
                else { sb.Append(vuoto.ValoreFinale.ToString("###,##0.00").PadLeft(13)); }

                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes(sb.ToString()));
            }
            return ret;
        }
        /// <summary>
        /// Shows a payment according to the active sequence. The customer display must have an open
        /// channel and a connected cable even when that display is not written, otherwise
        /// Errore_MancanzaComunicazioneDisplay is returned and nothing is shown anywhere.
        /// </summary>
        private IDMsg VisualizzaPagamento(PagamentoSct pagam)
        {
            // Stays OK unless the customer display check fails.
            StruttureDati.IDMsg ret = StruttureDati.IDMsg.OK;

            if (!_sf.Output.driverDplCliente.CanaleDisplayAperto || !_sf.Output.driverDplCliente.CavoDisplayConnesso)
            { ret = StruttureDati.IDMsg.Errore_MancanzaComunicazioneDisplay; }
            else
            {


                // The cash-in, cash-out and credit-recovery sequences write only the cashier
                // display and touch level 1; all other sequences fall to default, which also
                // writes the customer display and fiscal unit.
                switch (this._sequenzaAttiva)
                {
                    case TransactionActivity.Sequenze.CashIN:
                        {
                            string btn1 = _messaggi.Messaggio(StruttureDati.IDMsg.Entrata_Cassa);
                            // The "0.00" format has no group separator, so 1234.5 shows as
                            // "1234.50", unlike the "###,##0.00" used elsewhere.
                            string btn2 = pagam.DescrizionePagamento + ' ' + pagam.AmmontarePagamento.ToString("0.00");
                            if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
                            {
                                _sf.Output.driverDplCassiere.SendToDisplay(1, btn1.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                                _sf.Output.driverDplCassiere.SendToDisplay(2, btn2.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                            }
                            // Touch output for these sequences is the level-1 block only; no
                            // level-2 row is sent.
                            TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_1, Encoding.UTF8.GetBytes((btn1.PadRight(35) + "\r\n" + btn2.PadLeft(35))));
                            break;
                        }
                    case TransactionActivity.Sequenze.CashOUT:
                        {
                            // Same layout as CashIN with the cash-out caption.
                            string btn1 = _messaggi.Messaggio(StruttureDati.IDMsg.Uscita_Cassa);
                            string btn2 = pagam.DescrizionePagamento + ' ' + pagam.AmmontarePagamento.ToString("0.00");
                            if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
                            {
                                _sf.Output.driverDplCassiere.SendToDisplay(1, btn1.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                                _sf.Output.driverDplCassiere.SendToDisplay(2, btn2.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                            }
                            TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_1, Encoding.UTF8.GetBytes((btn1.PadRight(35) + "\r\n" + btn2.PadLeft(35))));
                            break;
                        }
                    case TransactionActivity.Sequenze.Recupero_crediti:
                        {
                            // Same layout as CashIN with the credit-recovery caption.
                            string btn1 = _messaggi.Messaggio(StruttureDati.IDMsg.Recupero_credito);
                            string btn2 = pagam.DescrizionePagamento + ' ' + pagam.AmmontarePagamento.ToString("0.00");
                            if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
                            {
                                _sf.Output.driverDplCassiere.SendToDisplay(1, btn1.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                                _sf.Output.driverDplCassiere.SendToDisplay(2, btn2.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                            }
                            TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_1, Encoding.UTF8.GetBytes((btn1.PadRight(35) + "\r\n" + btn2.PadLeft(35))));
                            break;
                        }
                    default:
                        {
                            // In a void (Annullo_SCT) only the payment line is shown; in any other
                            // transaction a second screen with total paid and remaining or change
                            // follows.
                            if (_IA.Scontrino.Header.TipologiaTransazione == TipoTransazione.Annullo_SCT)
                            {
                                string btn1 = pagam.DescrizionePagamento;
                                string strValTot = '€' + " " + pagam.AmmontarePagamento.ToString("###,##0.00");
                                // The customer display is written here without a VisuCLi-style
                                // switch, because this method takes none; the guard at the top
                                // already ensured its channel and cable.
                                _sf.Output.driverDplCliente.SendToDisplay(1, btn1.PadRight(_sf.Output.driverDplCliente.ColonneDisplay), false);
                                _sf.Output.driverDplCliente.SendToDisplay(2, strValTot.PadLeft(_sf.Output.driverDplCliente.ColonneDisplay), false);
                                string strValTotPart2 = "Eur" + " " + pagam.AmmontarePagamento.ToString("###,##0.00");
                                string ret1;
                                // Fiscal unit lines use "Eur" text where the displays show the €
                                // sign.
                                _sf.Output.driverFPU.RigaCommentoDPL(btn1.PadRight(_sf.Output.driverFPU.ColonneDPL), 1, out ret1);
                                _sf.Output.driverFPU.RigaCommentoDPL(strValTotPart2.PadLeft(_sf.Output.driverFPU.ColonneDPL), 2, out ret1);
                                if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
                                {
                                    _sf.Output.driverDplCassiere.SendToDisplay(1, btn1.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                                    _sf.Output.driverDplCassiere.SendToDisplay(2, strValTot.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                                }
                                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_1, Encoding.UTF8.GetBytes((btn1.PadRight(35) + "\r\n" + strValTot.PadLeft(35))));
                                StringBuilder sb = new StringBuilder(string.Empty, 40);
                                // The level-2 row is a 26-character description, the € sign and a
                                // 13-character amount: 40 characters.
                                if (pagam.DescrizionePagamento.Length > 26) { sb.Append(pagam.DescrizionePagamento.Substring(0, 26)); }
                                else { sb.Append(pagam.DescrizionePagamento.PadRight(26)); }
                                sb.Append('€');
                                sb.Append(pagam.AmmontarePagamento.ToString("###,##0.00").PadLeft(13));
                                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes(sb.ToString()));
                            }
                            else
                            {
                                // Same payment line as the void case; the outputs are then
                                // overwritten with running totals.
                                string btn1 = pagam.DescrizionePagamento;
                                string strValTot = '€' + " " + pagam.AmmontarePagamento.ToString("###,##0.00");
                                _sf.Output.driverDplCliente.SendToDisplay(1, btn1.PadRight(_sf.Output.driverDplCliente.ColonneDisplay), false);
                                _sf.Output.driverDplCliente.SendToDisplay(2, strValTot.PadLeft(_sf.Output.driverDplCliente.ColonneDisplay), false);
                                string strValTotPart2 = "Eur" + " " + pagam.AmmontarePagamento.ToString("###,##0.00");
                                string ret1;
                                _sf.Output.driverFPU.RigaCommentoDPL(btn1.PadRight(_sf.Output.driverFPU.ColonneDPL), 1, out ret1);
                                _sf.Output.driverFPU.RigaCommentoDPL(strValTotPart2.PadLeft(_sf.Output.driverFPU.ColonneDPL), 2, out ret1);
                                if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
                                {
                                    _sf.Output.driverDplCassiere.SendToDisplay(1, btn1.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                                    _sf.Output.driverDplCassiere.SendToDisplay(2, strValTot.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                                }
                                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_1, Encoding.UTF8.GetBytes((btn1.PadRight(35) + "\r\n" + strValTot.PadLeft(35))));
                                StringBuilder sb = new StringBuilder(string.Empty, 40);
                                if (pagam.DescrizionePagamento.Length > 26) { sb.Append(pagam.DescrizionePagamento.Substring(0, 26)); }
                                else { sb.Append(pagam.DescrizionePagamento.PadRight(26)); }
                                sb.Append('€');
                                sb.Append(pagam.AmmontarePagamento.ToString("###,##0.00").PadLeft(13));
                                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes(sb.ToString()));
                                btn1 = _messaggi.Messaggio(StruttureDati.IDMsg.Tot_Pagato) + ": " + _IA.Scontrino.TotalePagato().ToString("###,##0.00");
                                // A nonzero remainder shows the amount still due; a zero remainder
                                // shows the change instead, e.g. RimanenzaDaPagare 5.00 yields the
                                // DaPagare caption with ": 5.00".
                                if (_IA.Scontrino.RimanenzaDaPagare != 0)
                                {
                                    strValTot = _messaggi.Messaggio(StruttureDati.IDMsg.DaPagare) + ": " + _IA.Scontrino.RimanenzaDaPagare.ToString("###,##0.00");
                                }
                                else
                                {
                                    strValTot = _messaggi.Messaggio(StruttureDati.IDMsg.Resto) + ": " + _IA.Scontrino.RestoScontrino.ToString("###,##0.00");
                                };
                                _sf.Output.driverDplCliente.SendToDisplay(1, btn1.PadRight(_sf.Output.driverDplCliente.ColonneDisplay), false);
                                _sf.Output.driverDplCliente.SendToDisplay(2, strValTot.PadLeft(_sf.Output.driverDplCliente.ColonneDisplay), false);
                                _sf.Output.driverFPU.RigaCommentoDPL(btn1.PadRight(_sf.Output.driverFPU.ColonneDPL), 1, out ret1);
                                _sf.Output.driverFPU.RigaCommentoDPL(strValTot.PadLeft(_sf.Output.driverFPU.ColonneDPL), 2, out ret1);

                                if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
                                {
                                    _sf.Output.driverDplCassiere.SendToDisplay(1, btn1.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                                    _sf.Output.driverDplCassiere.SendToDisplay(2, strValTot.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                                }

                                // The totals block goes to touch level 1; no level-2 row is added
                                // for it.
                                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_1, Encoding.UTF8.GetBytes((btn1.PadRight(35) + "\r\n" + strValTot.PadLeft(35))));
                            }
                            break;
                        }

                }
            }
            return ret;
        }
        /// <summary>
        /// Shows either a subtotal or, once the receipt is closing, the paid total with remaining
        /// or change. VisuCLi gates the customer display and fiscal unit; the cashier display and
        /// touch screen follow the usual rules.
        /// </summary>
        private IDMsg VisualizzaSubtotale(bool VisuCLi, SubTotaleSct subtot)
        {
            StruttureDati.IDMsg ret = StruttureDati.IDMsg.OK;

            if (!_sf.Output.driverDplCliente.CanaleDisplayAperto || !_sf.Output.driverDplCliente.CavoDisplayConnesso)
            { ret = StruttureDati.IDMsg.Errore_MancanzaComunicazioneDisplay; }
            else
            {
                string btn1 = string.Empty, strValTot = string.Empty;
                // In ChiusuraScontrino the subtotal argument is not read; the figures come from
                // _IA.Scontrino.
                if (_IA.Scontrino.StatoScontrinoFiscale == StruttureDati.StatiScontrino.ChiusuraScontrino)
                {
                    btn1 = _messaggi.Messaggio(StruttureDati.IDMsg.Tot_Pagato) + ": " + _IA.Scontrino.TotalePagato().ToString("###,##0.00");
                    // Nonzero remainder shows DaPagare; zero shows Resto with RestoScontrino.
                    if (_IA.Scontrino.RimanenzaDaPagare != 0)
                    {
                        strValTot = _messaggi.Messaggio(StruttureDati.IDMsg.DaPagare) + ": " + _IA.Scontrino.RimanenzaDaPagare.ToString("###,##0.00");
                    }
                    else
                    {
                        strValTot = _messaggi.Messaggio(StruttureDati.IDMsg.Resto) + ": " + _IA.Scontrino.RestoScontrino.ToString("###,##0.00");
                    }
                    if (VisuCLi)
                    {
                        _sf.Output.driverDplCliente.SendToDisplay(1, btn1.PadRight(_sf.Output.driverDplCliente.ColonneDisplay), false);
                        _sf.Output.driverDplCliente.SendToDisplay(2, strValTot.PadLeft(_sf.Output.driverDplCliente.ColonneDisplay), false);
                        string ret1;
                        _sf.Output.driverFPU.RigaCommentoDPL(btn1.PadRight(_sf.Output.driverFPU.ColonneDPL), 1, out ret1);
                        _sf.Output.driverFPU.RigaCommentoDPL(strValTot.PadLeft(_sf.Output.driverFPU.ColonneDPL), 2, out ret1);
                    }
                    if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
                    {
                        _sf.Output.driverDplCassiere.SendToDisplay(1, btn1.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                        _sf.Output.driverDplCassiere.SendToDisplay(2, strValTot.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                    }
                    // In closing state only the level-1 block goes to the touch screen.
                    TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_1, Encoding.UTF8.GetBytes((btn1.PadRight(35) + "\r\n" + strValTot.PadLeft(35))));
                }
                else
                {
                    // Outside the closing state the subtotal from the argument is shown with a €
                    // prefix.
                    btn1 = "SUBTOT.:";
                    strValTot = '€' + " " + subtot.SubTotaleTransazione.ToString("###,##0.00");
                    if (VisuCLi)
                    {
                        _sf.Output.driverDplCliente.SendToDisplay(1, btn1.PadRight(_sf.Output.driverDplCliente.ColonneDisplay), false);
                        _sf.Output.driverDplCliente.SendToDisplay(2, strValTot.PadLeft(_sf.Output.driverDplCliente.ColonneDisplay), false);
                        // "Eur" replaces the € sign for the fiscal unit.
                        string strValTotPart2 = "Eur" + " " + subtot.SubTotaleTransazione.ToString("###,##0.00");
                        string ret1;
                        _sf.Output.driverFPU.RigaCommentoDPL(btn1.PadRight(_sf.Output.driverFPU.ColonneDPL), 1, out ret1);
                        _sf.Output.driverFPU.RigaCommentoDPL(strValTotPart2.PadLeft(_sf.Output.driverFPU.ColonneDPL), 2, out ret1);
                    }
                    if (_sf.Output.driverDplCassiere.CanaleDisplayAperto && _sf.Output.driverDplCassiere.CavoDisplayConnesso)
                    {
                        _sf.Output.driverDplCassiere.SendToDisplay(1, btn1.PadRight(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                        _sf.Output.driverDplCassiere.SendToDisplay(2, strValTot.PadLeft(_sf.Output.driverDplCassiere.ColonneDisplay), false);
                    }
                    TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_1, Encoding.UTF8.GetBytes((btn1.PadRight(35) + "\r\n" + strValTot.PadLeft(35))));
                    StringBuilder sb = new StringBuilder(string.Empty, 40);
                    // The localized Righe caption plus ":" is padded to 26 but not cut, so a
                    // longer caption pushes the row past 40 characters.
                    sb.Append((_messaggi.Messaggio(StruttureDati.IDMsg.Righe) + ":").PadRight(26));
                    sb.Append('€');
                    sb.Append(subtot.SubTotaleTransazione.ToString("###,##0.00").PadLeft(13));
                    TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes(sb.ToString()));
                }
            }
            return ret;
        }
        /// <summary>
        /// Sends a framed receipt reference to the touch screen only, with no display check; any
        /// exception is logged and turned into ErroreGenerico.
        /// </summary>
        private StruttureDati.IDMsg VisualizzaRiferimentoSCT(RiferimentoASct riferimento)
        {
            StruttureDati.IDMsg ret = StruttureDati.IDMsg.OK;
            try
            {
                // 40 asterisks frame the block above and below.
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes("*".PadRight(40, '*')));
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes("RIF. SCT. NUM. : " + riferimento.NumeroScontrino.ToString()));
                // ToShortDateString follows the current culture, while the time uses a fixed
                // 24-hour HH:mm:ss pattern.
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes("DATA DI VENDITA: " + riferimento.DataOraVendita.ToShortDateString()));
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes("ORA DI VENDITA : " + riferimento.DataOraVendita.ToString("HH:mm:ss")));
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes("*".PadRight(40, '*')));
            }
            catch (Exception ex) { CommonElements.LogErrori(ex.ToString()); ret = IDMsg.ErroreGenerico; }
            return ret;

        }
        /// <summary>
        /// Sends a framed block of end-of-receipt notes to the touch screen only; an exception is
        /// logged and returns ErroreGenerico.
        /// </summary>
        private StruttureDati.IDMsg VisualizzaNoteSCT(NoteFineScontrino note)
        {
            StruttureDati.IDMsg ret = StruttureDati.IDMsg.OK;
            try
            {
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes("*".PadRight(40, '*')));
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes(CommonElements.Centratura("NOTE FINE SCONTRINO", 40)));
                // The underline is as many dashes as the title has characters, passed through
                // Centratura with the same width 40.
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes(CommonElements.Centratura("-".PadRight(("NOTE FINE SCONTRINO").Length, '-'), 40)));
                // Each note string becomes its own level-2 line, unpadded and uncut; an empty
                // Testo leaves just the title and frames.
                foreach (string nota in note.Testo)
                {
                    TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes(nota));
                }
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes("*".PadRight(40, '*')));
            }
            catch (Exception ex) { CommonElements.LogErrori(ex.ToString()); ret = IDMsg.ErroreGenerico; }
            return ret;
        }
        /// <summary>
        /// Sends a framed bill-split block with the divisor to the touch screen only; an exception
        /// is logged and returns ErroreGenerico.
        /// </summary>
        private StruttureDati.IDMsg VisualizzaContoAllaRomana(ContoAllaRomana spartizione)
        {
            StruttureDati.IDMsg ret = StruttureDati.IDMsg.OK;
            try
            {
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes("*".PadRight(40, '*')));
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes(CommonElements.Centratura("SPARTIZIONE DEL CONTO", 40)));
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes(CommonElements.Centratura("-".PadRight(("SPARTIZIONE DEL CONTO").Length, '-'), 40)));
                // Divisore is shown through its ToString with no formatting.
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes("DIVISONE PER " + spartizione.Divisore.ToString()));
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_2, Encoding.UTF8.GetBytes("*".PadRight(40, '*')));
            }
            catch (Exception ex) { CommonElements.LogErrori(ex.ToString()); ret = IDMsg.ErroreGenerico; }
            return ret;
        }
        /// <summary>
        /// Shows free text lines. Each Msg element goes to display line i+1 on every selected
        /// display, unpadded. Only the first two also reach the touch screen for the cashier and
        /// the fiscal unit for the customer. No channel or cable check is made.
        /// </summary>
        private void VisualizzaMsg(string[] Msg, bool DplCassiere, bool DplCliente)
        {
            // Selected displays are cleared first, so lines not covered by Msg stay blank.
            if (DplCassiere) { _sf.Output.driverDplCassiere.Clear_All(); }
            if (DplCliente) { _sf.Output.driverDplCliente.Clear_All(); }
            // Defaults are blank lines, so with fewer than two messages the touch and fiscal unit
            // get empty second lines; cashier lines use the 35-column touch width.
            string cassiereP1 = string.Empty.PadRight(35);
            string cassiereP2 = string.Empty.PadRight(35);
            // Customer-side lines are padded to the fiscal unit's ColonneDPL, not the customer
            // display width.
            string clienteP1 = string.Empty.PadRight(_sf.Output.driverFPU.ColonneDPL);
            string clienteP2 = string.Empty.PadRight(_sf.Output.driverFPU.ColonneDPL);
            for (int i = 0; i < Msg.Length; i++)
            {
                if (DplCassiere)
                {
                    _sf.Output.driverDplCassiere.SendToDisplay(i + 1, Msg[i], false);
                    // Only indexes 0 and 1 are kept; further messages reach the displays but not
                    // the touch screen or fiscal unit.
                    if (i == 0) { cassiereP1 = Msg[i].PadRight(35); }
                    if (i == 1) { cassiereP2 = Msg[i].PadRight(35); }
                }
                if (DplCliente)
                {
                    _sf.Output.driverDplCliente.SendToDisplay(i + 1, Msg[i], false);
                    if (i == 0) { clienteP1 = Msg[i].PadRight(_sf.Output.driverFPU.ColonneDPL); }
                    if (i == 1) { clienteP2 = Msg[i].PadRight(_sf.Output.driverFPU.ColonneDPL); }
                }
            }
            if (DplCassiere)
            {
                // The cashier pair goes to touch level 1 after the loop, as one 35+CRLF+35 block.
                TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_1, Encoding.UTF8.GetBytes((cassiereP1 + "\r\n" + cassiereP2)));
            }
            if (DplCliente)
            {
                string ret;
                // The customer pair goes to the fiscal unit DPL; ret receives the out value, which
                // is not read.
                _sf.Output.driverFPU.RigaCommentoDPL(clienteP1, 1, out ret);
                _sf.Output.driverFPU.RigaCommentoDPL(clienteP2, 2, out ret);
            }
        }
        /// <summary>
        /// Shows an error message and enters the error sequence. The scanner is blocked and nothing
        /// here unblocks it. The cashier display is cleared before the message, and the touch
        /// screen gets it with a blank second line.
        /// </summary>
        private void VisualizzaErrore(IDMsg Ret, bool AttivaSuono)
        {


            _sf.Input.Scanner.BloccaScanner();
            _sf.Output.driverDplCassiere.Clear_All();
            _sf.Output.driverDplCassiere.SendToDisplay(1, _messaggi.Messaggio(Ret), false);
            TouchScreen.InviaAlTouch(EnumTipo.EventoMacchina, (byte)EnumStatoMacchina.MOSTRA_MSG_LIVELLO_1, Encoding.UTF8.GetBytes((_messaggi.Messaggio(Ret).PadRight(35) + "\r\n" + string.Empty.PadRight(35))));
            // The state is checked before it is overwritten, so the sound plays only when entering
            // the error sequence; a second error while already in Errore stays silent.
            if (AttivaSuono && this._sequenzaAttiva != Sequenze.Errore) { StratoFisico.ErroreAcustico(); }
            // Every call sets the error sequence, whether or not a sound was played.
            this._sequenzaAttiva = Sequenze.Errore;

        }

        #endregion

    }
}
