Imports System.Xml.Serialization
Imports System.IO
Imports System.Reflection

Public Class ConfAdapter

    ' ----------------------------------------------------------------------------------------------------
    Private Shared Client_Lock As New Object
    ' ----------------------------------------------------------------------------------------------------
    <XmlElement()> _
    Public Property Adapter() As String
        Get
            Return m_Adapter
        End Get
        Set(ByVal value As String)
            m_Adapter = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to an empty string. The same value is written when no Adapter.xml exists yet.
    ''' </summary>
    Private m_Adapter As String = String.Empty
    ' ----------------------------------------------------------------------------------------------------
    Private Sub New()
        ' nulla
    End Sub
    ''' <summary>
    ''' Shared instance. Cfg creates it, and leggikey replaces it with the copy deserialized from
    ''' disk.
    ''' </summary>
    Private Shared _Cfg As ConfAdapter = Nothing
    Public Shared ReadOnly Property Cfg() As ConfAdapter
        Get
            ' The first access creates a blank instance and calls Leggi, which swaps _Cfg for the
            ' instance read from disk. If no file exists, Chiavedefault re-enters Cfg on the same
            ' thread; Monitor locks are reentrant, so this does not block. It finds _Cfg already
            ' set, writes a default file and rereads it. If reading fails, _Cfg stays the blank
            ' instance.
            SyncLock (Client_Lock)
                If (_Cfg Is Nothing) Then
                    _Cfg = New ConfAdapter()
                    Leggi()
                End If
                Return _Cfg
            End SyncLock
        End Get
    End Property
    ' ----------------------------------------------------------------------------------------------------
    Public Shared Sub Save(ByVal filename As String)
        Try
            ' filename is a folder, and the file is always Adapter.xml inside it.
            Dim fn As String = Path.Combine(filename, "Adapter.xml")
            ' Create followed by Close truncates any existing file to zero length. Without it,
            ' OpenWrite would leave bytes from a longer old file after the new XML.
            Dim fp As Stream = File.Create(fn)
            fp.Close()
            Using fout As FileStream = File.OpenWrite(fn)
                Dim xs As New XmlSerializer(GetType(ConfAdapter))
                ' Serializes the shared _Cfg, not a passed instance. Any exception, including a
                ' missing folder, is caught and discarded, so the caller gets no signal.
                xs.Serialize(fout, _Cfg)
            End Using

        Catch ex As Exception
        End Try
    End Sub
    Public Shared Sub Save()
        Save(GetUserConfigPath())
    End Sub
    Public Shared Function Leggi() As Object
        ' The default location is the folder of the entry assembly.
        Dim fn As String = Path.Combine(GetUserConfigPath(), "Adapter.xml")
        Return leggikey(fn)
    End Function
    Public Shared Function Leggi(ByVal Filename As String) As Object
        Dim fn As String = Path.Combine(Filename, "Adapter.xml")
        Return leggikey(fn)
    End Function
    Private Shared Function leggikey(ByVal fn As String) As ConfAdapter
        Try
            If (File.Exists(fn)) Then
                Using fin As FileStream = File.OpenRead(fn)
                    Dim xs As New XmlSerializer(GetType(ConfAdapter))
                    ' Deserialization replaces the shared instance as a side effect, so
                    ' Leggi(folder) also changes what Cfg returns.
                    _Cfg = CType(xs.Deserialize(fin), ConfAdapter)
                    Return _Cfg
                End Using
            Else
                ' When the file is missing, a default file with an empty Adapter is written and
                ' the method recurses once. If the write did not create the file, it returns
                ' Nothing rather than recursing again.
                Chiavedefault(fn)
                If Not File.Exists(fn) Then
                    Return Nothing
                End If
                Return leggikey(fn)
            End If
        Catch ex As Exception
            ' Any read or parse error yields Nothing and leaves _Cfg as it was.
            Return Nothing
        End Try
    End Function
    Private Shared Sub Chiavedefault(ByVal fn As String)
        Dim filename As String = Path.GetDirectoryName(fn)

        ' Goes through Cfg, so this call creates the instance if it does not exist yet.
        Cfg.Adapter = String.Empty
        Save(filename)
    End Sub
    Private Shared Function GetUserConfigPath() As String
        Dim assm As Assembly = Assembly.GetEntryAssembly
        ' CodeBase is a file URI; LocalPath turns it into a filesystem path before the directory
        ' is taken.
        Dim assmUri As New Uri(assm.GetName.CodeBase)
        Dim userLocalConfigFolder As String = Path.GetDirectoryName(assmUri.LocalPath)
        userLocalConfigFolder = userLocalConfigFolder.Replace("file://", "")
        Return userLocalConfigFolder
    End Function
    ' ----------------------------------------------------------------------------------------------------

End Class
