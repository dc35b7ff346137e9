Imports System.IO
Imports System.Text

Public Class LicenzaLight
    Private _SN As String
    Private licenseFilePath As String
    Public Sub New()
        licenseFilePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Licenza.txt")
        Dim k As String = String.Empty
        InitDefAdapter()
        GetMacAddress(k)
    End Sub

    Public Sub New(ByVal SN As String)
        licenseFilePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Licenza.txt")
        _SN = SN
    End Sub

    Private Sub InitDefAdapter()
        If ConfAdapter.Cfg.Adapter = String.Empty AndAlso RmtLib.NomeAdapter.Count > 0 Then
            ConfAdapter.Cfg.Adapter = RmtLib.NomeAdapter(0)
            ConfAdapter.Save()
        End If
    End Sub


    ' Attiva la chiave
    Function AttivaLicenza(ByVal Key As String, ByRef msgErr As String) As Integer
        Dim result As Integer = 0

        msgErr = String.Empty
        Try
            IO.File.WriteAllText(licenseFilePath, Key)
        Catch ex As Exception
            result = -1
            msgErr = ex.ToString()
        End Try
        Return result
    End Function

    ' controlla la chiave letta dal chiamante rispetto al sn letto all'avvio
    Function CheckLicenza(ByVal KeyInFile As String, ByRef msgErr As String) As Integer
        Dim result As Integer = 0
        msgErr = String.Empty

        Try
            Dim KeyMemoria As String = String.Empty
            result = ElaboraChiave(_SN, KeyMemoria, msgErr)

            'Se è andato tutto bene, esegue il controllo con quella letta
            If result = 0 AndAlso KeyMemoria.CompareTo(KeyInFile) <> 0 Then
                result = -1   'Chiave non Valida
                msgErr = "Licenza non valida"
            End If
        Catch ex As Exception
            result = -1
            msgErr = ex.ToString()
        End Try
        Return result
    End Function


    ' Controlla la licenza prelevando la chiave effettiva
    Function ControllaLicenza(ByRef msgErr As String) As Integer
        Dim result As Integer = 0
        msgErr = String.Empty

        Try
            If Not IO.File.Exists(licenseFilePath) Then
                result = -1   'Chiave non trovata
                msgErr = "Licenza non rilevata"
                Exit Try
            End If

            Dim fileKey As String = File.ReadAllText(licenseFilePath)

            Dim KeyMemoria As String = String.Empty
            result = ElaboraChiave(_SN, KeyMemoria, msgErr)

            'Se è andato tutto bene, esegue il controllo con quella letta da file
            If result = 0 AndAlso KeyMemoria.CompareTo(fileKey) <> 0 Then
                result = -1   'Chiave non Valida
                msgErr = "Licenza non valida"
            End If
        Catch ex As Exception
            result = -1
            msgErr = ex.ToString()
        End Try

        Return result
    End Function

    'Estrae il SN dal sistema
    Private Function GetMacAddress(ByRef sn As String) As Integer
        Dim Token As New List(Of Byte)
        Dim ris As Integer = 0
        sn = String.Empty

        Try
            Dim ascii As ASCIIEncoding = New ASCIIEncoding
            Dim MacStr As String = RmtLib.Mac.Replace("-", String.Empty)
            Dim ProcessorId As String = RmtLib.ProcessorId & "PROCESSOR_ID_SUFFIX"

            Dim arrayMac As Byte() = ascii.GetBytes(MacStr)
            Dim arrayProc As Byte() = ascii.GetBytes(ProcessorId)

            'XOR bit x bit
            For i As Int16 = 0 To MacStr.Length - 1
                Token.Add(arrayMac(i) Xor arrayProc(i))
            Next
            _SN = HexConvert.ToStringa(Token.ToArray())
        Catch ex As Exception
            ris = -1
            sn = ex.ToString
        End Try

        Return ris
    End Function

#Region " Gestione Chiave "

    ' Elabora il codice della licenza
    Function ElaboraChiave(ByVal CodiceInstallazione As String, ByRef Chiave As String, ByRef errMsg As String) As Integer
        Dim result As Integer = 0
        errMsg = String.Empty
        Chiave = String.Empty
        Try
            Dim KeyStr As String = "LIGHT_KEY_PLACEHOLDER"

            ' converte l'array di byte nella Key in caratteri esadecimali e poi lo converte in byte
            Dim bKey() As Byte = HexConvert.ToBytes(KeyStr)

            Dim gc As New GestioneCriptatura

            ' Converte la stringa in esadecimale e poi lo converte in byte
            Dim bCodInstallazione() As Byte = HexConvert.ToBytes(CodiceInstallazione)

            ' Effettua la Xor
            Dim chiaveIntoByte() As Byte = gc.Encrypt(bCodInstallazione, bKey, Nothing)

            Chiave = HexConvert.ToStringa(chiaveIntoByte, False)
        Catch ex As Exception
            result = -1
            errMsg = ex.ToString()
        End Try
        Return result
    End Function

    ' Decripta il codice della licenza
    Function DecriptaChiave(ByVal Chiave As String, ByRef CodiceInstallazione As String, ByRef errMsg As String) As Integer
        Dim result As Integer = 0
        errMsg = String.Empty
        CodiceInstallazione = String.Empty

        Try
            Dim KeyStr As String = "LIGHT_KEY_PLACEHOLDER"

            ' converte l'array di byte nella Key in caratteri esadecimali e poi lo converte in byte
            Dim bKey() As Byte = HexConvert.ToBytes(KeyStr)

            Dim gc As New GestioneCriptatura

            ' Converte la stringa in esadecimale e poi lo converte in byte
            Dim bChiave() As Byte = HexConvert.ToBytes(Chiave)

            ' Effettua la Xor
            Dim CodInstallazioneByte() As Byte = gc.Decrypt(bChiave, bKey, Nothing)

            CodiceInstallazione = HexConvert.ToStringa(CodInstallazioneByte, False)
        Catch ex As Exception
            result = -1
            errMsg = ex.ToString()
        End Try
        Return result
    End Function

#End Region

    Public ReadOnly Property SN() As String
        Get
            Return _SN
        End Get
    End Property

End Class
