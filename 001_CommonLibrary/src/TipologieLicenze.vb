''' <summary>
''' License kinds: negative values mark invalid or inactive, and Demo starts at 0.
''' </summary>
Public Enum TipologieLicenze
    NonValida = -2
    NonAttiva = -1
    Demo
    Light
    Professional
    MagazinoLight
End Enum
