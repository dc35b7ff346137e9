Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Net.Sockets
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Management

''' <summary>
''' Gestione degli aspetti relativi alla licenza d'uso della versione professional
''' </summary>
Public Class LicenzaProfessional
    ''' <summary>
    ''' Set either from the hardware-derived computation or from the caller. It stays Nothing if
    ''' that computation fails.
    ''' </summary>
    Private FBseSN As String ' chiave di seriale del sistema


#Region " .::: Gestione della licenza :::. "

    Private FbseFileLicenzaCodificato As String

    ''' <summary>
    ''' Ottiene la chiave di serializzazione di sistema
    ''' </summary>
    ReadOnly Property SN() As String
        Get
            Return FBseSN
        End Get
    End Property

    ''' <summary>
    ''' si istanzia la classe
    ''' </summary>
    Public Sub New()
        ' The path is built from the application base directory, not the working directory. The
        ' mleic folder must already exist, or AttivaLicenza fails when it writes.
        FbseFileLicenzaCodificato = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mleic\lve2.pck")

        ' controlla se le impostazioni di configurazione sono definite
        VerificaEInizializzaConfigPredefinita()

        ' 2) calcola la chiave seriale del sistema
        Dim msgErr As String = String.Empty
        ' The result and the error message are discarded, so a failed serial computation does not
        ' stop construction. SN then stays Nothing.
        H_22_ElaboraSerialNumber(msgErr)
    End Sub
    ''' <summary>
    ''' si istanzia la classe
    ''' </summary>
    Public Sub New(ByVal SN As String)
        FbseFileLicenzaCodificato = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mleic\lve2.pck")

        ' This constructor skips the adapter default and the hardware serial. The given value is
        ' used as is for every key computed by this instance.
        FBseSN = SN
    End Sub


    ''' <summary>
    ''' controlla le impostazioni di configurazione iniziali
    ''' </summary>
    Private Sub VerificaEInizializzaConfigPredefinita()
        ' Only an empty adapter name is replaced, with the first adapter name, and it is saved
        ' right away. A configured name is kept.
        If ConfAdapter.Cfg.Adapter = String.Empty AndAlso RmtLib.NomeAdapter.Count > 0 Then
            ConfAdapter.Cfg.Adapter = RmtLib.NomeAdapter(0)
            ConfAdapter.Save()
        End If
    End Sub

    ''' <summary>
    ''' Effettua l'attivazione della licenza
    ''' </summary>
    ''' <param name="Key">licenza da attivare</param>
    ''' <param name="msgErr">Ottiene, in caso di errore, la descrizione dell'errore occorso.</param>
    ''' <returns>Ottiene: 0 se non si sono verificati errori, -1 in caso di errori. In questo ultimo caso, la descrizione dell'errore occorso viene riportato nel parametro di ritorno msgErr</returns>
    Function AttivaLicenza(ByVal Key As String, ByRef msgErr As String) As Integer
        ' The key is stored as given, with no check against the serial, and any existing file is
        ' overwritten. Only ControllaLicenza decides whether the key is valid.
        AttivaLicenza = 0 : msgErr = String.Empty

        Try
            File.WriteAllText(FbseFileLicenzaCodificato, Key)

        Catch ex As Exception
            AttivaLicenza = -1 : msgErr = ex.ToString
        End Try
    End Function
    ''' <summary>
    ''' Runs the same test as ControllaLicenza, but against a key supplied by the caller instead of
    ''' the file. Nothing is read or written.
    ''' </summary>
    Function CheckLicenza(ByVal KeyInFile As String, ByRef msgErr As String) As Integer
        CheckLicenza = 0 : msgErr = String.Empty

        Try
            Dim p As String = String.Empty
            CheckLicenza = ElaboraChiave(FBseSN, p, msgErr)
            ' A match requires ElaboraChiave to give the same output for the same serial every
            ' time. Any extra character, such as a trailing newline in the key, makes it fail.
            If CheckLicenza = 0 AndAlso p.CompareTo(KeyInFile) <> 0 Then
                CheckLicenza = -1 : msgErr = "Licenza errata"
            End If
        Catch ex As Exception
            CheckLicenza = -1 : msgErr = ex.ToString
        End Try
    End Function
    ''' <summary>
    ''' Effettua il controllo della licenza
    ''' </summary>
    ''' <param name="msgErr">Ottiene, in caso di errore, la descrizione dell'errore occorso.</param>
    ''' <returns>Ottiene: 0 se non si sono verificati errori, -1 in caso di errori. In questo ultimo caso, la descrizione dell'errore occorso viene riportato nel parametro di ritorno msgErr</returns>
    Function ControllaLicenza(ByRef msgErr As String) As Integer
        ControllaLicenza = 0 : msgErr = String.Empty

        Try
            ' Effettua la lettura della chiave dal file 
            If Not File.Exists(FbseFileLicenzaCodificato) Then
                ' Exit Function keeps the -1, so a missing file gets its own message, distinct
                ' from a wrong key.
                ControllaLicenza = -1 : msgErr = "Lincenza non attivata" : Exit Function
            End If

            ' recupera la chiave dal file
            Dim p As String = File.ReadAllText(FbseFileLicenzaCodificato)

            ' elabora la chiave attesa per il sistema
            Dim a0 As String = String.Empty
            ' The expected key is recomputed from the serial on each check instead of decrypting
            ' the file. The file therefore holds only the encrypted serial.
            ControllaLicenza = ElaboraChiave(FBseSN, a0, msgErr)

            ' controlla se dalla lettura de file è stato ottenuta la stessa chiave
            If (ControllaLicenza = 0) AndAlso (a0.CompareTo(p) <> 0) Then
                ControllaLicenza = -1 : msgErr = "Licenza errata"
            End If

        Catch ex As Exception
            ControllaLicenza = -1 : msgErr = ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Calcola la chiave del sistema
    ''' </summary>
    ''' <param name="errMsg">Ottiene, in caso di errore, la descrizione dell'errore occorso.</param>
    ''' <returns>Ottiene: 0 se non si sono verificati errori, -1 in caso di errori. In questo ultimo caso, la descrizione dell'errore occorso viene riportato nel parametro di ritorno msgErr</returns>
    Private Function H_22_ElaboraSerialNumber(ByRef errMsg As String) As Integer
        H_22_ElaboraSerialNumber = 0 : errMsg = String.Empty

        Dim srk As New List(Of Byte)
        Try
            ' 2.1) Crea la chiave seriale utilizzando le informazioni MAC address
            Dim ascEnc As New ASCIIEncoding
            ' Example: "00-1A-2B-3C-4D-5E" becomes 12 characters, so only the first 12 bytes of
            ' the processor text with its suffix are used. If that text is shorter than the MAC
            ' text, b1(i) throws, the method returns -1 and the serial stays unset.
            Dim MACAddress As String = (RmtLib.Mac.Replace("-", String.Empty))
            Dim Pr As String = RmtLib.ProcessorId & "E212GU59"
            Dim b0() As Byte = ascEnc.GetBytes(MACAddress)
            Dim b1() As Byte = ascEnc.GetBytes(Pr)
            For i As Int16 = 0 To ((MACAddress.Length) - 1)
                srk.Add(CByte(b0(i) Xor b1(i)))
            Next

            ' The serial is formatted with the default ToStringa form. ElaboraChiave turns it back
            ' with HexConvert.ToBytes, so both must keep matching formats.
            FBseSN = HexConvert.ToStringa(srk.ToArray)

        Catch ex As Exception
            H_22_ElaboraSerialNumber = -1 : errMsg = ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Elabora la chiave di attivazione della licenza a partire dalla chiave di sistema
    ''' </summary>
    ''' <param name="CodiceInstallazione">Chiave di sistema</param>
    ''' <param name="Chiave">Ottiene la chiave elaborata.</param>
    ''' <param name="errMsg">Ottiene, in caso di errore, la descrizione dell'errore occorso.</param>
    ''' <returns>Ottiene: 0 se non si sono verificati errori, -1 in caso di errori. In questo ultimo caso, la descrizione dell'errore occorso viene riportato nel parametro di ritorno errMsg</returns>
    Function ElaboraChiave(ByVal CodiceInstallazione As String, ByRef Chiave As String, ByRef errMsg As String) As Integer
        ElaboraChiave = 0 : errMsg = String.Empty : Chiave = String.Empty


        Try
            ' The same key is used in DecriptaChiave. Both must change together, or keys already
            ' issued stop verifying.
            Dim keyPass As String = "<LICENSE_KEY_PROFESSIONAL_HEX>"
            Dim cypKey As Byte() = HexConvert.ToBytes(keyPass)

            Dim gc As New GestioneCriptatura
            Dim dataArray() As Byte = HexConvert.ToBytes(CodiceInstallazione)
            Dim encData() As Byte = gc.Encrypt(dataArray, cypKey, Nothing)

            ' The output uses ToStringa with False. Stored keys must be produced by this same call
            ' to compare equal.
            Chiave = HexConvert.ToStringa(encData, False)

        Catch ex As Exception
            ElaboraChiave = -1 : errMsg = ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Decripta la chiave di attivazione della licenza a partire dalla chiave di sistema
    ''' </summary>
    ''' <param name="Chiave">Chiave da decriptare</param>
    ''' <param name="CodiceInstallazione">Ottiene la chiave di elaborazione</param>
    ''' <param name="errMsg">Ottiene, in caso di errore, la descrizione dell'errore occorso.</param>
    ''' <returns>Ottiene: 0 se non si sono verificati errori, -1 in caso di errori. In questo ultimo caso, la descrizione dell'errore occorso viene riportato nel parametro di ritorno errMsg</returns>
    Function DecriptaChiave(ByVal Chiave As String, ByRef CodiceInstallazione As String, ByRef errMsg As String) As Integer
        DecriptaChiave = 0 : errMsg = String.Empty : CodiceInstallazione = String.Empty


        Try
            Dim keyPass As String = "<LICENSE_KEY_PROFESSIONAL_HEX>"
            Dim cypKey As Byte() = HexConvert.ToBytes(keyPass)

            Dim gc As New GestioneCriptatura
            Dim encData() As Byte = HexConvert.ToBytes(Chiave)
            ' This is the inverse of ElaboraChiave with the same key. Malformed input or a
            ' decryption error is returned as -1 with the exception text.
            Dim decryptData() As Byte = gc.Decrypt(encData, cypKey, Nothing)
            'decrypt
            CodiceInstallazione = HexConvert.ToStringa(decryptData, False)

        Catch ex As Exception
            DecriptaChiave = -1 : errMsg = ex.ToString
        End Try
    End Function

#End Region

End Class
