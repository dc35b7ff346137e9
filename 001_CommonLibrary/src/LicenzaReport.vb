Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Net.Sockets
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Management

''' <summary>
''' Gestione degli aspetti relativi alla licenza d'uso della versione di report per RmtUtility
''' </summary>
Public Class LicenzaReport
    ''' <summary>
    ''' Filled only by H_22_ElaboraSerialNumber. It stays Nothing if that computation fails.
    ''' </summary>
    Private FbseSN As String ' chiave di seriale del sistema

    Private rms_rou0001_1 As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "admin\rms_rou0001_1.")


#Region " .::: Gestione della licenza :::. "

    ''' <summary>
    ''' Ottiene la chiave di serializzazione di sistema
    ''' </summary>
    ReadOnly Property SN() As String
        Get
            Return FbseSN
        End Get
    End Property

    ''' <summary>
    ''' si istanzia la classe
    ''' </summary>
    Public Sub New()
        ' controlla se le impostazioni di configurazione sono definite
        VerificaEInizializzaConfigPredefinita()

        ' 2) calcola la chiave seriale del sistema
        Dim msgErr As String = String.Empty
        ' The result and the error message are discarded. A failed serial makes ControllaLicenza
        ' report the licence as wrong or fail inside its own handler.
        H_22_ElaboraSerialNumber(msgErr)

        ' The licence counts as inactive until ControllaLicenza has run. The constructor does not
        ' check the file.
        LicenzaReportAttiva = False
        AlfaStatoLicenzaReport = String.Empty
    End Sub


    ''' <summary>
    ''' controlla le impostazioni di configurazione iniziali
    ''' </summary>
    Private Sub VerificaEInizializzaConfigPredefinita()
        If ConfAdapter.Cfg.Adapter = String.Empty AndAlso RmtLib.NomeAdapter.Count > 0 Then
            ConfAdapter.Cfg.Adapter = RmtLib.NomeAdapter(0)
            ConfAdapter.Save()
        End If
    End Sub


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
            ' The dashes are removed and each MAC character is XORed with the byte at the same
            ' position in the processor text. That text must be at least as long, or the method
            ' returns -1.
            Dim MACAddress As String = (RmtLib.Mac.Replace("-", String.Empty))
            Dim Pr As String = RmtLib.ProcessorId & "E212GU59"
            Dim b0() As Byte = ascEnc.GetBytes(MACAddress)
            Dim b1() As Byte = ascEnc.GetBytes(Pr)
            For i As Int16 = 0 To ((MACAddress.Length) - 1)
                srk.Add(CByte(b0(i) Xor b1(i)))
            Next

            FbseSN = HexConvert.ToStringa(srk.ToArray)

        Catch ex As Exception
            H_22_ElaboraSerialNumber = -1 : errMsg = ex.ToString
        End Try
    End Function
    ''' <summary>
    ''' The key is stored as given and any previous file is overwritten. Validity is decided only
    ''' when ControllaLicenza decrypts it.
    ''' </summary>
    Function AttivaLicenza(ByVal Key As String, ByRef msgErr As String) As Integer
        AttivaLicenza = 0 : msgErr = String.Empty

        Try
            File.WriteAllText(Me.rms_rou0001_1, Key)

        Catch ex As Exception
            AttivaLicenza = -1 : msgErr = ex.ToString
        End Try
    End Function
    ''' <summary>
    ''' Unlike the professional licence, this check decrypts the stored key and compares the serial
    ''' it recovers. The stored key therefore carries the serial followed by an 8-character numeric
    ''' tail.
    ''' </summary>
    Function ControllaLicenza(ByRef msgErr As String) As Integer
        ControllaLicenza = 0 : msgErr = String.Empty

        Try
            If Not File.Exists(Me.rms_rou0001_1) Then
                ControllaLicenza = -1 : msgErr = "licenza non attiva" : Exit Function
            End If

            Dim k As String = File.ReadAllText(Me.rms_rou0001_1)

            Dim JA As String = String.Empty

            ControllaLicenza = DecriptaChiave(k, JA, msgErr)

            If (ControllaLicenza = 0) Then
                Dim jb As New List(Of String)
                ' Example: a decrypted "A1B2C3D400000005" splits into "A1B2C3D4" and "00000005".
                ' With fewer than 8 characters, Substring throws and the check ends as -1. Only
                ' the tail's being numeric is checked here.
                jb.Add(JA.Substring(0, (JA.Length - 8)))
                jb.Add(JA.Substring((JA.Length - 8)))

                If (jb.Count <> 2) Then
                    ControllaLicenza = -1 : msgErr = "Licenza errata"
                Else
                    If Not IsNumeric(jb.Item(1)) Then
                        ControllaLicenza = -1 : msgErr = "Licenza errata"
                    Else
                        ' The dashes are removed from the serial before comparing. The serial part
                        ' must equal it exactly.
                        If (Me.FbseSN.Replace("-", String.Empty).CompareTo(jb.Item(0)) <> 0) Then
                            ControllaLicenza = -1 : msgErr = "Licenza errata"
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ControllaLicenza = -1 : msgErr = ex.ToString
        Finally
            ' aggiornamento degli attributi di stato della licenza d'uso
            If ControllaLicenza = 0 Then
                ' Finally also runs after Exit Function, so the state properties always reflect
                ' the last check, including the missing-file message.
                LicenzaReportAttiva = True
                AlfaStatoLicenzaReport = "licenza attivata"
            Else
                LicenzaReportAttiva = False
                AlfaStatoLicenzaReport = msgErr
            End If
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
            ' The same key is used in DecriptaChiave, and both must change together.
            Dim cypKey As Byte() = HexConvert.ToBytes("<LICENSE_KEY_REPORT_HEX>")

            Dim gc As New GestioneCriptatura
            Dim buffer As New List(Of Byte)
            ' Nothing is appended here. The caller must add the 8-digit tail to the serial before
            ' calling, because ControllaLicenza requires it after decryption.
            buffer.AddRange(HexConvert.ToBytes(CodiceInstallazione))
            Dim encData() As Byte = gc.Encrypt(buffer.ToArray, cypKey, Nothing)

            Chiave = HexConvert.ToStringa(encData, False)

        Catch ex As Exception
            ElaboraChiave = -1 : errMsg = ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Decripta la chiave di attivazione della licenza a partire dalla chiave di sistema
    ''' </summary>
    ''' <param name="CodiceInstallazione">Chiave da decriptare</param>
    ''' <param name="Chiave">Ottiene la chiave di elaborazione</param>
    ''' <param name="errMsg">Ottiene, in caso di errore, la descrizione dell'errore occorso.</param>
    ''' <returns>Ottiene: 0 se non si sono verificati errori, -1 in caso di errori. In questo ultimo caso, la descrizione dell'errore occorso viene riportato nel parametro di ritorno errMsg</returns>
    Function DecriptaChiave(ByVal CodiceInstallazione As String, ByRef Chiave As String, ByRef errMsg As String) As Integer
        DecriptaChiave = 0 : errMsg = String.Empty : Chiave = String.Empty


        Try
            Dim cypKey As Byte() = HexConvert.ToBytes("<LICENSE_KEY_REPORT_HEX>")

            Dim gc As New GestioneCriptatura
            Dim encData() As Byte = HexConvert.ToBytes(CodiceInstallazione)
            Dim decryptData() As Byte = gc.Decrypt(encData, cypKey, Nothing)
            'decrypt
            Chiave = HexConvert.ToStringa(decryptData, False)

        Catch ex As Exception
            DecriptaChiave = -1 : errMsg = ex.ToString
        End Try
    End Function

#End Region

#Region " .::: Attributi di stato della licenza d'uso :::. "

    ''' <summary>
    ''' Ottiene o imposta lo stato di attivazione della licenza d'uso
    ''' </summary>
    Property LicenzaReportAttiva() As Boolean
        Get
            Return m_LicenzaReportAttiva
        End Get
        Set(ByVal value As Boolean)
            m_LicenzaReportAttiva = value
        End Set
    End Property
    Private m_LicenzaReportAttiva As Boolean

    ''' <summary>
    ''' Ottiene o imposta lo stato della licenza d'uso
    ''' </summary>
    Property AlfaStatoLicenzaReport() As String
        Get
            Return m_AlfaStatoLicenzaReport
        End Get
        Set(ByVal value As String)
            m_AlfaStatoLicenzaReport = value
        End Set
    End Property
    Private m_AlfaStatoLicenzaReport As String

#End Region

End Class
