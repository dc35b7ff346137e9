/*
 * Builds sales and cash-drawer reports from the receipts in a DataCollection's ElencoScontrini.
 * Each Statistica class has a CaricaDati method that walks the receipts and adds their totals into
 * its own lists or fields; with azzera false, a second archive adds onto the results of the first.
 * The LetturaArchivio helpers are shared by every report: they read only valid rows of an exact
 * type, check the header's transaction type, group sales by a key and compute percentages. Every
 * CaricaDati returns 0 on success, or -1 with the exception text in errMsg and in the error log.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace StruttureDati
{
    #region Righe dei rapporti

    /// <summary>
    /// Pezzi e valore venduti di una voce (articolo o reparto).
    /// </summary>
    public abstract class RecordVenduto
    {
        /// <summary>
        /// Decimal because quantities sold by weight are fractional and are added as they are;
        /// Venduto counts a zero quantity as one piece.
        /// </summary>
        public decimal Pezzi { get; set; }
        public decimal Valore { get; set; }
        /// <summary>
        /// A value from 0 to 100 with two decimals, recomputed on every load over all records in
        /// the list, including those kept from earlier loads.
        /// </summary>
        public decimal PercentualeSuValoreTotale { get; set; }
        public bool Stampato { get; set; }
    }

    public class RecordVendutoArticoli : RecordVenduto
    {
        public string CodiceArticolo { get; set; }
        public string AlfaProdotto { get; set; }
    }

    public class RecordVendutoReparto : RecordVenduto
    {
        public string CodiceReparto { get; set; }
        public string AlfaReparto { get; set; }
    }

    public class RecordPagamento
    {
        public string CodicePagamento { get; set; }
        public string AlfaPagamento { get; set; }
        public int NumeroUtilizzi { get; set; }
        public decimal Valore { get; set; }
        public decimal PercentualeSuUtilizziTotali { get; set; }
        public decimal PercentualeSuValoreTotale { get; set; }
        public bool Stampato { get; set; }
    }

    #endregion

    /// <summary>
    /// Letture comuni delle statistiche sugli scontrini dell'archivio (dcwork): contano solo le righe
    /// valide (uno scontrino annullato ha tutte le righe non valide).
    /// </summary>
    internal static class LetturaArchivio
    {
        /// <summary>
        /// Matches the exact type, so subclass rows are left out: the ResomerceSct returns are not
        /// counted as ArticoloSct sales. Cancelled rows (NonValidoStorno) and rows of voided
        /// receipts are skipped.
        /// </summary>
        internal static IEnumerable<T> Righe<T>(Scontrino sct) where T : ItemSct
        {
            return sct.ElementiScontrino.Where(r => r.GetType() == typeof(T) && r.Validita == FlagValidita.Valido).Cast<T>();
        }

        /// <summary>
        /// False when the receipt has no header; otherwise the check uses the last HeaderSct, as
        /// Scontrino.Header returns it.
        /// </summary>
        internal static bool TipoScontrino(Scontrino sct, params TipoTransazione[] tipi)
        {
            return sct.Header != null && tipi.Contains(sct.Header.TipologiaTransazione);
        }

        /// <summary>
        /// Somma pezzi e valore delle righe di vendita valide nella voce che le corrisponde (creata se manca),
        /// poi la percentuale di ogni voce sul valore totale.
        /// </summary>
        internal static void Venduto<R>(List<R> vendite, bool azzera, DataCollection dc, Func<R, ArticoloSct, bool> voce, Func<ArticoloSct, R> nuova) where R : RecordVenduto
        {
            // Without azzera, the pieces and values of this archive add onto the records left by
            // the previous call.
            if (azzera)
                vendite.Clear();
            // All valid sale rows of all receipts, in one sequence.
            foreach (ArticoloSct art in dc.ElencoScontrini.SelectMany(s => Righe<ArticoloSct>(s)))
            {
                // A linear search for each row: the first record whose key matches, as voce
                // decides, gets the row.
                R r = vendite.FirstOrDefault(v => voce(v, art));
                if (r == null)
                    vendite.Add(r = nuova(art));
                // For example, a row of 0.35 kg adds 0.35 pieces, while a row with quantity 0 adds
                // 1.
                r.Pezzi += art.QuantitaVenduta != 0 ? art.QuantitaVenduta : 1;
                r.Valore += art.PrezzoFinale;
            }
            // The total includes every record in the list, so a record kept with azzera false
            // shifts the percentages of the others. For example, values 30 and 70 give 30.00 and
            // 70.00.
            decimal totale = vendite.Sum(v => v.Valore);
            vendite.ForEach(v => v.PercentualeSuValoreTotale = Percentuale(v.Valore, totale));
        }

        internal static decimal Percentuale(decimal parte, decimal totale)
        {
            // A zero total gives 0 instead of dividing by zero. For example, 1 out of 3 gives
            // 33.33; decimal Math.Round with no mode rounds midpoints to even.
            return totale == 0 ? 0 : Math.Round(parte * 100m / totale, 2);
        }
    }

    /// <summary>
    /// Venduto per articolo: pezzi e valore delle righe di vendita valide, per codice articolo.
    /// </summary>
    public class StatisticaVendutoArticolo
    {
        /// <summary>
        /// The list survives between calls; only azzera empties it.
        /// </summary>
        public List<RecordVendutoArticoli> Vendite { get; private set; } = new List<RecordVendutoArticoli>();

        /// <summary>
        /// Calcola la statistica dagli scontrini; azzera toglie i dati di un calcolo precedente. 0 se calcolata.
        /// </summary>
        public int CaricaDati(bool azzera, DataCollection dc, ref string errMsg)
        {
            try
            {
                // Groups by article code. The description comes from the first row seen for that
                // code, and a null description is stored as empty.
                LetturaArchivio.Venduto(Vendite, azzera, dc, (v, art) => v.CodiceArticolo == art.CodiceArticolo,
                    art => new RecordVendutoArticoli() { CodiceArticolo = art.CodiceArticolo, AlfaProdotto = art.DescrizioneArticolo ?? string.Empty });
                return 0;
            }
            catch (Exception ex)
            {
                errMsg = ex.ToString();
                CommonElements.LogErrori("StatisticaVendutoArticolo: " + errMsg);
                return -1;
            }
        }
    }

    /// <summary>
    /// Venduto per reparto: pezzi e valore delle righe di vendita valide, per reparto.
    /// </summary>
    public class StatisticaVendutoReparti
    {
        public List<RecordVendutoReparto> Vendite { get; private set; } = new List<RecordVendutoReparto>();

        public int CaricaDati(bool azzera, DataCollection dc, ref string errMsg)
        {
            try
            {
                // Groups by department code, in the same way as the article report.
                LetturaArchivio.Venduto(Vendite, azzera, dc, (v, art) => v.CodiceReparto == art.CodiceReparto,
                    art => new RecordVendutoReparto() { CodiceReparto = art.CodiceReparto, AlfaReparto = art.DescrizioneReparto ?? string.Empty });
                return 0;
            }
            catch (Exception ex)
            {
                errMsg = ex.ToString();
                CommonElements.LogErrori("StatisticaVendutoReparti: " + errMsg);
                return -1;
            }
        }
    }

    /// <summary>
    /// Pagamenti incassati sulle vendite e riscossioni dei crediti, per forma di pagamento.
    /// Prelievi e versamenti di cassa non sono incassi.
    /// </summary>
    public class StatisticaPagamenti
    {
        /// <summary>
        /// Payments from sales and from any other receipt type that is not a cash movement or a
        /// credit recovery, including receipts with no header.
        /// </summary>
        public List<RecordPagamento> Pagamenti { get; private set; } = new List<RecordPagamento>();
        /// <summary>
        /// Payments of Recupero receipts, kept apart so they do not mix with the sales takings.
        /// </summary>
        public List<RecordPagamento> RiscossioneCrediti { get; private set; } = new List<RecordPagamento>();
        /// <summary>Credito ancora da riscuotere (dal database).</summary>
        public decimal CreditoResiduo { get; set; }

        public int CaricaDati(bool azzera, DataCollection dc, ref string errMsg)
        {
            try
            {
                if (azzera)
                {
                    Pagamenti.Clear();
                    RiscossioneCrediti.Clear();
                }
                foreach (Scontrino sct in dc.ElencoScontrini)
                {
                    // Cash deposits and withdrawals are skipped entirely: they are drawer
                    // movements, not takings.
                    if (LetturaArchivio.TipoScontrino(sct, TipoTransazione.CashIN, TipoTransazione.CashOUT))
                        continue;
                    bool recupero = LetturaArchivio.TipoScontrino(sct, TipoTransazione.Recupero);
                    List<RecordPagamento> elenco = recupero ? RiscossioneCrediti : Pagamenti;
                    // After the loop, r is the record of the receipt's last payment row, and
                    // contanti is the record of its first cash payment. Both stay null if the
                    // receipt has no valid payments, and then no change is subtracted.
                    RecordPagamento r = null, contanti = null;
                    foreach (PagamentoSct pag in LetturaArchivio.Righe<PagamentoSct>(sct))
                    {
                        r = elenco.FirstOrDefault(p => p.CodicePagamento == pag.CodicePagamento);
                        if (r == null)
                            elenco.Add(r = new RecordPagamento() { CodicePagamento = pag.CodicePagamento, AlfaPagamento = pag.DescrizionePagamento ?? string.Empty });
                        // Counts payment rows, not receipts: a receipt paid with two card rows
                        // adds 2.
                        r.NumeroUtilizzi++;
                        r.Valore += pag.AmmontarePagamento;
                        if (pag.TipoPagamento == TipologiaPagamento.CONTANTI && contanti == null)
                            contanti = r;
                    }
                    // Il resto di una vendita si dà in contanti: l'incassato è al netto del resto
                    // (nel recupero crediti il "resto" è l'importo stesso, tutto incassato).
                    if (!recupero && (contanti ?? r) != null)
                        (contanti ?? r).Valore -= LetturaArchivio.Righe<TrailerSct>(sct).Sum(t => t.Resto);
                }
                // Percentages are computed separately for each list, so each list totals about
                // 100.
                foreach (List<RecordPagamento> elenco in new[] { Pagamenti, RiscossioneCrediti })
                {
                    int utilizzi = elenco.Sum(p => p.NumeroUtilizzi);
                    decimal totale = elenco.Sum(p => p.Valore);
                    elenco.ForEach(p =>
                    {
                        p.PercentualeSuUtilizziTotali = LetturaArchivio.Percentuale(p.NumeroUtilizzi, utilizzi);
                        p.PercentualeSuValoreTotale = LetturaArchivio.Percentuale(p.Valore, totale);
                    });
                }
                return 0;
            }
            catch (Exception ex)
            {
                errMsg = ex.ToString();
                CommonElements.LogErrori("StatisticaPagamenti: " + errMsg);
                return -1;
            }
        }
    }

    /// <summary>
    /// Riepilogo incassi: articoli fiscali ed esenti, resi, sconti, maggiorazioni, incasso; movimenti
    /// del cassetto per forma di pagamento e contenuto del cassetto (contanti incassati meno resto,
    /// più versamenti, meno prelievi).
    /// </summary>
    public class StatisticaRiepilogativa
    {
        /// <summary>
        /// The totals keep their values between calls. Only azzera sets them back to zero, so with
        /// azzera false each load adds onto the previous one.
        /// </summary>
        public decimal TotaleArticoliFiscali { get; private set; }
        public decimal TotaleArticoliEsenzione { get; private set; }
        public decimal TotaleResi { get; private set; }
        public decimal TotaleSconti { get; private set; }
        public decimal TotaleMaggiorazioni { get; private set; }
        public decimal TotaleIncasso { get; private set; }
        public decimal TotaleCassetto { get; private set; }
        public Dictionary<string, decimal> PrelieviCassetto { get; private set; } = new Dictionary<string, decimal>();
        public Dictionary<string, decimal> VersamentiCassetto { get; private set; } = new Dictionary<string, decimal>();

        public int CaricaDati(bool azzera, DataCollection dc, out string errMsg)
        {
            errMsg = string.Empty;
            try
            {
                if (azzera)
                {
                    TotaleArticoliFiscali = TotaleArticoliEsenzione = TotaleResi = TotaleSconti = TotaleMaggiorazioni = TotaleIncasso = TotaleCassetto = 0;
                    PrelieviCassetto.Clear();
                    VersamentiCassetto.Clear();
                }
                // Net cash of this load only; it is added to TotaleCassetto once, at the end.
                decimal contanti = 0;
                foreach (Scontrino sct in dc.ElencoScontrini)
                {
                    foreach (ArticoloSct art in LetturaArchivio.Righe<ArticoloSct>(sct))
                    {
                        // The exempt VAT rates, as CommonElements.EsenzioneIVA judges them, go
                        // apart from the fiscal total.
                        if (CommonElements.EsenzioneIVA(art.AliquotaIva))
                            TotaleArticoliEsenzione += art.PrezzoFinale;
                        else
                            TotaleArticoliFiscali += art.PrezzoFinale;
                    }
                    TotaleResi += LetturaArchivio.Righe<ResomerceSct>(sct).Sum(r => r.PrezzoFinale);
                    TotaleSconti += LetturaArchivio.Righe<ScontoSct>(sct).Sum(s => s.TotaleSconto);
                    TotaleMaggiorazioni += LetturaArchivio.Righe<MaggiorazioneSct>(sct).Sum(m => m.TotaleMaggiorazione);

                    bool prelievo = LetturaArchivio.TipoScontrino(sct, TipoTransazione.CashOUT);
                    // Deposits and withdrawals count only toward the drawer. Their articles,
                    // returns, discounts and surcharges are still added above, like those of any
                    // other receipt.
                    if (prelievo || LetturaArchivio.TipoScontrino(sct, TipoTransazione.CashIN))
                    {
                        Dictionary<string, decimal> movimenti = prelievo ? PrelieviCassetto : VersamentiCassetto;
                        foreach (MovimentoCassettoSct mov in LetturaArchivio.Righe<MovimentoCassettoSct>(sct))
                        {
                            // Movements are grouped by the description of their cause; a null
                            // description becomes the empty key.
                            string tipo = mov.DescrizioneCausale ?? string.Empty;
                            movimenti[tipo] = (movimenti.ContainsKey(tipo) ? movimenti[tipo] : 0) + mov.AmmontarePagamento;
                            // A withdrawal lowers the cash in the drawer and a deposit raises it.
                            // For example, a deposit of 100 and a withdrawal of 30 add 70.
                            contanti += prelievo ? -mov.AmmontarePagamento : mov.AmmontarePagamento;
                        }
                    }
                    else
                    {
                        // Nel recupero crediti il "resto" è l'importo stesso: tutto resta nel cassetto.
                        contanti += LetturaArchivio.Righe<PagamentoSct>(sct).Where(p => p.TipoPagamento == TipologiaPagamento.CONTANTI).Sum(p => p.AmmontarePagamento)
                                  - (LetturaArchivio.TipoScontrino(sct, TipoTransazione.Recupero) ? 0 : LetturaArchivio.Righe<TrailerSct>(sct).Sum(t => t.Resto));
                    }
                }
                // Recomputed from the totals gathered so far, so it holds even when loads
                // accumulate. For example, 100 fiscal + 10 exempt − 5 returns − 3 discounts + 2
                // surcharges gives 104.
                TotaleIncasso = TotaleArticoliFiscali + TotaleArticoliEsenzione - TotaleResi - TotaleSconti + TotaleMaggiorazioni;
                TotaleCassetto += contanti;
                return 0;
            }
            catch (Exception ex)
            {
                errMsg = ex.ToString();
                CommonElements.LogErrori("StatisticaRiepilogativa: " + errMsg);
                return -1;
            }
        }
    }

    /// <summary>
    /// Incassi per tipo di scontrino (scontrini fiscali, fatture, rimborsi, note di credito): numero di
    /// scontrini e totale (chiusura dello scontrino). I tipi che non sono incassi hanno nome vuoto e non si stampano.
    /// </summary>
    public class StatisticaSuddivisioneIncassi
    {
        /// <summary>
        /// One group of receipts of the same transaction type.
        /// </summary>
        public class Raggruppamento
        {
            public string AlfaTipoTransazione { get; set; }
            public int NumeroScontrini { get; set; }
            public decimal TotaleVendite { get; set; }
        }

        /// <summary>
        /// One entry for each transaction type met. Types with no name still get an entry, with an
        /// empty AlfaTipoTransazione.
        /// </summary>
        public Dictionary<TipoTransazione, Raggruppamento> DatiDiVendita { get; private set; } = new Dictionary<TipoTransazione, Raggruppamento>();

        /// <summary>
        /// Only these four types get a label; any other type returns an empty string.
        /// </summary>
        private static string Nome(TipoTransazione tipo)
        {
            if (tipo == TipoTransazione.FISCALE) return "SCONTRINI FISCALI";
            if (tipo == TipoTransazione.FATTURA) return "FATTURE";
            if (tipo == TipoTransazione.RIMBORSOFATTURA) return "RIMBORSI FATTURA";
            if (tipo == TipoTransazione.NOTADICREDITO) return "NOTE DI CREDITO";
            return string.Empty;
        }

        public int CaricaDati(bool azzera, DataCollection dc, out string errMsg)
        {
            errMsg = string.Empty;
            try
            {
                if (azzera)
                    DatiDiVendita.Clear();
                // Contano gli scontrini con righe valide oltre testata e chiusura: non gli annullati né
                // lo scontrino vuoto registrato all'avvio della cassa.
                foreach (Scontrino sct in dc.ElencoScontrini.Where(s => s.Header != null
                    && s.ElementiScontrino.Any(r => r.Validita == FlagValidita.Valido && !(r is HeaderSct) && !(r is TrailerSct))))
                {
                    TipoTransazione tipo = sct.Header.TipologiaTransazione;
                    if (!DatiDiVendita.ContainsKey(tipo))
                        DatiDiVendita.Add(tipo, new Raggruppamento() { AlfaTipoTransazione = Nome(tipo) });
                    DatiDiVendita[tipo].NumeroScontrini++;
                    // Adds the TotaleTransazione of the receipt's valid trailers. A receipt
                    // without a valid trailer is counted but adds 0 to the total.
                    DatiDiVendita[tipo].TotaleVendite += LetturaArchivio.Righe<TrailerSct>(sct).Sum(t => t.TotaleTransazione);
                }
                return 0;
            }
            catch (Exception ex)
            {
                errMsg = ex.ToString();
                CommonElements.LogErrori("StatisticaSuddivisioneIncassi: " + errMsg);
                return -1;
            }
        }
    }
}
