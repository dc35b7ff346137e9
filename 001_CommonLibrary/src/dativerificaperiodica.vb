Imports System.Xml.Serialization
Imports System.Text

Public Structure dativerificaperiodica
    Public Property DataScadenza() As DateTime
        Get
            Return m_DataScadenza
        End Get
        Set(ByVal value As DateTime)
            m_DataScadenza = value
        End Set
    End Property
    Private m_DataScadenza As DateTime
    Public Property PwdAmministratore() As String
        Get
            Return m_PwdAmministratore
        End Get
        Set(ByVal value As String)
            m_PwdAmministratore = value
        End Set
    End Property
    Private m_PwdAmministratore As String
    Public Property DomandaSegreta() As String
        Get
            Return m_DomandaSegreta
        End Get
        Set(ByVal value As String)
            m_DomandaSegreta = value
        End Set
    End Property
    Private m_DomandaSegreta As String
    Public Property RispostaSegreta() As String
        Get
            Return m_RispostaSegreta
        End Get
        Set(ByVal value As String)
            m_RispostaSegreta = value
        End Set
    End Property
    Private m_RispostaSegreta As String

    ''' <summary>
    ''' Each argument is hex ciphertext decrypted with key SNK: DSC becomes the expiry date text,
    ''' and PAC, SQC and SAC fill the three string properties. The chain stops after the first
    ''' nonzero result, but the date step still runs. An empty sdata then throws in Substring and is
    ''' reported as -1 with the exception text. Returns 0 on success.
    ''' </summary>
    Public Function DecriptaAndAssegna(ByVal SNK As String, ByVal DSC As String, ByVal PAC As String, ByVal SQC As String, ByVal SAC As String, ByRef errMsg As String) As Integer
        Dim result As Integer = 0
        Dim sdata As String = String.Empty
        errMsg = String.Empty
        Try
            If (result = 0) Then
                result = Decifra(SNK, DSC, sdata, errMsg)
            End If
            If (result = 0) Then
                ' The property is passed ByRef, so VB writes the decrypted text back through the
                ' setter after the call.
                result = Decifra(SNK, PAC, Me.PwdAmministratore, errMsg)
            End If
            If (result = 0) Then
                result = Decifra(SNK, SQC, Me.DomandaSegreta, errMsg)
            End If
            If (result = 0) Then
                result = Decifra(SNK, SAC, Me.RispostaSegreta, errMsg)
            End If
            Dim vrf As Decimal = 0
            ' Only an 8-character non-numeric string is rejected here. Other lengths fall through
            ' to Substring, where text that is too short throws and is caught as -1.
            If sdata.Length = 8 And Not (Decimal.TryParse(sdata, vrf)) Then
                result = -1
                errMsg = "Bad format data time"
                Return result
            End If
            ' Expects yyyyMMdd as written by DataScadenzaCriptata: characters 0-3 are the year,
            ' 4-5 the month, 6-7 the day. An invalid month or day throws and is caught.
            Dim newDate As DateTime = New DateTime(Convert.ToInt32(sdata.Substring(0, 4)), Convert.ToInt32(sdata.Substring(4, 2)), Convert.ToInt32(sdata.Substring(6, 2)))
            DataScadenza = newDate
        Catch ex As Exception
            result = -1
            errMsg = ex.ToString()
        End Try
        Return result
    End Function

    Public Function DataScadenzaCriptata(ByVal SNKey As String, ByRef daticifrati As String, ByRef errMsg As String) As Integer
        Dim result As Integer = 0
        errMsg = String.Empty
        daticifrati = String.Empty
        Try
            ' A fixed yyyyMMdd layout lets DecriptaAndAssegna split the text back apart by
            ' position.
            result = Cifra(SNKey, Me.DataScadenza.ToString("yyyyMMdd"), daticifrati, errMsg)
        Catch ex As Exception
            result = -1
            errMsg = ex.ToString()
        End Try

        Return result
    End Function
    Public Function PwdAmministratoreCriptata(ByVal SNKey As String, ByRef daticifrati As String, ByRef errMsg As String) As String
        Dim result As Integer = 0
        errMsg = String.Empty
        daticifrati = String.Empty
        Try
            result = Cifra(SNKey, Me.PwdAmministratore, daticifrati, errMsg)
        Catch ex As Exception
            result = -1
            errMsg = ex.ToString()
        End Try
        ' The status is returned as text, "0" or "-1", unlike DataScadenzaCriptata, which returns
        ' the Integer.
        Return CStr(result)
    End Function

    Public Function DomandaSegretaCriptata(ByVal SNKey As String, ByRef daticifrati As String, ByRef errMsg As String) As String
        Dim result As Integer = 0
        errMsg = String.Empty
        daticifrati = String.Empty
        Try
            result = Cifra(SNKey, Me.DomandaSegreta, daticifrati, errMsg)
        Catch ex As Exception
            result = -1
            errMsg = ex.ToString()
        End Try
        Return CStr(result)
    End Function

    Public Function RispostaSegretaCriptata(ByVal SNKey As String, ByRef daticifrati As String, ByRef errMsg As String) As String
        Dim result As Integer = 0
        errMsg = String.Empty
        daticifrati = String.Empty
        Try
            result = Cifra(SNKey, Me.RispostaSegreta, daticifrati, errMsg)
        Catch ex As Exception
            result = -1
            errMsg = ex.ToString()
        End Try
        Return CStr(result)
    End Function

    ''' <summary>
    ''' Reports only whether the text parses as a Double; it does not encrypt anything.
    ''' </summary>
    Private Shared Function Cifra(ByVal dato As String) As Boolean
        Dim result As Boolean = False
        Try
            Dim val As Double = 0
            result = Double.TryParse(dato, val)
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Returns 0 on success and -1 on exception; result holds the ciphertext as produced by
    ''' HexConvert.ToStringa. Each ASCII byte of dato becomes four decimal digits, so 'A' (65) gives
    ''' "0065". That digit string goes through HexConvert.ToBytes before Triple DES encryption with
    ''' the key bytes decoded from chiave. Encoding.ASCII turns non-ASCII characters into '?'.
    ''' </summary>
    Private Shared Function Cifra(ByVal chiave As String, ByVal dato As String, ByRef result As String, ByRef errMsg As String) As Integer
        ' res starts at 0 by default, so only the Catch changes it.
        Dim res As Integer
        result = String.Empty
        errMsg = String.Empty
        Try
            Dim c() As Byte = HexConvert.ToBytes(chiave)
            Dim g As GestioneCriptatura = New GestioneCriptatura()
            Dim dataToProces As New List(Of Byte)()
            Dim temp As StringBuilder = New StringBuilder(String.Empty)
            For Each bb As Byte In Encoding.ASCII.GetBytes(dato)
                temp.Append(bb.ToString("0000"))
            Next
            dataToProces.AddRange(HexConvert.ToBytes(temp.ToString()))


            ' Nothing is passed for the IV, since ECB mode does not use one.
            Dim crp() As Byte = g.Encrypt(dataToProces.ToArray(), CType(c, Byte()), Nothing)
            result = HexConvert.ToStringa(CType(crp, Byte()), False)
        Catch ex As Exception
            res = -1
            errMsg = ex.ToString()
        End Try

        Return res
    End Function
    ''' <summary>
    ''' Reverses Cifra. The decrypted bytes are turned back into text by HexConvert.ToStringa and
    ''' read four characters at a time as decimal numbers, each becoming one character, so "0065"
    ''' gives 'A'. Groups that parse to 0, such as those from the zero padding added during
    ''' encryption, become NUL characters that TrimEnd removes. A group over 255 or containing
    ''' non-digits makes Convert.ToByte throw, giving -1.
    ''' </summary>
    Public Shared Function Decifra(ByVal chiave As String, ByVal dato As String, ByRef result As String, ByRef errMsg As String) As Integer
        Dim res As Integer
        result = String.Empty
        errMsg = String.Empty
        Try
            Dim c() As Byte = HexConvert.ToBytes(chiave)
            Dim g As GestioneCriptatura = New GestioneCriptatura()
            Dim dato1() As Byte = HexConvert.ToBytes(dato)
            Dim tem() As Byte = g.Decrypt(CType(dato1, Byte()), CType(c, Byte()), Nothing)
            Dim dtemp As String = HexConvert.ToStringa(CType(tem, Byte()), False)
            Dim db As StringBuilder = New StringBuilder(String.Empty, 512)
            Dim datereale As StringBuilder = New StringBuilder(String.Empty)


            ' Step 4 with upper bound Length - 4 skips any trailing group shorter than four
            ' characters.
            For i As Integer = 0 To dtemp.Length - 4 Step 4
                Dim ccc As String = dtemp.Substring(i, 4)


                Dim bb As Byte = Convert.ToByte(ccc)
                datereale.Append(ChrW(bb))
            Next

            result = datereale.ToString().TrimEnd(ChrW(0))
        Catch ex As Exception
            res = -1
            errMsg = ex.ToString()
        End Try
        Return res
    End Function
End Structure
