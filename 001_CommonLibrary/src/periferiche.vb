''' <summary>
''' Byte codes for peripherals: Stampante is set to 3 explicitly, and LoginScreen and
''' AlertContoScreen follow msgDialog as 7 and 8.
''' </summary>
Public Enum periferiche As Byte
    Nessuna
    Tastiera
    Scanner
    DisplayCassiere = 4
    DisplayCliente = 5
    Stampante = 3
    msgDialog = 6
    LoginScreen
    AlertContoScreen
End Enum
