''' <summary>
''' Works out, once at construction, which edition the installed license unlocks and exposes it as a
''' set of yes/no feature switches. The constructor builds the Light license first and passes its
''' serial to the MagazinoLight, Professional and Demo objects. It then tries the editions from
''' richest to poorest, and the first check that returns 0 fixes _TipoLicenza. A separate Ristora
''' license, keyed on the reversed serial, is checked on its own and read through the Risto
''' properties. Shared functions activate a key, or test a key string, without using an instance.
''' </summary>
Public Class GestoreLicenze
    Private _SN As String
    Private oLicDEMO As LicenzaDEMO
    Private oLicLight As LicenzaLight
    Private oLicPro As LicenzaProfessional
    Private oLicMagLight As LicenzaMagazinoLight
    ''' <summary>
    ''' Starts at NonAttiva and stays there unless one of the four checks returns 0; each If tests
    ''' this value, so a later check runs only while no edition has matched.
    ''' </summary>
    Private _TipoLicenza As TipologieLicenze = TipologieLicenze.NonAttiva

    Public Sub New()
        Dim msgErr As String = String.Empty
        Try
            ' Carica la Licenza correntemente in uso
            oLicLight = New LicenzaLight()
            ' The Light license is created first because its SN is the serial that every other
            ' license object here is bound to.
            oLicDEMO = New LicenzaDEMO(oLicLight.SN)

            oLicPro = New LicenzaProfessional(oLicLight.SN)

            oLicMagLight = New LicenzaMagazinoLight(oLicLight.SN)

            _SN = oLicLight.SN

            ' Controlla prima la versione Mag Light poi Pro e poi la Light
            If _TipoLicenza = TipologieLicenze.NonAttiva AndAlso oLicMagLight.ControllaLicenza(msgErr) = 0 Then
                _TipoLicenza = TipologieLicenze.MagazinoLight
            End If
            If _TipoLicenza = TipologieLicenze.NonAttiva AndAlso oLicPro.ControllaLicenza(msgErr) = 0 Then
                _TipoLicenza = TipologieLicenze.Professional
            End If
            If _TipoLicenza = TipologieLicenze.NonAttiva AndAlso oLicLight.ControllaLicenza(msgErr) = 0 Then
                _TipoLicenza = TipologieLicenze.Light
            End If
            If _TipoLicenza = TipologieLicenze.NonAttiva AndAlso oLicDEMO.ControllaLicenza(msgErr) = 0 Then
                _TipoLicenza = TipologieLicenze.Demo
            End If

            ' The Ristora license is checked whatever edition was found; its result code is
            ' dropped, and its state is read later through oLicRistora.
            oLicRistora = New LicenzaRistora(SNRISTORA)
            oLicRistora.ControllaLicenza(msgErr)

            If _TipoLicenza = TipologieLicenze.NonAttiva Then
                _TipoLicenza = TipologieLicenze.NonAttiva
            End If

        Catch ex As Exception
            msgErr = ex.ToString()
        End Try
    End Sub

    Public ReadOnly Property TipoLicenza() As TipologieLicenze
        Get
            Return _TipoLicenza
        End Get
    End Property

    Public ReadOnly Property SN() As String
        Get
            Return _SN
        End Get
    End Property

#Region " Proprietà operative in base al tipo licenza attiva "

    Public ReadOnly Property UtilizzaFiscalPrinter() As Boolean
        Get
            Dim result As Boolean = False
            ' Light, Professional and MagazinoLight enable the fiscal printer; Demo and NonAttiva
            ' do not.
            If (TipoLicenza = TipologieLicenze.Light) Or (TipoLicenza = TipologieLicenze.Professional) Or (TipoLicenza = TipologieLicenze.MagazinoLight) Then
                result = True
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property UtilizzaSleepPrinter() As Boolean
        Get
            Dim result As Boolean = False
            ' Granted to Professional and MagazinoLight only; the same pair also gates tables,
            ' tallons, end-of-month invoices and GrattaEVinci below.
            If (TipoLicenza = TipologieLicenze.Professional) Or (TipoLicenza = TipologieLicenze.MagazinoLight) Then
                result = True
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property ConfiguraNumeroTavoli() As Boolean
        Get
            Dim result As Boolean = False
            If (TipoLicenza = TipologieLicenze.Professional) Or (TipoLicenza = TipologieLicenze.MagazinoLight) Then
                result = True
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property TallonsRestoTicket() As Boolean
        Get
            Dim result As Boolean = False
            If (TipoLicenza = TipologieLicenze.Professional) Or (TipoLicenza = TipologieLicenze.MagazinoLight) Then
                result = True
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property MagazinoBase() As Boolean
        Get
            Dim result As Boolean = False
            ' Only the MagazinoLight edition gets this, as with GestioneOperatori.
            If (TipoLicenza = TipologieLicenze.MagazinoLight) Then
                result = True
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property FatturaFineMese() As Boolean
        Get
            Dim result As Boolean = False
            If (TipoLicenza = TipologieLicenze.Professional) Or (TipoLicenza = TipologieLicenze.MagazinoLight) Then
                result = True
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property GestioneGrattaEVinci() As Boolean
        Get
            Dim result As Boolean = False
            If (TipoLicenza = TipologieLicenze.Professional) Or (TipoLicenza = TipologieLicenze.MagazinoLight) Then
                result = True
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property GestioneOperatori() As Boolean
        Get
            Dim result As Boolean = False
            If (TipoLicenza = TipologieLicenze.MagazinoLight) Then
                result = True
            End If
            Return result
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Assigned only in the constructor, after the four edition checks; the Risto properties below
    ''' read it directly.
    ''' </summary>
    Private oLicRistora As LicenzaRistora

    Public ReadOnly Property SNRISTORA() As String
        Get
            ' Reverses the serial character by character, so SN "AB12" gives "21BA"; a Nothing SN
            ' yields an empty string.
            Dim result As String = New String(If(SN, String.Empty).ToCharArray().Reverse().ToArray())
            Return result
        End Get
    End Property

    Public ReadOnly Property LicenzaRistoAttiva() As Boolean
        Get
            Return oLicRistora.LicenzaRistoAttiva
        End Get
    End Property

    Public ReadOnly Property AlfaStatoLicenzaRisto() As String
        Get
            Return oLicRistora.AlfaStatoLicenzaRisto
        End Get
    End Property

    Public ReadOnly Property NumeroTerminaliAutorizzati() As Integer
        Get
            Return oLicRistora.NumeroTerminaliAccettati
        End Get
    End Property

    ''' <summary>
    ''' Prepaid cards follow the Ristora license alone, not the edition.
    ''' </summary>
    Public ReadOnly Property GestioneCartePrepagate() As Boolean
        Get
            Return LicenzaRistoAttiva
        End Get
    End Property

#Region " Attivazione Licenza "

    ''' <summary>
    ''' Activation always goes through a fresh LicenzaLight, and its return code is passed back
    ''' unchanged. A result of -1 plus the exception text signals a throw during activation. The
    ''' constructor call sits outside the Try, so exceptions from it reach the caller.
    ''' </summary>
    Public Shared Function AttivaLicenza(ByVal Key As String, ByRef msgErr As String) As Integer
        Dim result As Integer = 0
        msgErr = String.Empty
        Dim ol As New LicenzaLight()
        Try
            result = ol.AttivaLicenza(Key, msgErr)
        Catch ex As Exception
            result = -1
            msgErr = ex.ToString()
        End Try
        Return result
    End Function

    Public Shared Function AttivaLicenzaRisto(ByVal Key As String, ByRef msgErr As String) As Integer
        Dim result As Integer = 0
        msgErr = String.Empty
        ' Built with an empty serial, unlike the instance in the constructor, which uses
        ' SNRISTORA.
        Dim ol As New LicenzaRistora(String.Empty)
        Try
            result = ol.AttivaLicenza(Key, msgErr)
        Catch ex As Exception
            result = -1
            msgErr = ex.ToString()
        End Try
        Return result
    End Function

    Public Shared Function AttivaLicenzaReport(ByVal Key As String, ByRef msgErr As String) As Integer
        Dim result As Integer = 0
        msgErr = String.Empty
        Dim ol As New LicenzaReport()
        Try
            result = ol.AttivaLicenza(Key, msgErr)
        Catch ex As Exception
            result = -1
            msgErr = ex.ToString()
        End Try
        Return result
    End Function

#End Region

#Region " Controllo Licenza "

    ''' <summary>
    ''' Errors from the check are swallowed; the caller reads the outcome from the returned
    ''' LicenzaReport.
    ''' </summary>
    Public Shared Function ControlloLicenzeReport() As LicenzaReport
        Dim result As New LicenzaReport()
        Dim msgErr As String = String.Empty
        Try
            result = New LicenzaReport()
            result.ControllaLicenza(msgErr)
        Catch ex As Exception
            msgErr = ex.ToString()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Tests a key string rather than the installed license, with the same MagazinoLight,
    ''' Professional, Light, Demo priority as the constructor. When nothing matches, the result is
    ''' NonValida rather than NonAttiva.
    ''' </summary>
    Public Shared Function CheckLicenza(ByVal KeyInFile As String, ByRef msgErr As String) As TipologieLicenze
        Dim oLicDEMO As New LicenzaDEMO
        Dim oLicLight As New LicenzaLight
        Dim oLicPro As New LicenzaProfessional

        Dim oLicMagLight As New LicenzaMagazinoLight

        Dim Tipo As TipologieLicenze = TipologieLicenze.NonValida

        msgErr = String.Empty

        Try
            ' Controlla prima la versione Mag Light poi Pro e poi la Light
            If Tipo = TipologieLicenze.NonValida AndAlso oLicMagLight.CheckLicenza(KeyInFile, msgErr) = 0 Then
                Tipo = TipologieLicenze.MagazinoLight
            End If
            If Tipo = TipologieLicenze.NonValida AndAlso oLicPro.CheckLicenza(KeyInFile, msgErr) = 0 Then
                Tipo = TipologieLicenze.Professional
            End If
            If Tipo = TipologieLicenze.NonValida AndAlso oLicLight.CheckLicenza(KeyInFile, msgErr) = 0 Then
                Tipo = TipologieLicenze.Light
            End If
            If Tipo = TipologieLicenze.NonValida AndAlso oLicDEMO.CheckLicenza(KeyInFile, msgErr) = 0 Then
                Tipo = TipologieLicenze.Demo
            End If

        Catch ex As Exception
            ' An exception discards any edition already matched, unlike the constructor, which
            ' keeps it.
            Tipo = TipologieLicenze.NonValida
            msgErr = ex.ToString
        End Try

        Return Tipo
    End Function

#End Region

End Class
