/*
 * Holds the result and message codes shared across the library, where 0 means success and every
 * other value is also the key of a line in Messaggi.txt. FileMessaggi.Messaggio casts the code to
 * int and looks that number up. When the file has no line for it, it returns "Messaggio" followed
 * by the number, so a missing ErroreGenerico text shows "Messaggio 99999". Codes are grouped in
 * numeric bands: 100s for sales, 300s for the operator, 400s for screen texts and 600s for tables
 * and networked tills. Device driver ints are cast straight to this type, and such a cast does not
 * check the value, so a driver code with no named member passes through unchanged.
 */
namespace StruttureDati
{
    /// <summary>
    /// Codici dei messaggi e degli esiti. 0 = nessun errore; il testo di ogni codice sta in Messaggi.txt (FileMessaggi).
    /// I codici restituiti dai driver delle periferiche (int) sono convertiti direttamente in IDMsg.
    /// </summary>
    public enum IDMsg
    {
        #region Nessun errore

        /// <summary>
        /// Zero is also default(IDMsg), so a result field that is never assigned reads as OK.
        /// </summary>
        OK = 0,

        #endregion

        #region Sequenze e dati impostati

        /// <summary>
        /// These numbers are the keys of the Messaggi.txt lines, so renumbering a member silently
        /// pairs it with another message's text.
        /// </summary>
        SequenzaProgrammaErrata = 2,
        MSG_NULL = 3,
        MSG_CODICE_PLU_ERRATO = 4,
        RapportoConScontrinoInCorso = 5,
        /// <summary>Numero impostato vuoto, non numerico o non positivo.</summary>
        Formato_dati_errato = 6,
        EMAN_Errore_32_bit = 7,
        ScontrinoNonAttivo = 8,
        OperazioneNonAbilitata = 9,
        MSG_BUONO_TROPPO_CASH = 10,
        /// <summary>
        /// Members with the same value would share one text and compare equal, so a new code needs
        /// a number not yet used here.
        /// </summary>
        Reso = 27,
        NessunArticoloNelloScontrino = 37,

        #endregion

        #region Vendita

        ArticoloDisabilitato = 101,
        ArticoloNonDisponibile = 102,
        QtRichNonDisponibile = 103,
        UnitaAmmessaSuProdottoPesoVariabile = 104,
        ImpostazionePrezzoManuale = 105,
        ArticoloScaduto = 106,
        ArticoloInFuoriVendita = 107,
        PrezzoRichiesto = 108,
        PrezzoSuperiore = 109,
        /// <summary>Avviso: l'articolo è stato venduto ma la giacenza è sotto scorta.</summary>
        AvvisoQtaNonDisponibile110 = 110,
        VarianteNonApplicabile = 111,
        VarianteGiaApplicata = 112,
        SceltaNonDisponibile = 113,
        ImportoScontoNonValido = 114,
        ValoreScontoSuperioreSubtotale = 115,
        ImportoMaggiorazioneNonValido = 116,
        OperazioneNonAbilitataSubtZero = 117,
        TenderPrelievoCassaNonAbilitato = 118,
        ClienteFatturaObbligatoMancante = 119,
        ImpossibileScriverRecord = 120,
        NESSUNA_FATTURA_DA_EMETTERE = 121,
        ERR_LETTURA_SCONTRINO = 122,
        /// <summary>Importo da impostare prima del tasto.</summary>
        MSG_SCONTRINO_FORCE_PRC = 203,
        NessunImportoDaPagareConCarta = 205,

        #endregion

        #region Operatore

        Operatore = 300,
        Codice_operatore = 301,
        Operatore_già_attivo = 302,
        MSG_CASSIERE_DEL_TURNO = 303,
        MSG_VCASSALOGIN = 304,
        Attivoin = 305,
        MSG_CASSA_ENTER = 306,
        TerminatoDa = 308,

        #endregion

        #region Testi a video

        MSG_BENVENUTO = 400,
        MSG_INSERIREARTICOLO = 401,
        AttenderePrego = 402,
        InizioSct = 403,
        Tot_Pagato = 404,
        DaPagare = 405,
        Resto = 406,
        Righe = 407,
        IntestarsiAl = 408,
        Annullato = 409,
        ConSospeso = 410,
        EVENTO_DI_CORREZIONE = 411,
        RICHIAMO_SCONTRINO = 412,
        PronunciaScontrino = 413,
        KitchenPrinterDisconnesso = 414,
        AperturaCassetto = 415,
        AperturaCassettoNonPermessa = 416,
        VISURESTO = 417,
        Giorni_ = 418,
        /// <summary>
        /// The setting texts come in pairs at consecutive values: the enabled text is on the even
        /// number and the disabled one on the next odd number, from 420/421 to 430/431.
        /// </summary>
        Utilizzo_modif_prezzo_repartoAttivo = 420,
        Utilizzo_modif_prezzo_repartoDisattivo = 421,
        Utilizzo_modif_prezzo_liberoAttivo = 422,
        Utilizzo_modif_prezzo_liberoDisattivo = 423,
        Decimali_in_immissione_prezziAttivo = 424,
        Decimali_in_immissione_prezziDisattivo = 425,
        ConvBuonoAcquistoResiduoAttiva = 426,
        ConvBuonoAcquistoResiduoDisattiva = 427,
        StampaArticoliInEsenzioneAttiva = 428,
        StampaArticoliInEsenzioneDisattiva = 429,
        SospendiScontrinoAttiva = 430,
        SospendiScontrinoDisattiva = 431,

        #endregion

        #region Periferiche

        /// <summary>Display cliente non aperto o non collegato.</summary>
        Errore_MancanzaComunicazioneDisplay = 500,

        #endregion

        #region Tavoli, palmari e casse in rete

        TAVOLO_GIA_ATTIVO = 600,
        Ombrellone_occupato = 601,
        ImpossibileLiberareTavoloInServerRemoto = 602,
        INVIO_SOSPENSIONE_IN_CORSO = 603,
        ERR_INVIO_SOSPENSIONE = 604,
        ERR_RICEZIONE_DATI = 605,
        PalmareNonTrovato = 610,
        ErroreTerminaleNonRegistrato = 611,
        LicenzaRistoranteInsufficienteTerminali = 612,
        SLAVE_NON_REGISTRATA = 613,
        SLAVE_REGISTRATA = 614,

        #endregion

        #region Modificatori, movimenti di cassa e carte prepagate

        Sconto = 901,
        Maggiorazione = 904,
        ArticoloEsenteIva = 908,
        ValoreModificatoreNonValido = 909,
        Uscita_Cassa = 6004,
        Entrata_Cassa = 6005,
        Recupero_credito = 6006,
        /// <summary>
        /// Prepaid card results sit above the 9999 range, so they never collide with the bands used
        /// for sales and tables.
        /// </summary>
        CartaPrepagataGiaUtilizzata = 10102,
        CartaPrepagataSenzaCredito = 10103,

        #endregion

        #region Errori generali

        /// <summary>
        /// The highest values are the general fallbacks, and ErroreGenerico is the code returned
        /// when an exception is caught.
        /// </summary>
        MSG_FUNZIONE_NON_DISPONIBILE = 99997,
        OperazioneNonConsentita = 99998,
        /// <summary>Errore imprevisto (eccezione).</summary>
        ErroreGenerico = 99999,

        #endregion
    }
}
