using System;

namespace vrcorelib
{
    /// <summary>
    /// Forma di pagamento. Tipologia ha la stessa numerazione di StruttureDati.TipologiaPagamento.
    /// </summary>
    public class Tender
    {
        /// <summary>
        /// Tipologia vista come divisa: stessi valori di TipologiaPagamento (Valuta = CONTANTI, CartaDiCredito = CARTADICREDITO,
        /// BuoniPasto = CARTEBUONOPASTO, AltriPagamenti = BUONO, Voucher = VOUCHER); Bancomat usa il valore libero 8.
        /// </summary>
        public enum TipologiaDivisa
        {
            Valuta = 0,
            CartaDiCredito = 4,
            BuoniPasto = 5,
            AltriPagamenti = 6,
            Voucher = 7,
            Bancomat = 8
        }

        public string CodiceTender { get; set; }
        public string AlfaTender { get; set; }
        public byte Tipologia { get; set; }
    }

    /// <summary>
    /// Causale di un movimento di cassetto (prelievo o versamento) con la forma di pagamento usata.
    /// </summary>
    public class CausaliCassetto
    {
        public int id { get; set; }
        public string AlfaCausale { get; set; }
        public string CodiceTender { get; set; }
        /// <summary>Valore di StruttureDati.TipologiaMCC.</summary>
        public byte TipoCausale { get; set; }
    }

    /// <summary>
    /// Sconto o maggiorazione programmati: Segno "-" è uno sconto, Tipologia è una StruttureDati.TipologiaSconto.
    /// </summary>
    public class Modificatori
    {
        public string Codice { get; set; }
        public string Descrizione { get; set; }
        public int Tipologia { get; set; }
        public string Segno { get; set; }
        /// <summary>Valore fisso; se diverso da zero sostituisce quello digitato.</summary>
        public decimal ValorePredefinito { get; set; }
    }
}
