Imports System.Security.Cryptography
Imports System.IO


Public Class GestioneCriptatura
    ''' <summary>
    ''' Triple DES in ECB mode, so the cipher does not use the IV, and the key must be a valid 16-
    ''' or 24-byte Triple DES key. Zero padding extends the input to a multiple of 8 bytes: 5 bytes
    ''' in gives 8 bytes out, while input already a multiple of 8 gets no extra block. Any
    ''' exception, including a bad key, returns Nothing.
    ''' </summary>
    Public Function Encrypt(ByVal inputInBytes() As Byte, ByVal key() As Byte, ByVal iv() As Byte) As Byte()
        Try
            Dim tripleDes As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider()

            tripleDes.Mode = CipherMode.ECB
            If (iv IsNot Nothing) Then
                tripleDes.IV = iv
            End If
            tripleDes.Key = key
            tripleDes.Padding = PaddingMode.Zeros

            Dim tripleDesTransform As ICryptoTransform = tripleDes.CreateEncryptor(key, iv)
            Dim outputStream As MemoryStream

            outputStream = New MemoryStream
            Dim cryptStream As CryptoStream = _
                 New CryptoStream(outputStream, tripleDesTransform, _
                  CryptoStreamMode.Write)

            cryptStream.Write(inputInBytes, 0, inputInBytes.Length)

            ' FlushFinalBlock must run before the stream is read, otherwise the last padded block
            ' is not written to outputStream.
            cryptStream.FlushFinalBlock()

            outputStream.Position = 0

            ' A VB array bound is the last index, hence Length - 1; the array then matches the
            ' ciphertext length exactly.
            Dim outputInBytes(CInt(outputStream.Length - 1)) As Byte

            outputStream.Read(outputInBytes, 0, CInt(outputStream.Length))

            cryptStream.Close()

            Return outputInBytes

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mirrors Encrypt but removes no padding. Input must be a multiple of 8 bytes, otherwise
    ''' FlushFinalBlock throws and the method returns Nothing. The zero bytes Encrypt added stay at
    ''' the end of the result for the caller to strip.
    ''' </summary>
    Public Function Decrypt(ByVal inputInBytes() As Byte, ByVal key() As Byte, ByVal iv() As Byte) As Byte()

        Try
            Dim tripleDes As New TripleDESCryptoServiceProvider
            tripleDes.Mode = CipherMode.ECB
            If (iv IsNot Nothing) Then
                tripleDes.IV = iv
            End If
            tripleDes.Key = key
            tripleDes.Padding = PaddingMode.None
            Dim tripleDesTransform As ICryptoTransform = tripleDes.CreateDecryptor(key, iv)
            Dim outputStream As MemoryStream
            outputStream = New MemoryStream
            Dim cryptStream As CryptoStream = New CryptoStream(outputStream, tripleDesTransform, CryptoStreamMode.Write)
            cryptStream.Write(inputInBytes, 0, inputInBytes.Length)
            cryptStream.FlushFinalBlock()
            outputStream.Position = 0

            Dim outputInBytes(CInt(outputStream.Length - 1)) As Byte
            outputStream.Read(outputInBytes, 0, CInt(outputStream.Length))
            cryptStream.Close()

            Return outputInBytes

        Catch ex As Exception
            Return Nothing
        End Try

    End Function
End Class
