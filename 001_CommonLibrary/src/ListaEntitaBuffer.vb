Imports System.Net.Sockets
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Lista delle entità presenti nel buffer
''' </summary>
Public Class ListaEntitaBuffer
    Inherits List(Of EntitaBuffer)

    ''' <summary>
    ''' Restituisce la prima entità presente nella lista
    ''' </summary>
    Public Function Decoda() As EntitaBuffer
        ' The lock makes the count check, the read and the removal one step for callers of Decoda.
        ' Items leave in the order they were added.
        SyncLock Me
            If MyBase.Count > 0 Then
                Dim r As EntitaBuffer = Me(0)
                MyBase.RemoveAt(0)
                Return r
            Else
                ' An empty list returns Nothing instead of throwing, so callers must test for
                ' Nothing.
                Return Nothing
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Accoda un nuovo elemento alla lista
    ''' </summary>
    Public Sub Accoda(ByVal Tipo As Byte, ByVal periferica As Byte, ByVal Stato As Byte, ByVal dati() As Byte)
        SyncLock Me
            MyBase.Add(New EntitaBuffer(Tipo, periferica, Stato, dati))
        End SyncLock
    End Sub
End Class
