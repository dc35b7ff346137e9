''' <summary>
''' Control command codes stored in one byte, numbered 0 through 5 in declaration order.
''' </summary>
Public Enum CmdControllo As Byte
    Chiudi = 0
    ClearAllEchoes
    ClearEchoFpu
    AttivazioneDplTotaliTransazione
    EndTransaction
    ReloadMainScreen
End Enum
