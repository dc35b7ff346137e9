Public Enum TipologieArticoli
    Generico
    Cod6Prez5
    Cod6Qta5
    Cod6Prez6
    Cod6Qta6
    Cod7Prez5
    Cod7Qta5
    Gratta_e_Vinci
    Coperto
End Enum
