// Sostituisce l'elenco dei codici tasto emessi dalla tastiera e dal touch screen della cassa.
// Il dispositivo di prova legge da console il nome del tasto: il nome è quello di un membro di questo enum.
namespace VisualRetail.DriverPeriferiche.Tastiere
{
    /// <summary>
    /// Codici dei tasti. I nomi principali sono quelli del dispatcher dei tasti (TransactionActivity.TastieraScanner);
    /// in fondo gli altri nomi con cui gli altri file chiamano gli stessi tasti.
    /// </summary>
    public enum ElencoTastiComando
    {
        Nessun_Tasto = 0,

        #region Cifre

        TslCifra_0,
        TslCifra_1,
        TslCifra_2,
        TslCifra_3,
        TslCifra_4,
        TslCifra_5,
        TslCifra_6,
        TslCifra_7,
        TslCifra_8,
        TslCifra_9,

        #endregion

        #region Tasti funzione

        TslClear,
        TslvAggiornaDB,
        TslvAttivaRicezioneScanner,
        TslvDisattivaRicezioneScanner,
        TslvCentesimiAttivi,
        TslCentesimiDisattivi,
        TslRestitutoSenzaVendita,
        TslvStampaScontrinoArticoliInEsenzioneAttiva,
        TslvStampaScontrinoArticoliInEsenzioneDisattiva,
        TslvConvertiRestoTicketInBAAttiva,
        TslvConvertiRestoTicketInBADisattiva,
        TslvSospendiScontrinoDopoPrecontoAttiva,
        TslvSospendiScontrinoDopoPrecontoDisattiva,
        TslvLimiteImpostaSuRepartiSi,
        TslvLimiteImpostaSuRepartiNo,
        TslvLimiteImpostaSuLiberoSi,
        TslvLimiteImpostaSuLiberoNo,
        TslvNotaCredito,
        TslvScaricoLibero,
        TslvDisattivaFpu,
        TslvClearCifre,
        TslGestTavolo,
        TslvPostazioneOmbrellone,
        TslvIniziaScontrino,
        TslQta,
        TslImpPrezzo,
        TslvScansionePLU,
        TslvImpPrezzoNeg,
        TslImpSconto,
        TslPayMax,
        TslMult,
        TslContanti,
        TslvAttivaClienteAFattura,
        TslvAttivaClienteAScontrino,
        TslvCaricaScontriniDaFatturare,
        TslCorrezione,
        TslReso,
        TslAnnullaScontrino,
        TslOperatore,
        TslPrelievo,
        TslVersamento,
        TslvMovimentoCassetto,
        TslRecuperoCrediti,
        TslVisObiettivo,
        TslMemoria,
        TslApreCassetto,
        TslStrum,
        Tsl_sconto_A,
        Tsl_sconto_B,
        Tsl_maggiorazione_A,
        Tsl_maggiorazione_B,
        TslvImpVoceButtonMod,
        TslvImpostaModificatore,
        TslDividiConto,
        TslForzaLogout,
        TslConto,
        TslvInviaNuoviArticoliAlCentroDiProduzione,
        TslPlu,

        #endregion

        #region Altri tasti

        Virgola,
        Doppio_Zero,
        Cancella,
        Disattiva_Tastiera,
        Timbra_Pax,
        Timbra_Pax_Older,
        Timbra_Elenco_Esclusioni,
        Storna_Pax,
        Storna_Pax_Older,
        PARTIZIONE_CONTO_PER_CONSUMAZIONE,
        CHIUDI_PARTE_DEL_TAVOLO,
        FRAZIONA_UN_PRODOTTO,
        AnnullaPartizioneConto,
        SPOSTA_CONSUMAZIONI_A_NUOVO_TAVOLO,
        BTN_ELIMINA,
        CommandX,

        #endregion

        #region Altri nomi degli stessi tasti

        Zero = TslCifra_0, cZERO = TslCifra_0, Tasto_0 = TslCifra_0, cifra00 = TslCifra_0,
        Uno = TslCifra_1, cUNO = TslCifra_1, Tasto_1 = TslCifra_1, cifra01 = TslCifra_1,
        Due = TslCifra_2, cDUE = TslCifra_2, Tasto_2 = TslCifra_2, cifra02 = TslCifra_2,
        Tre = TslCifra_3, cTRE = TslCifra_3, Tasto_3 = TslCifra_3, cifra03 = TslCifra_3,
        Quattro = TslCifra_4, cQUATTRO = TslCifra_4, Tasto_4 = TslCifra_4, cifra04 = TslCifra_4,
        Cinque = TslCifra_5, cCINQUE = TslCifra_5, Tasto_5 = TslCifra_5, cifra05 = TslCifra_5,
        Sei = TslCifra_6, cSEI = TslCifra_6, Tasto_6 = TslCifra_6, cifra06 = TslCifra_6,
        Sette = TslCifra_7, cSETTE = TslCifra_7, Tasto_7 = TslCifra_7, cifra07 = TslCifra_7,
        Otto = TslCifra_8, cOTTO = TslCifra_8, Tasto_8 = TslCifra_8, cifra08 = TslCifra_8,
        Nove = TslCifra_9, cNOVE = TslCifra_9, Tasto_9 = TslCifra_9, cifra09 = TslCifra_9,
        Clear = TslClear,
        cC = TslClear,

        #endregion
    }
}
