''' <summary>
''' Stringhe usate da VerificaPeriodica: chiave di cifratura dei dati e percorso/valori di registro (sotto HKLM).
''' </summary>
Public Class LicenzaStringheCriptaggio
    ''' <summary>Chiave 3DES (esadecimale) dei dati di verifica periodica.</summary>
    Public Const CRIPTOKEY As String = "<LICENSE_KEY_VERIFICA_PERIODICA_HEX>"
    Public Const RegSoftwareKey As String = "SOFTWARE"
    Public Const REGKEYVALVOVEX As String = "Vovex"
    Public Const FOLDERCFG As String = "Config"
    ''' <summary>Valore con la data di scadenza cifrata.</summary>
    Public Const KEY As String = "Key"
    ''' <summary>Valore con la password amministratore cifrata.</summary>
    Public Const USER As String = "User"
    ''' <summary>Valore con la domanda segreta cifrata.</summary>
    Public Const KEY2 As String = "Key2"
    ''' <summary>Valore con la risposta segreta cifrata.</summary>
    Public Const USER2 As String = "User2"
End Class
