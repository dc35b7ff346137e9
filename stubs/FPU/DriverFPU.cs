// Sostituisce: il tipo dei driver della stampante fiscale (StratoFisico.Output.driverFPU), con i
// tipi dei suoi parametri. Unica implementazione qui: DriverFPUEmulatore.
using System;

namespace VisualRetail.DriverPeriferiche.FPU
{
    /// <summary>Forma di pagamento per la stampante fiscale.</summary>
    public enum TipoPagamento { CONTANTI, ASSEGNO, BUONO }

    /// <summary>Modo di azzeramento delle statistiche.</summary>
    public enum TagClearStats
    {
        /// <summary>Stampa le statistiche, poi le azzera.</summary>
        StampaStat
    }

    /// <summary>
    /// Driver della stampante fiscale. Ogni metodo int ritorna 0 se tutto OK, altrimenti un codice
    /// di errore: da 1 a -20 codici del driver (testo in errMsg), gli altri sono codici IDMsg.
    /// </summary>
    public abstract class DriverFPU
    {
        #region Caratteristiche
        public abstract int ColonneFPUSctFiscale { get; }
        public abstract int ColonneFPUSctNonFiscale { get; }
        /// <summary>Colonne del display della stampante.</summary>
        public abstract int ColonneDPL { get; }
        /// <summary>Vero se la stampante accetta vendite a prezzo zero.</summary>
        public abstract bool CanSaleZeroPluValue { get; }
        #endregion

        #region Servizio
        public abstract int Software_Reset(ref string errMsg);
        public abstract int StatusRequest(ref string errMsg);
        public abstract int InizializzaSettaggi(ref string errMsg);
        public abstract int ProgrammazioneRagioneSociale(string[] righe, ref string errMsg);
        public abstract int LeggiDataOra(ref DateTime dataOra, ref string errMsg);
        public abstract int AperturaCassetto(ref string errMsg);
        public abstract int RigaCommentoDPL(string testo, int riga, out string errMsg);
        public abstract int NumeroUltimoScontrinoFiscale(ref int numero, ref string errMsg);
        public abstract int NumeroUltimoScontrinoFattura(ref int numero, ref string errMsg);
        #endregion

        #region Documenti fiscali
        public abstract int InizioVendita(string[] note, ref string errMsg);
        public abstract int InizioFattura(string[] note, string partitaIva, string codiceFiscale, string ragioneSociale, string indirizzo, string cap, string citta, string provincia, string nazionalita, ref string errMsg);
        public abstract int InizioNotaDiCredito(ref string errMsg);
        public abstract int Vendita(string descrizione, decimal importo, decimal aliquota, ref string errMsg);
        public abstract int ResoMerce(string descrizione, decimal importo, decimal aliquota, ref string errMsg);
        public abstract int ItemNotaDiCredito(string descrizione, decimal importo, decimal aliquota, ref string errMsg);
        public abstract int Sconto(string descrizione, decimal importo, decimal aliquota, ref string errMsg);
        public abstract int Maggiorazione(string descrizione, decimal importo, decimal aliquota, ref string errMsg);
        public abstract int DatiScontrinoParlante(string partitaIva, string codiceFiscale, ref string errMsg);
        public abstract int RigaCommento(string riga, ref string errMsg);
        public abstract int Pagamento(TipoPagamento tipo, string descrizione, decimal importo, ref string errMsg);
        public abstract int ChiusuraScontrino(ref string errMsg);
        #endregion

        #region Prelievi e versamenti
        public abstract int BeginCashOut(ref string errMsg);
        public abstract int Prelievo(TipoPagamento tipo, string descrizione, decimal importo, ref string errMsg);
        public abstract int EndCashOut(ref string errMsg);
        public abstract int BeginCashIN(ref string errMsg);
        public abstract int Versamento(TipoPagamento tipo, string descrizione, decimal importo, ref string errMsg);
        public abstract int EndCashIN(ref string errMsg);
        #endregion

        #region Documenti non fiscali
        public abstract int AperturaDocumentoNonFiscale(ref string errMsg);
        public abstract int RigaSctNonFiscale(string riga, ref string errMsg);
        public abstract int ChiusuraDocumentoNonFiscale(ref string errMsg);
        #endregion

        #region Rapporti
        public abstract int LetturaGiornaliera(out string errMsg);
        public abstract int ChiusuraGiornaliera(bool azzeraStatistiche, out string errMsg);
        public abstract int StampaStatistiche(out string errMsg);
        public abstract int AzzeraStatistiche(TagClearStats modo, out string errMsg);
        #endregion
    }
}
