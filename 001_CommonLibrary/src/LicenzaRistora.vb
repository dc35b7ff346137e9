Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Net.Sockets
Imports System.Runtime.Serialization.Formatters.Binary

Imports System.Management
Imports System.IO
Imports CommonLibrary.fileUt

''' <summary>
''' Gestione degli aspetti relativi alla licenza d'uso della versione di rilevazione distribuita con ristorante.
''' La lincenza è costituita da una chiave costituita da una parte per l'abilitazione ed il controllo del sistema
''' e da una parte che determina il numero massimo dei terminali accettati.
''' </summary>
Public Class LicenzaRistora
    Private FbseFileLicenza As String       ' file contenente la licenza di utilizzo (chiave criptata)
    Private FbseSN As String                ' chiave di seriale del sistema

#Region " .::: Gestione della licenza :::. "

    ''' <summary>
    ''' si istanzia la classe
    ''' </summary>
    Public Sub New(ByVal SN As String)
        ' This licence uses its own file, separate from the other editions, and the mleic folder
        ' must exist for activation.
        FbseFileLicenza = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mleic\rmtdist.enc")
        ' No hardware serial is computed here, so the caller must pass the serial the key was
        ' issued for.
        FbseSN = SN

        ' inizializza gli attributi di stato della licenza d'uso
        NumeroTerminaliAccettati = 0
        ' No terminals are allowed and the licence counts as inactive until ControllaLicenza
        ' succeeds.
        LicenzaRistoAttiva = False
        AlfaStatoLicenzaRisto = String.Empty
    End Sub

    ''' <summary>
    ''' Effettua l'attivazione della licenza
    ''' </summary>
    ''' <param name="Key">licenza da attivare</param>
    ''' <param name="msgErr">Ottiene, in caso di errore, la descrizione dell'errore occorso.</param>
    ''' <returns>Ottiene: 0 se non si sono verificati errori, -1 in caso di errori. In questo ultimo caso, la descrizione dell'errore occorso viene riportato nel parametro di ritorno msgErr</returns>
    Function AttivaLicenza(ByVal Key As String, ByRef msgErr As String) As Integer
        AttivaLicenza = 0 : msgErr = String.Empty

        Try
            ' The key is stored as given and any previous file is overwritten. The terminal count
            ' is read only at check time.
            File.WriteAllText(FbseFileLicenza, Key)

        Catch ex As Exception
            AttivaLicenza = -1 : msgErr = ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Effettua il controllo della licenza e riporta in caso di superamento il numero di terminali accettati.
    ''' </summary>
    ''' <param name="msgErr">Ottiene, in caso di errore, la descrizione dell'errore occorso.</param>
    ''' <returns>Ottiene: 0 se non si sono verificati errori, -1 in caso di errori. In questo ultimo caso, la descrizione dell'errore occorso viene riportato nel parametro di ritorno msgErr</returns>
    Function ControllaLicenza(ByRef msgErr As String) As Integer
        ControllaLicenza = 0 : msgErr = String.Empty

        Try
            If Not File.Exists(FbseFileLicenza) Then
                ' Finally still runs after Exit Function, so the state properties record this
                ' message too.
                ControllaLicenza = -1 : msgErr = "lincenza non attivata" : Exit Function
            End If

            Dim k As String = File.ReadAllText(FbseFileLicenza)

            ' decodifica la chiave ottenuta dal file
            Dim clearKey As String = String.Empty
            ControllaLicenza = DecriptaChiave(k, clearKey, msgErr)

            If (ControllaLicenza = 0) Then
                Dim jb As New List(Of String)
                ' Example: a decrypted "A1B2C3D400000012" gives serial "A1B2C3D4" and tail
                ' "00000012". With fewer than 8 characters, Substring throws and the check returns
                ' -1.
                jb.Add(clearKey.Substring(0, (clearKey.Length - 8)))
                jb.Add(clearKey.Substring((clearKey.Length - 8)))

                If (jb.Count <> 2) Then
                    ControllaLicenza = -1 : msgErr = "Licenza errata"
                Else
                    If Not IsNumeric(jb.Item(1)) Then
                        ControllaLicenza = -1 : msgErr = "Licenza errata"
                    Else
                        ' The dashes are removed from the serial first. The serial part must equal
                        ' it exactly before any count is accepted.
                        If (Me.FbseSN.Replace("-", String.Empty).CompareTo(jb.Item(0)) <> 0) Then
                            ControllaLicenza = -1 : msgErr = "Licenza errata"
                        Else
                            ' "00000012" gives 12. A tail that IsNumeric accepts but
                            ' Convert.ToInt32 cannot parse, such as one with a decimal point,
                            ' throws and is reported as -1.
                            NumeroTerminaliAccettati = Convert.ToInt32(jb.Item(1))
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ControllaLicenza = -1 : msgErr = ex.ToString
        Finally
            ' aggiornamento degli attributi di stato della licenza d'uso
            If ControllaLicenza = 0 Then
                LicenzaRistoAttiva = True
                AlfaStatoLicenzaRisto = "licenza attivata"
            Else
                LicenzaRistoAttiva = False
                AlfaStatoLicenzaRisto = msgErr
            End If
        End Try
    End Function

    ''' <summary>
    ''' Elabora la chiave di attivazione della licenza a partire dalla chiave di sistema
    ''' </summary>
    ''' <param name="CodiceInstallazione">Chiave di sistema ed eventuale numero di terminali accettati</param>
    ''' <param name="Chiave">Ottiene la chiave elaborata.</param>
    ''' <param name="errMsg">Ottiene, in caso di errore, la descrizione dell'errore occorso.</param>
    ''' <returns>Ottiene: 0 se non si sono verificati errori, -1 in caso di errori. In questo ultimo caso, la descrizione dell'errore occorso viene riportato nel parametro di ritorno errMsg</returns>
    Function ElaboraChiave(ByVal CodiceInstallazione As String, ByRef Chiave As String, ByRef errMsg As String) As Integer
        ElaboraChiave = 0 : errMsg = String.Empty : Chiave = String.Empty

        Try
            ' The same key is used in DecriptaChiave. It must match the key used when the licence
            ' was issued.
            Dim cypKey As Byte() = HexConvert.ToBytes("<LICENSE_KEY_RISTORA_HEX>")
            Dim encoder As New GestioneCriptatura
            Dim buffer As New List(Of Byte)
            ' The caller supplies the serial with the 8-digit terminal count already appended,
            ' because nothing is added here.
            buffer.AddRange(HexConvert.ToBytes(CodiceInstallazione))
            Dim encData() As Byte = encoder.Encrypt(buffer.ToArray, cypKey, Nothing)

            Chiave = HexConvert.ToStringa(encData, False)

        Catch ex As Exception
            ElaboraChiave = -1 : errMsg = ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Decripta la chiave di attivazione della licenza a partire dalla chiave di sistema
    ''' </summary>
    ''' <param name="CodiceInstallazione">Chiave da decriptare</param>
    ''' <param name="Chiave">Ottiene la chiave di elaborazione ed eventuale numero di terminali accettati</param>
    ''' <param name="errMsg">Ottiene, in caso di errore, la descrizione dell'errore occorso.</param>
    ''' <returns>Ottiene: 0 se non si sono verificati errori, -1 in caso di errori. In questo ultimo caso, la descrizione dell'errore occorso viene riportato nel parametro di ritorno errMsg</returns>
    Function DecriptaChiave(ByVal CodiceInstallazione As String, ByRef Chiave As String, ByRef errMsg As String) As Integer
        DecriptaChiave = 0 : errMsg = String.Empty : Chiave = String.Empty

        Try
            Dim cypKey As Byte() = HexConvert.ToBytes("<LICENSE_KEY_RISTORA_HEX>")
            Dim encoder As New GestioneCriptatura
            Dim encData() As Byte = HexConvert.ToBytes(CodiceInstallazione)
            Dim decryptData() As Byte = encoder.Decrypt(encData, cypKey, Nothing)

            Chiave = HexConvert.ToStringa(decryptData, False)

        Catch ex As Exception
            DecriptaChiave = -1 : errMsg = ex.ToString
        End Try
    End Function

#End Region

#Region " .::: Attributi di stato della licenza d'uso :::. "

    ''' <summary>
    ''' Ottiene o imposta il numero di terminali accettati
    ''' </summary>
    Property NumeroTerminaliAccettati() As Integer
        Get
            Return m_NumeroTerminaliAccettati
        End Get
        Set(ByVal value As Integer)
            m_NumeroTerminaliAccettati = value
        End Set
    End Property
    Private m_NumeroTerminaliAccettati As Integer

    ''' <summary>
    ''' Ottiene o imposta lo stato di attivazione della licenza d'uso
    ''' </summary>
    Property LicenzaRistoAttiva() As Boolean
        Get
            Return m_LicenzaRistoAttiva
        End Get
        Set(ByVal value As Boolean)
            m_LicenzaRistoAttiva = value
        End Set
    End Property
    Private m_LicenzaRistoAttiva As Boolean

    ''' <summary>
    ''' Ottiene o imposta lo stato della licenza d'uso
    ''' </summary>
    Property AlfaStatoLicenzaRisto() As String
        Get
            Return m_AlfaStatoLicenzaRisto
        End Get
        Set(ByVal value As String)
            m_AlfaStatoLicenzaRisto = value
        End Set
    End Property
    Private m_AlfaStatoLicenzaRisto As String

#End Region

End Class
