''' <summary>
''' Esempio della libreria comune: ogni lavoro una volta, su valori fissi (il testo del messaggio TLV
''' si può dare come primo argomento).
''' </summary>
Module Program
    Sub Main(args As String())
        Dim testo As String = If(args.Length > 0, args(0), "TOTALE 12,50")

        ' Messaggio TLV: impacchettato, spezzato in due, ricomposto e accodato
        Dim frame = New EntitaBuffer(CByte(EnumTipo.Comando), periferiche.DisplayCassiere, 0, Encoding.UTF8.GetBytes(testo)).ToSendTLV()
        Console.WriteLine("TLV: " & HexConvert.ToStringa(frame))
        Dim r As New TLVRiassemblatore()
        r.Add(frame, 0, 3)
        Console.WriteLine("TLV dopo 3 byte: " & If(r.GetMessate() Is Nothing, "incompleto", "completo"))
        r.Add(frame, 3, frame.Length - 3)
        Dim coda As New ListaEntitaBuffer()
        coda.Add(EntitaBuffer.ParseTLV(r.GetMessate()))
        Dim e = coda.Decoda()
        Console.WriteLine("TLV ricomposto: tipo {0}, periferica {1}, dati ""{2}""", e.Tipo, e.Periferica, Encoding.UTF8.GetString(e.Buffer.ToArray()))

        ' Esadecimale
        Dim hex = HexConvert.ToStringa(Encoding.ASCII.GetBytes("CASSA"), False)
        Console.WriteLine("Hex: CASSA -> {0} -> {1}", hex, Encoding.ASCII.GetString(HexConvert.ToBytes("0X" & hex.ToUpper())))

        ' 3DES con una chiave inventata
        Dim chiave = HexConvert.ToBytes("00112233445566778899aabbccddeeff0011223344556677")
        Dim g As New GestioneCriptatura()
        Dim cifrato = g.Encrypt(Encoding.ASCII.GetBytes("SEGRETO!"), chiave, Nothing)
        Console.WriteLine("3DES: SEGRETO! -> {0} -> {1}", HexConvert.ToStringa(cifrato, False), Encoding.ASCII.GetString(g.Decrypt(cifrato, chiave, Nothing)))

        ' Scheda di rete e licenze palmari, salvate accanto al programma e rilette
        ConfAdapter.Cfg.Adapter = "eth0"
        ConfAdapter.Save()
        Console.WriteLine("ConfAdapter: " & CType(ConfAdapter.Leggi(), ConfAdapter).Adapter)
        Dim msg As String = String.Empty
        Dim palmari As New LicenzaPalmari() With {.NumeroLicenze = 3}
        LicenzaPalmari.Salva("SN", palmari, msg)
        LicenzaPalmari.Carica("SN", palmari, msg)
        Console.WriteLine("LicenzaPalmari: {0} terminali", palmari.NumeroLicenze)

        ' Indirizzi IP e processi
        Console.WriteLine("ValidaIp 192.168.1.10: {0}; 300.1.1.1: {1}", RmtLib.ValidaIp("192.168.1.10"), RmtLib.ValidaIp("300.1.1.1"))
        Console.WriteLine("Processi: " & RmtLib.VediProcessi())

        ' Licenza: le chiavi sono segnaposto, nessuna licenza è valida
        Dim licenze As New GestoreLicenze()
        Console.WriteLine("Licenza: {0}, ristorazione: {1}, stampante fiscale: {2}", licenze.TipoLicenza, licenze.AlfaStatoLicenzaRisto, licenze.UtilizzaFiscalPrinter)
    End Sub
End Module
