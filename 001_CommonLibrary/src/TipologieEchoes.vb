''' <summary>
''' Echo kinds: ContatorePezzi is 0 and TotaleTransazione is 1.
''' </summary>
Public Enum TipologieEchoes
    ContatorePezzi
    TotaleTransazione
End Enum
