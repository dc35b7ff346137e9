Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Management

''' <summary>
''' Stores and retrieves four encrypted fields (expiry date, administrator password, secret question
''' and answer) under one HKEY_LOCAL_MACHINE key; ScriviParametri and LeggiParametri must use the
''' same value names and CRIPTOKEY to round-trip.
''' </summary>
Public Class VerificaPeriodica
    Public Const PWDDEFAULT As String = "<DEFAULT_ADMIN_PASSWORD>"
    Public Const PASSPARTOU As String = "<MASTER_PASSWORD>"
    ''' <summary>
    ''' Failure codes are negative; OK and its alias nessunErrore are 0, which is also the success
    ''' value LeggiParametri expects from DecriptaAndAssegna.
    ''' </summary>
    Public Enum ERRORCODE
        OK = 0
        FILE_NOT_EXIST = -99
        RUNTIME_ERROR = -98
        GENERIC_ERROR = -97
        CRIPTOKEY_ERROR = -96
        ERRORE_GENERICO = -1
        nessunErrore = OK
    End Enum
    ''' <summary>
    ''' Encrypts each field through the dativerificaperiodica methods, then writes them to the
    ''' registry; any exception, such as missing rights under HKEY_LOCAL_MACHINE, yields
    ''' RUNTIME_ERROR with the full exception text in errMsg.
    ''' </summary>
    Public Shared Function ScriviParametri(dati As dativerificaperiodica, ByRef errMsg As String) As ERRORCODE
        Dim retCode As ERRORCODE = ERRORCODE.OK
        errMsg = String.Empty
        Try
            Dim datascadC As String = String.Empty
            Dim pwdamministratoreC As String
            Dim domandasegretaC As String = String.Empty
            pwdamministratoreC = String.Empty
            Dim rispostasegreC As String = String.Empty
            ' Each step runs only while retCode is still OK, so the first failing encryption stops
            ' the chain and its errMsg is what the caller sees; nothing is written in that case.
            If retCode = ERRORCODE.OK Then
                retCode = dati.DataScadenzaCriptata(LicenzaStringheCriptaggio.CRIPTOKEY, datascadC, errMsg)
            End If
            If retCode = ERRORCODE.OK Then
                retCode = dati.PwdAmministratoreCriptata(LicenzaStringheCriptaggio.CRIPTOKEY, pwdamministratoreC, errMsg)
            End If
            If retCode = ERRORCODE.OK Then
                retCode = dati.DomandaSegretaCriptata(LicenzaStringheCriptaggio.CRIPTOKEY, domandasegretaC, errMsg)
            End If
            If retCode = ERRORCODE.OK Then
                retCode = dati.RispostaSegretaCriptata(LicenzaStringheCriptaggio.CRIPTOKEY, rispostasegreC, errMsg)
            End If
            'scrivo il tutto sul registry
            If retCode = ERRORCODE.OK Then
                ' On Windows Path.Combine joins the segments with a backslash, which is also the
                ' registry key separator.
                Dim pathappo = Path.Combine(LicenzaStringheCriptaggio.RegSoftwareKey, LicenzaStringheCriptaggio.REGKEYVALVOVEX, LicenzaStringheCriptaggio.FOLDERCFG)
                Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(pathappo, True)
                ' CreateSubKey also builds any missing parent keys; the key is then reopened
                ' writable before the values are set.
                If key Is Nothing Then
                    Registry.LocalMachine.CreateSubKey(pathappo)
                    key = Registry.LocalMachine.OpenSubKey(pathappo, True)
                End If
                ' Value names must match LeggiParametri: expiry goes under KEY, password under
                ' USER, question under KEY2 and answer under USER2.
                key.SetValue(LicenzaStringheCriptaggio.KEY, datascadC, RegistryValueKind.String)
                key.SetValue(LicenzaStringheCriptaggio.USER, pwdamministratoreC, RegistryValueKind.String)
                key.SetValue(LicenzaStringheCriptaggio.KEY2, domandasegretaC, RegistryValueKind.String)
                key.SetValue(LicenzaStringheCriptaggio.USER2, rispostasegreC, RegistryValueKind.String)
            End If
        Catch ex As Exception
            retCode = ERRORCODE.RUNTIME_ERROR
            errMsg = ex.ToString
        End Try
        Return retCode
    End Function
    ''' <summary>
    ''' Opens the key read-only and decrypts the four values into dati. On a missing key or a failed
    ''' decryption dati gets fallback values instead; after an exception it keeps whatever was
    ''' assigned up to that point.
    ''' </summary>
    Public Shared Function LeggiParametri(ByRef dati As dativerificaperiodica, ByRef errMsg As String) As ERRORCODE
        Dim retCode As ERRORCODE = ERRORCODE.OK
        errMsg = String.Empty
        Try
            Dim key As RegistryKey
            Dim pathappo = Path.Combine(LicenzaStringheCriptaggio.RegSoftwareKey, LicenzaStringheCriptaggio.REGKEYVALVOVEX, LicenzaStringheCriptaggio.FOLDERCFG)
            key = Registry.LocalMachine.OpenSubKey(pathappo)
            ' With no stored key the expiry lands ten years ahead (on day D it becomes D plus 10
            ' years) and the password is empty, unlike the single-space password set after a
            ' decryption failure.
            If key Is Nothing Then
                retCode = ERRORCODE.FILE_NOT_EXIST
                errMsg = "La chiave di registro non esiste"
                'assegno un valore di default
                dati.DataScadenza = Date.Today.AddYears(10)
                dati.PwdAmministratore = String.Empty
                dati.DomandaSegreta = " "
                dati.RispostaSegreta = " "
                Return retCode
            End If
            Dim datascadC As String
            ' GetValue returns Nothing for an absent value, so a partly written key passes Nothing
            ' strings on to DecriptaAndAssegna.
            datascadC = CType(key.GetValue(LicenzaStringheCriptaggio.KEY), String)
            Dim pwdamministratoreC As String
            pwdamministratoreC = CType(key.GetValue(LicenzaStringheCriptaggio.USER), String)
            Dim domandasegretaC As String
            domandasegretaC = CType(key.GetValue(LicenzaStringheCriptaggio.KEY2), String)
            Dim rispostasegreC As String
            rispostasegreC = CType(key.GetValue(LicenzaStringheCriptaggio.USER2), String)
            dati = Nothing
            ' Any nonzero result counts as a decryption failure, and all four fields are
            ' overwritten with fallback values in which every text field is a single space.
            If dati.DecriptaAndAssegna(LicenzaStringheCriptaggio.CRIPTOKEY,
                                       datascadC,
                                       pwdamministratoreC,
                                       domandasegretaC,
                                       rispostasegreC,
                                       errMsg) <> 0 Then
                retCode = ERRORCODE.CRIPTOKEY_ERROR
                'assegno una data oggi - 10 gg così è sicuramente scaduta
                dati.DataScadenza = Date.Today.AddDays(-10)
                dati.PwdAmministratore = " "
                dati.DomandaSegreta = " "
                dati.RispostaSegreta = " "
            End If
        Catch ex As Exception
            retCode = ERRORCODE.RUNTIME_ERROR
            errMsg = ex.ToString
        End Try
        Return retCode
    End Function
End Class
