using Centrossartor;
using StruttureDati;
using vr.Utils;
using VRMoney;
using vrcorelib;
using Vrdbms;
using vrdbInterface;
using vrmoney.BancaRemota;
using vrmoney.BancaRemota.SIA;
using vrMoneyPalmareUtilita;

namespace SaleEngineLibrary
{
    public partial class TransactionActivity
    {
        /// <summary>
        /// Errore is pinned at -1, so Nessuna takes 0 and the rest count up from 1; reordering
        /// members changes stored values.
        /// </summary>
        public enum Sequenze { Errore = -1, Nessuna, AttivazioneOperatore, DisattivazioneOperatore, Correzione, CashIN, CashOUT, Reso, Recupero_crediti }
    }
}
