namespace StruttureDati
{
    #region Righe dello scontrino

    /// <summary>
    /// Validità di una riga dello scontrino. La testata nasce con Modificabile | Memorizzabile | profilo_DGFE_NO | Solo_Non_Fiscale,
    /// che vale 86 ('V'), cioè Valido: lo stesso valore (FlagValidita)86 delle righe nuove.
    /// </summary>
    public enum FlagValidita
    {
        Modificabile = 2,
        Memorizzabile = 4,
        profilo_DGFE_NO = 16,
        Solo_Non_Fiscale = 64,

        /// <summary>Riga valida ('V').</summary>
        Valido = Modificabile | Memorizzabile | profilo_DGFE_NO | Solo_Non_Fiscale,
        VALIDO = Valido,
        Vendita = Valido,
        Scontrino = Valido,
        Attivo = Valido,
        AttivoEliminabile = Valido,

        /// <summary>Riga stornata (correzione o annullo): non conta e si mostra come correzione ('N').</summary>
        NonValidoStorno = 78,
        NonValido = NonValidoStorno,
        CORRETTO = NonValidoStorno,
        VOID = NonValidoStorno,
        Annullato = NonValidoStorno,

        /// <summary>Vuoto reso ('R').</summary>
        Reso = 82,
        /// <summary>Testata di uno scontrino sospeso ('S').</summary>
        Sospeso = 83
    }

    /// <summary>
    /// Stato dello scontrino (Scontrino.StatoScontrinoFiscale). Senza scontrino aperto valgono Nuovo (1), StampaPossibile (6) e Annullato (8).
    /// </summary>
    public enum StatiScontrino
    {
        /// <summary>Scontrino vuoto, appena inizializzato.</summary>
        Nuovo = 1,
        Pronto = Nuovo,
        Attivo = Nuovo,
        SCONTRINO_VISUALIZZATO = Nuovo,
        NumeratoPerReso = Nuovo,
        /// <summary>Righe di vendita inserite.</summary>
        RigheInserite = 2,
        /// <summary>Pagamenti in corso.</summary>
        Pagamenti = 3,
        ChiusuraScontrino = Pagamenti,
        /// <summary>Totale pagato.</summary>
        TotalePagato = 4,
        incassato = TotalePagato,
        /// <summary>Errore della stampante durante la stampa dei pagamenti.</summary>
        ErrStampaPagamenti = 5,
        /// <summary>Pagato: lo scontrino si può stampare.</summary>
        StampaPossibile = 6,
        Fiscalizzato_ECF = StampaPossibile,
        /// <summary>Stampato e chiuso.</summary>
        Chiuso = 7,
        SCONTRINO_CHIUSO = Chiuso,
        conto_chiuso = Chiuso,
        /// <summary>Annullato.</summary>
        Annullato = 8,
        SCONTRINO_ANNULLATO = Annullato,
        NumeratoPerAnnullo = Annullato,
        allineato = 9,
        PassatoConAcconto = 10,
        RichiamatoSospeso = 11
    }

    /// <summary>
    /// Tipo di transazione della testata.
    /// </summary>
    public enum TipoTransazione
    {
        /// <summary>Vendita: apre lo scontrino fiscale.</summary>
        FISCALE = 0,
        Vendita = FISCALE,
        VenditaDalBanco = FISCALE,
        Transazione = FISCALE,
        Finanziaria = FISCALE,
        /// <summary>Nota di credito (storno di uno scontrino).</summary>
        NOTADICREDITO = 1,
        StornoDocumento = NOTADICREDITO,
        Reso = NOTADICREDITO,
        /// <summary>Fattura.</summary>
        FATTURA = 2,
        FATTURA_FINE_MESE = FATTURA,
        RIMBORSOFATTURA = 3,
        /// <summary>Prelievo di cassa.</summary>
        Prelievo = 4,
        CashOUT = Prelievo,
        /// <summary>Versamento di cassa.</summary>
        Versamento = 5,
        CashIN = Versamento,
        Recupero = 6,
        AzzeramentoFPU = 7,
        AzzeramentoStatECR = 8,
        Annullo_SCT = 9,
        Effettuato = 10,
        PagamentoScontrino = 11,
        PrimoPaccoNegativo = 12,
        SecondoPaccoNegativo = 13
    }

    /// <summary>
    /// Tipologia di un pagamento: è il campo Tipologia della forma di pagamento (vrcorelib.Tender, stessa numerazione di Tender.TipologiaDivisa).
    /// </summary>
    public enum TipologiaPagamento
    {
        CONTANTI = 0,
        ASSEGNO = 2,
        TRATTA = 3,
        CARTADICREDITO = 4,
        CARTEBUONOPASTO = 5,
        BUONO = 6,
        VOUCHER = 7,
        /// <summary>Bancomat (Tender.TipologiaDivisa.Bancomat).</summary>
        BANCOMAT = 8,
        /// <summary>Carta prepagata.</summary>
        PrePay = 9,
        TITOLIPAYBOX = 10,
        /// <summary>Non riscosso: resta a credito del cliente.</summary>
        CRED = 11,
        NonRiscosso = CRED,
        Resto = 12,
        ContantiDigitali = 13
    }

    /// <summary>
    /// Tipologia di sconti e maggiorazioni (anche campo Tipologia dei modificatori). 1 e 3 sul subtotale, 2 e 4 sull'ultimo articolo.
    /// </summary>
    public enum TipologiaSconto
    {
        Sconto_a_percentuale = 1,
        Sconto_a_importo = 3,
        ScontoSubTotMinusFlagB = Sconto_a_importo,
        ScontoSubTotMinusFlagC = Sconto_a_percentuale,
        Subtotale = Sconto_a_importo,
        Merce = Sconto_a_percentuale
    }

    /// <summary>
    /// Tipo del movimento di cassetto (campo TipoCausale delle causali).
    /// </summary>
    public enum TipologiaMCC
    {
        MCCPrelievo = 1,
        MCCVersamento = 2
    }

    /// <summary>
    /// Tipologia della carta prepagata (CartaPrepagataSct.TipologiaCarta, un int: 0 a valore, 1 ad articoli).
    /// </summary>
    public static class TipoCartaPrepagata
    {
        public const int SOMMA = 0;
    }

    /// <summary>
    /// Tipologie di articolo con un trattamento proprio (valori di Articoli.Tipologia, come CommonLibrary.TipologieArticoli).
    /// </summary>
    public enum TipologieItems
    {
        Coperto = 8
    }

    #endregion

    #region Tavoli e ombrelloni

    public enum SituazioneTavolo
    {
        LIBERO = 0,
        /// <summary>Conto aperto (file del tavolo occupato).</summary>
        OCCUPATO = 1,
        Occupato = OCCUPATO,
        occupatoInConto = OCCUPATO,
        /// <summary>Preconto stampato (file del preconto).</summary>
        PRECONTO = 2,
        occupatoPreconto = PRECONTO
    }

    public enum SituazioneOmbrellone
    {
        Nessuno = 0,
        Occupato = 1,
        PreConto = 2
    }

    #endregion

    #region Messaggi al touch screen

    /// <summary>Codici dei bottoni del touch screen.</summary>
    public enum TipoBottone
    {
        BottoneLibero = 2,
        PagaElimina = 3
    }

    /// <summary>Comandi di testo del touch (EnumTipo.EventoMacchina): 4 due righe da 35 colonne, 3 una riga della lista.</summary>
    public enum EnumStatoMacchina
    {
        MOSTRA_MSG_LIVELLO_2 = 3,
        MOSTRA_MSG_LIVELLO_1 = 4
    }

    /// <summary>Comandi di testo del touch (EnumTipo.DISPLAY_CLIENTE): come EnumStatoMacchina.</summary>
    public enum DC_OPCODE
    {
        RIGA_DIRIGA = 3,
        DUE_RIGHE = 4
    }

    /// <summary>Contatori del touch (EnumTipo.Mathematics): pezzi (int) e totale (double), come CommonLibrary.TipologieEchoes.</summary>
    public enum EnumOperator
    {
        Assegna_Int = 0,
        Assegna_Double = 1
    }

    /// <summary>Contatori (EnumTipo.CONTATORI, come EnumOperator) e attivazione dei totali (EnumTipo.ACTIVITY) del touch.</summary>
    public enum AL_OPCODE
    {
        CONTATORE_PEZZI = 0,
        CONTATORE_TRANSAZIONE = 1,
        /// <summary>Come CommonLibrary.CmdControllo.AttivazioneDplTotaliTransazione.</summary>
        CANALE_AG = 3
    }

    /// <summary>Attivazione dei totali sul touch (EnumTipo.InterfaccePeriferica): come AL_OPCODE.CANALE_AG.</summary>
    public enum EnumClassePeriferica
    {
        Touch = 3
    }

    #endregion
}
