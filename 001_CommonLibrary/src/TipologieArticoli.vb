''' <summary>
''' Article types 0 to 8; the second set of names aliases the first, so EAN13Pr equals Cod6Prez5
''' (1).
''' </summary>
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
    PLU = Generico
    EAN13Pr = Cod6Prez5
    EAN13 = Cod6Qta5
    EAN8Pr = Cod6Prez6
    EAN8 = Cod6Qta6
    UPCPr = Cod7Prez5
    UPC = Cod7Qta5
    VeggieCard = Gratta_e_Vinci
    ProdottoFresco = Coperto
End Enum
