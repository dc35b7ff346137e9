Imports System.IO
Imports System.Text
Imports System.Xml.Serialization
Imports System.Security.Cryptography

Public Class LicenzaPalmari
    Private _NumeroLicenze As Integer

    Public Sub New()
        NumeroLicenze = 0
    End Sub

    Public Property NumeroLicenze() As Integer
        Get
            Return _NumeroLicenze
        End Get
        Set(ByVal value As Integer)
            _NumeroLicenze = value
        End Set
    End Property

    ''' <summary>
    ''' A fixed file in the application base directory, shared by Carica and Salva.
    ''' </summary>
    Private Shared _nomeFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LicenzaPalmari.txt")

    ''' <summary>
    ''' Returns 0 with a default object holding NumeroLicenze 0 when the file is absent. Returns -1
    ''' with the exception text when reading or XML parsing fails, and licenza is then left as that
    ''' default.
    ''' </summary>
    Public Shared Function Carica(ByVal SN As String, ByRef licenza As LicenzaPalmari, ByRef errMsg As String) As Integer
        Dim result As Integer = 0

        licenza = New LicenzaPalmari
        errMsg = String.Empty
        Try
            If IO.File.Exists(LicenzaPalmari._nomeFile) Then
                ' carica il file delle licenze palmari
                Using reader As StreamReader = New StreamReader(LicenzaPalmari._nomeFile, System.Text.Encoding.ASCII)
                    ' XmlSerializer rebuilds the object through the public parameterless
                    ' constructor and the public NumeroLicenze property.
                    Dim ser As XmlSerializer = New XmlSerializer(licenza.GetType)
                    licenza = CType(ser.Deserialize(reader), LicenzaPalmari)
                End Using
            End If
        Catch ex As Exception
            result = -1
            errMsg = ex.ToString()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Overwrites the whole file as ASCII XML. A Nothing licenza is replaced by a default one,
    ''' which the caller also receives through ByRef. Any write failure gives -1 with the exception
    ''' text.
    ''' </summary>
    Public Shared Function Salva(ByVal SN As String, ByRef licenza As LicenzaPalmari, ByRef errMsg As String) As Integer
        Dim result As Integer = 0

        If licenza Is Nothing Then licenza = New LicenzaPalmari
        errMsg = String.Empty
        Try
            ' salva il file delle licenze palmari
            Using writer As StreamWriter = New StreamWriter(LicenzaPalmari._nomeFile, False, System.Text.Encoding.ASCII)
                Dim ser As XmlSerializer = New XmlSerializer(licenza.GetType)
                ser.Serialize(writer, licenza)
            End Using
        Catch ex As Exception
            result = -1
            errMsg = ex.ToString()
        End Try
        Return result
    End Function

End Class
