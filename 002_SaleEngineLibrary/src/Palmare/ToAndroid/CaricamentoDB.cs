/*
 * Builds the archive reply a handheld gets on request: the terminal id is first checked against
 * the registered handhelds, then departments and articles are read and flattened into Dp, with
 * each article's default sale price turned into cents. Any failure sets ErroreCaricamento and puts
 * a message text in AlfaErroreCaricamento instead, so the caller has to test the flag before
 * sending Dp.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using StruttureDati;
using vrcorelib;
using vrdbInterface;

namespace Palmare.ToAndroid
{
    /// <summary>
    /// Archivi per un palmare (messaggio 99): la richiesta è l'id del terminale, che deve essere registrato (messaggio 95).
    /// Risposta: <see cref="Dp"/> in XML, oppure il testo di <see cref="AlfaErroreCaricamento"/>.
    /// </summary>
    public class CaricamentoDB
    {
        public DatiPalmare Dp = new DatiPalmare();
        public bool ErroreCaricamento;
        public string AlfaErroreCaricamento = string.Empty;

        public CaricamentoDB(string idTerminale)
        {
            try
            {
                InterfacciaDB db = new InterfacciaDB();
                IDMsg msg = IDMsg.OK;
                Palmari palmare = new Palmari();
                // Both the call result and msg must be OK. A terminal that is not registered stops
                // here with the message text for msg, and Dp stays empty.
                if (db.LeggiPalmare(idTerminale, ref palmare, ref msg) != InterfacciaDB.RisultatiDB.Ok || msg != IDMsg.OK)
                {
                    ErroreCaricamento = true;
                    AlfaErroreCaricamento = new FileMessaggi().Messaggio(msg);
                    return;
                }
                List<Reparti> reparti = new List<Reparti>();
                List<Articoli> articoli = new List<Articoli>();
                db.ListaReparti(ref reparti, ref msg);
                // Articles are read only if the departments were read, and one check on msg
                // afterwards covers both reads.
                if (msg == IDMsg.OK)
                    db.ListaArticoli(ref articoli, ref msg);
                if (msg != IDMsg.OK)
                {
                    ErroreCaricamento = true;
                    AlfaErroreCaricamento = new FileMessaggi().Messaggio(msg);
                    return;
                }
                Dp.Reparti = reparti.Select(r => new RepartoPalmare { Codice = r.CodiceReparto, Alfa = r.DescrizioneReparto }).ToList();
                // NumeroDecimali null becomes 0. Prezzo is the first price flagged as default,
                // times 100, so 3.50 gives "350". An article with no default price gets "0" from
                // FirstOrDefault.
                Dp.Articoli = articoli.Select(a => new ArticoloPalmare
                {
                    Codice = a.CodiceArticolo,
                    Alfa = a.AlfaArticolo,
                    CodiceReparto = a.CodiceReparto,
                    NumeroDecimali = a.NumeroDecimali ?? 0,
                    Prezzo = Convert.ToInt64(a.PrezziDiVendita.Where(p => p.PrezzoDiVenditaPredefinito).Select(p => p.PrezzoDiVendita).FirstOrDefault() * 100).ToString()
                }).ToList();
            }
            catch (Exception ex)
            {
                // Any exception from the reads or the mapping becomes the error text.
                ErroreCaricamento = true;
                AlfaErroreCaricamento = ex.Message;
            }
        }
    }

    /// <summary>
    /// Reparti e articoli per il palmare; Prezzo in centesimi (prezzo predefinito).
    /// </summary>
    public class DatiPalmare : XmlPalmare
    {
        public List<RepartoPalmare> Reparti = new List<RepartoPalmare>();
        public List<ArticoloPalmare> Articoli = new List<ArticoloPalmare>();
    }

    public class RepartoPalmare
    {
        public string Codice;
        public string Alfa;
    }

    public class ArticoloPalmare
    {
        public string Codice;
        public string Alfa;
        public string CodiceReparto;
        public string Prezzo;
        public int NumeroDecimali;
    }
}
