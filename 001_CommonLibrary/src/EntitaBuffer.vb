Imports System.IO


Public Class EntitaBuffer
    '     [ MSGID | LUN | APP | DATA ]
    ' Periferica e entita sono contenuti MSGID
    Public Tipo As Byte
    Public Periferica As Byte
    Public Stato As Byte
    ''' <summary>
    ''' Holds payload bytes only; Periferica and Stato are written separately.
    ''' </summary>
    Public Buffer As List(Of Byte) = New List(Of Byte)()
#Region "Constructors DeCostructors"

    Public Sub New()
        'nulla
    End Sub
    Public Sub New(ByVal Tipo As Byte, ByVal periferica As Byte, ByVal Stato As Byte, ByVal dati As Byte())
        Me.Tipo = Tipo
        Me.Periferica = periferica
        Me.Stato = Stato
        Buffer.AddRange(dati)
    End Sub

#End Region

    ''' <summary>
    ''' Layout is 1 byte Tipo, a 4-byte little-endian Int32 length, Periferica, Stato, then the
    ''' payload. The length also counts Periferica and Stato, so a 3-byte Buffer gives length 5 and
    ''' a 10-byte message.
    ''' </summary>
    Public Function ToSendTLV() As Byte()
        Using ms As New MemoryStream()
            Dim writer As New BinaryWriter(ms)

            Dim lungTot As Integer = Me.Buffer.Count + 2
            ' scrivo Tipo
            writer.Write(Me.Tipo)
            ' scrivo lunghezza pari al numero di byte in buffer + 2
            writer.Write(lungTot)
            writer.Write(Me.Periferica)
            writer.Write(Me.Stato)
            ' scrivo il valore 
            writer.Write(Me.Buffer.ToArray())
            writer.Flush()
            Return ms.ToArray()
        End Using


    End Function
    ''' <summary>
    ''' Reads the layout written by ToSendTLV, where lun - 2 payload bytes follow Stato. A length
    ''' below 3 yields an empty Buffer. Too few bytes in dati make BinaryReader throw
    ''' EndOfStreamException, and extra bytes past the length are ignored.
    ''' </summary>
    Public Shared Function ParseTLV(ByVal dati As Byte()) As EntitaBuffer
        Dim entita As EntitaBuffer = New EntitaBuffer()
        Using ms As New MemoryStream(dati)
            Dim reader As New BinaryReader(ms)
            entita.Tipo = reader.ReadByte()
            Dim lun As Integer = reader.ReadInt32()
            entita.Periferica = reader.ReadByte()
            entita.Stato = reader.ReadByte()
            Dim i As Integer
            For i = 1 To lun - 2
                entita.Buffer.Add(reader.ReadByte())
            Next

        End Using

        Return entita
    End Function
End Class
