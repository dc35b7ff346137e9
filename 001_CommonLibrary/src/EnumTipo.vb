Public Enum EnumTipo
    Echoes
    Comando
    Controllo
End Enum
