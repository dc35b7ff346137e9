Public Enum MessageWindowStyle
    ErrorStile
    MessageStile
    RichiestaConferma
    WarningStile
End Enum
