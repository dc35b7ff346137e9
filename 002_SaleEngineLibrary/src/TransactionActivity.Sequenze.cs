/*
 * Nests in the transaction activity an enum naming its sequence kinds, with Errore fixed at -1 so
 * the others count up from 0.
 */
using StruttureDati;
using vrcorelib;
using vrdbInterface;

namespace SaleEngineLibrary
{
    public partial class TransactionActivity
    {
        public enum Sequenze { Errore = -1, Nessuna, AttivazioneOperatore, DisattivazioneOperatore, Correzione, CashIN, CashOUT, Reso, Recupero_crediti,
            Vendita, ImpostaMoltiplicazione, ImpostaPrezzo, Sconto, Maggiorazione, ProductSearch, CreaClientePerFattura, ImpostaScontoPerc, Buoni, NoteFineScontrino, StoricoScontrini,
            /// <summary>
            /// Nulla aliases Nessuna, so both equal 0.
            /// </summary>
            Nulla = Nessuna }
    }
}
