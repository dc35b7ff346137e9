''' <summary>
''' Four window styles, 0 to 3; MwsCritical and MwsExclamation alias ErrorStile and WarningStile.
''' </summary>
Public Enum MessageWindowStyle
    ErrorStile
    MessageStile
    RichiestaConferma
    WarningStile
    MwsCritical = ErrorStile
    MwsExclamation = WarningStile
End Enum
