Imports System.Text

Public Class HexConvert
#Region " conversione in byte stream "
    ''' <summary>
    ''' Parses a hex string such as "1f-ff" or "0x1FFF" into bytes, two digits per byte. After
    ''' nulls, dashes and the prefix are stripped, the length must be even, since each pass reads
    ''' Value.Chars(i + 1).
    ''' </summary>
    Public Shared Function ToBytes(ByVal Value As String) As Byte()
        'Rimuove eventuale terminatore 0 in LitteEndian e separatore
        Value = Value.Replace(vbNullChar, String.Empty)
        Value = Value.Replace("-", String.Empty)

        If Value.StartsWith("0x") Or Value.StartsWith("0X") Then
            Value = Value.Remove(0, 2)
        End If

        Dim bReturn As New List(Of Byte)
        Dim c1 As Char
        Dim c2 As Char

        For i As Int32 = 0 To Value.Length - 1 Step 2
            c1 = Value.Chars(i)
            c2 = Value.Chars(i + 1)

            ' The high digit is shifted into the upper nibble and the low digit is ORed in: "1F"
            ' gives 0x10 Or 0x0F = 31.
            Dim d As Byte = Byte.Parse(c1, Globalization.NumberStyles.HexNumber) << 4
            d = d Or Byte.Parse(c2, Globalization.NumberStyles.HexNumber)
            bReturn.Add(d)
        Next

        Return bReturn.ToArray()
    End Function
#End Region

#Region " Conversione da byte stream a esadecimale "

    Public Shared Function ToStringa(ByVal Bytes() As Byte) As String
        Return ToStringa(Bytes, True)
    End Function

    ''' <summary>
    ''' Emits lowercase two-digit pairs, dash-separated when ByteSpace is True; for example {31,
    ''' 255} gives "1f-ff", which ToBytes reads back.
    ''' </summary>
    Public Shared Function ToStringa(ByVal Bytes() As Byte, ByVal ByteSpace As Boolean) As String
        Dim sb As StringBuilder = New StringBuilder

        Dim i As Integer
        For i = 0 To Bytes.Length - 1
            sb.Append(Bytes(i).ToString("x2"))
            If ByteSpace And i < (Bytes.Length - 1) Then
                sb.Append("-")
            End If
        Next

        Return sb.ToString()
    End Function

#End Region

End Class
