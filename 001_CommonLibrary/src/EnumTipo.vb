''' <summary>
''' Only three distinct values exist: Echoes is 0, Comando is 1 and Controllo is 2. Every other
''' member is an alias of one of them, so BAR equals STRINGA (1), and converting 1 back to text may
''' give any of its names.
''' </summary>
Public Enum EnumTipo
    Echoes
    Comando
    Controllo
    CONTATORI = Echoes
    Mathematics = Echoes
    STRINGA = Comando
    BAR = Comando
    NotificaMessaggio = Comando
    ScannerSeriale = Comando
    ModPluVendSempreAperto = Comando
    DISPLAY_CLIENTE = Comando
    EventoMacchina = Comando
    Descrizione = Comando
    EtichettaTastoFunzione = Comando
    vrTouchScreenVirtuale = Comando
    BOOLEANO = Controllo
    CRITICO = Controllo
    ModPluVendApertura = Controllo
    AttivitàEseguita = Controllo
    Bottone = Controllo
    ACTIVITY = Controllo
    InterfaccePeriferica = Controllo
End Enum
