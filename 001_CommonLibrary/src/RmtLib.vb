Imports System.Management
Imports System.IO

''' <summary>
''' Shared helpers that read machine facts through WMI and performance counters, change computer
''' name, workgroup and network settings, and list, kill or start processes. Every value is held in
''' a Shared field, so all callers in the process see the same last-read values.
''' </summary>
Public Class RmtLib
    Shared lock As New Object()
    ''' <summary>
    ''' Each getter runs a fresh WMI query before returning. If the query fails or finds nothing,
    ''' the backing field keeps whatever an earlier call stored, or Nothing if none did.
    ''' </summary>
    Public Shared ReadOnly Property SnDisco() As String
        Get
            VediSnDisco()
            Return _SnDisco
        End Get
    End Property
    Public Shared ReadOnly Property CaptionDisco() As String
        Get
            VediSnDisco()
            Return _Captiondisco
        End Get
    End Property
    Public Shared ReadOnly Property SnVolume() As String
        Get
            VediSnVolume()
            Return _SnVolume
        End Get
    End Property
    Public Shared ReadOnly Property ProcessorName() As String
        Get
            VediProcessore()
            Return _ProcessorName
        End Get
    End Property
    Public Shared ReadOnly Property ProcessorId() As String
        Get
            VediProcessore()
            Return _ProcessorId
        End Get
    End Property
    Public Shared ReadOnly Property BiosVersion() As String
        Get
            VediBios()
            Return _BiosVersion
        End Get
    End Property
    Public Shared ReadOnly Property BiosDate() As String
        Get
            VediBios()
            Return _BiosDate
        End Get
    End Property
    Public Shared ReadOnly Property NomeHost() As String
        Get
            VediNomi()
            Return _NomeHost
        End Get
    End Property
    Public Shared ReadOnly Property NomeWork() As String
        Get
            VediNomi()
            Return _NomeWork
        End Get
    End Property
    Public Shared ReadOnly Property MemoriaTotale() As Long
        Get
            VediNomi()
            Return _MemoriaTotale
        End Get
    End Property
    Public Shared ReadOnly Property NomeUser() As String
        Get
            ' This is read from the current thread's principal, not from WMI, so it reflects
            ' whatever identity the running code has set on the thread.
            _NomeUser = System.Threading.Thread.CurrentPrincipal.Identity.Name
            Return _NomeUser
        End Get
    End Property
    Public Shared ReadOnly Property NomeSop() As String
        Get
            VediSop()
            Return _NomeSop
        End Get
    End Property
    ''' <summary>
    ''' The list instance is shared and is cleared and refilled in place by VediAdapter, so a
    ''' reference a caller kept from an earlier call changes on the next read.
    ''' </summary>
    Public Shared ReadOnly Property NomeAdapter() As List(Of String)
        Get
            VediAdapter()
            Return _NomeAdapter
        End Get
    End Property
    ''' <summary>
    ''' The network getters below all call VediRete, which reads only the adapter whose Description
    ''' equals ConfAdapter.Cfg.Adapter.
    ''' </summary>
    Public Shared ReadOnly Property DescrAdapter() As String
        Get
            VediRete()
            Return _DescrAdapter
        End Get
    End Property
    Public Shared ReadOnly Property IpGateway() As String
        Get
            VediRete()
            ' The address arrays can be Nothing, for example when no adapter matched. The
            ' null-conditional index then yields Nothing instead of throwing, and otherwise
            ' returns only the first entry.
            Return _IpGateway?(0)
        End Get
    End Property
    Public Shared ReadOnly Property Mask() As String
        Get
            VediRete()
            Return _Mask?(0)
        End Get
    End Property
    Public Shared ReadOnly Property IpAddress() As String
        Get
            VediRete()
            Return _IpPc?(0)
        End Get
    End Property
    Public Shared ReadOnly Property Mac() As String
        Get
            VediRete()
            Return _Mac
        End Get
    End Property
    Public Shared ReadOnly Property DhcpStatus() As String
        Get
            VediRete()
            Return _Dhcp
        End Get
    End Property
    ''' <summary>
    ''' In these Dim lists, the names declared with () are String arrays, because the trailing As
    ''' String applies to every name in the list.
    ''' </summary>
    Private Shared _SnDisco, _Captiondisco, _SnVolume, _ProcessorName, _ProcessorId, _BiosDate, _NomeHost, _NomeWork As String
    Private Shared _BiosVersion As String
    Private Shared _NomeUser As String
    Private Shared _NomeSop As String
    Private Shared _NomeAdapter As New List(Of String)
    Private Shared _DescrAdapter, _IpGateway(), _Mask(), _IpPc(), _Mac As String
    Private Shared _MemoriaTotale As Long
    Private Shared _Dhcp As String
    Private Shared ramMemoryCounter As PerformanceCounter = Nothing
    Private Shared cpuUsageCounter As PerformanceCounter = Nothing
    ''' <summary>
    ''' The counter is created on first use and then reused. NextValue returns a Single, which is
    ''' narrowed to Long here.
    ''' </summary>
    Public Shared ReadOnly Property MemoriaDisp() As Long
        Get
            If ramMemoryCounter Is Nothing Then ramMemoryCounter = New PerformanceCounter("Memory", "Available Bytes", True)
            Return ramMemoryCounter.NextValue
        End Get
    End Property
    Public Shared ReadOnly Property UsageCpu() As Single
        Get
            ' A rate counter such as % Processor Time needs two samples, so the first NextValue
            ' after creation returns 0. Only later reads give real usage.
            If cpuUsageCounter Is Nothing Then cpuUsageCounter = New PerformanceCounter("Processor", "% Processor Time", "_Total")
            Return cpuUsageCounter.NextValue
        End Get
    End Property
    ''' <summary>
    ''' Only processors whose status is OK are read. With several matches, the fields end up holding
    ''' the last instance enumerated, and any error leaves them unchanged.
    ''' </summary>
    Public Shared Sub VediProcessore()
        Try
            'VEDO IL NOME DEL PROCESSORE
            Dim Ricerca = New ManagementObjectSearcher("Select * From Win32_Processor where status='OK'")
            Dim Trovati = Ricerca.Get
            Dim risultato As ManagementObject
            For Each risultato In Trovati
                _ProcessorName = risultato.Item("Name")
                _ProcessorId = risultato.Item("ProcessorId")
            Next
        Catch ex As Exception
        End Try
    End Sub
    Public Shared Sub VediBios()
        Try
            Dim Ricerca = New ManagementObjectSearcher("Select * From Win32_bios")
            Dim Trovati = Ricerca.Get
            Dim risultato As ManagementObject
            For Each risultato In Trovati
                _BiosVersion = risultato.Item("SMBIOSBIOSVersion")
                _BiosDate = risultato.Item("ReleaseDate")
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The name, serial number and description are taken from the last logical disk that passes the
    ''' test. Errors are swallowed, so the old values stay in place.
    ''' </summary>
    Public Shared Sub VediSnDisco()
        Try
            Dim Ricerca = New ManagementObjectSearcher("Select * From Win32_LogicalDisk")
            Dim Trovati = Ricerca.Get
            Dim risultato As ManagementObject
            For Each risultato In Trovati
                ' The comparison is made against the string "0". A missing property makes the
                ' indexer throw, which the Catch absorbs and leaves _SnDisco as it was.
                If risultato.Item("IsCommonLib.RmtLeStation") = "0" Then
                    _SnDisco = risultato.Item("VolumeSerialNumber")
                    _Captiondisco = risultato.Item("Description")
                End If
            Next
        Catch ex As Exception
        End Try

    End Sub
    Public Shared Sub VediSnVolume()
        Try
            Dim Ricerca = New ManagementObjectSearcher("SELECT * FROM Win32_Volume")
            Dim Trovati = Ricerca.Get
            Dim Risultato As ManagementObject

            For Each Risultato In Trovati
                ' The comparison is made against the string "False", so the value is compared in
                ' its string form.
                If Risultato.Item("IsCommonLib.RmtLeStation") = "False" Then
                    _SnVolume = Risultato.Item("serialnumber")
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Host name, workgroup and total physical memory in bytes come from one Win32_ComputerSystem
    ''' query. On failure the two names get a placeholder text, but _MemoriaTotale keeps its
    ''' previous value.
    ''' </summary>
    Public Shared Sub VediNomi()
        Try
            Dim Ricerca = New ManagementObjectSearcher("SELECT * FROM Win32_computersystem")
            Dim Trovati = Ricerca.Get
            Dim Risultato As ManagementObject

            For Each Risultato In Trovati
                _NomeHost = Risultato.Item("Name")
                _NomeWork = Risultato.Item("Workgroup")
                _MemoriaTotale = Risultato.Item("TotalPhysicalMemory")
            Next
            Trovati.Dispose()
            Ricerca.Dispose()
        Catch ex As Exception
            _NomeHost = "NON DISPOSNIBILE"
            _NomeWork = "NON DISPOSNIBILE"
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' This calls the WMI Rename method on the computer-system instance keyed by the old name. It
    ''' returns True only when ReturnValue is 0. Only ManagementException is caught, so any other
    ''' exception reaches the caller.
    ''' </summary>
    Public Shared Function RinominaPc(NomePc As String, User As String, Password As String, NomePcOld As String) As Boolean
        Try
            Dim classInstance As New ManagementObject("Win32_computersystem", "Name='" & NomePcOld & "'", Nothing)
            Dim inParams As ManagementBaseObject = classInstance.GetMethodParameters("rename")
            inParams("Name") = NomePc
            inParams("Password") = Password
            inParams("UserName") = User
            Dim outParams As ManagementBaseObject = classInstance.InvokeMethod("rename", inParams, Nothing)
            classInstance.Dispose()
            inParams.Dispose()
            Return CInt(outParams("ReturnValue")) = 0
        Catch ex As ManagementException
            Return False
        End Try
    End Function
    ''' <summary>
    ''' For each computer-system instance, the machine first leaves its current domain or workgroup
    ''' and then joins NomeWork. The unjoin result is ignored, and only a nonzero join result makes
    ''' the function return False.
    ''' </summary>
    Public Shared Function RinominaWork(NomeWork As String, User As String, Password As String) As Boolean
        Try
            ' This is a five-slot positional argument array for JoinDomainOrWorkgroup. Slots 3 and
            ' 4 stay Nothing.
            Dim inpuParams(4) As String
            Dim prepar(2) As String
            Dim objClass As ManagementClass = New ManagementClass("Win32_ComputerSystem")
            Dim objCollection As ManagementObjectCollection = objClass.GetInstances
            For Each objItem As ManagementObject In objCollection
                prepar(0) = Password
                prepar(1) = User
                ' Unjoin takes password, user name and an options value, in that positional order.
                ' The options value is passed as the string "0".
                prepar(2) = "0"
                objItem.InvokeMethod("UnjoinDomainOrWorkgroup", prepar)

                inpuParams(0) = NomeWork
                inpuParams(1) = Password
                inpuParams(2) = User
                If CInt(objItem.InvokeMethod("JoinDomainOrWorkgroup", inpuParams)) <> 0 Then Return False
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' This sets _NomeSop to "WINDOWS 7" only when an OS Name contains that text. Otherwise the
    ''' field keeps its previous value, or becomes Nothing on an exception.
    ''' </summary>
    Public Shared Sub VediSop()
        Dim Win32_OperatingSystem As New ManagementClass("Win32_OperatingSystem")
        Try
            For Each objOs As ManagementObject In Win32_OperatingSystem.GetInstances()
                Dim caption As String = objOs("Name")
                If caption Is Nothing Then
                    Continue For
                End If
                ' IndexOf must be greater than 0, so a match at the very start of the upper-cased
                ' Name would not count.
                If caption.ToUpper.IndexOf("WINDOWS 7") > 0 Then
                    _NomeSop = "WINDOWS 7"
                    Return
                End If
            Next
        Catch ex As Exception
            _NomeSop = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' This rebuilds the shared adapter list. Only adapters whose Caption contains "PCI" past its
    ''' first character are considered. On Windows 7 an adapter must report PhysicalAdapter. On any
    ''' other OS it must have a configuration entry with the same Description that is IPEnabled.
    ''' </summary>
    Public Shared Sub VediAdapter()
        Try
            _NomeAdapter.Clear()
            Dim Ricerca = New ManagementClass("Win32_NetworkAdapter")
            For Each objMO As ManagementObject In Ricerca.GetInstances()
                Dim caption As String = objMO("Caption")
                If caption Is Nothing Then
                    Continue For
                End If
                If caption.IndexOf("PCI") > 0 Then
                    ' Reading NomeSop runs a new Win32_OperatingSystem query for every candidate
                    ' adapter.
                    If NomeSop = "WINDOWS 7" Then
                        If objMO("PhysicalAdapter") = True Then
                            _NomeAdapter.Add(CStr(objMO("Description")))
                        End If
                    Else

                        ' Every adapter configuration is enumerated for each candidate adapter,
                        ' and entries are paired by Description text alone.
                        Dim Ricerca2 = New ManagementClass("Win32_NetworkAdapterConfiguration")
                        For Each objMG As ManagementObject In Ricerca2.GetInstances()
                            If objMG("Description") <> objMO("Description") Then
                                Continue For
                            End If
                            If objMG("IPEnabled") = True Then
                                _NomeAdapter.Add(CStr(objMO("Description")))
                            End If
                        Next
                    End If
                End If

            Next
        Catch ex As Exception
            ' Because the list was already cleared, an exception part-way through leaves only the
            ' entries added before the failure.
            _Mac = Nothing
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' This copies the settings of the first configuration whose Description equals the configured
    ''' adapter name. If none matches, every field keeps its earlier value.
    ''' </summary>
    Public Shared Sub VediRete()
        Dim adapterConfigurato As String = ConfAdapter.Cfg.Adapter
        Try
            Dim objClass As ManagementClass = New ManagementClass("Win32_NetworkAdapterConfiguration")
            For Each objMO As ManagementObject In objClass.GetInstances()
                If objMO("Description") <> adapterConfigurato Then
                    Continue For
                End If
                _DescrAdapter = CStr(objMO("Description"))
                _IpPc = objMO("IPAddress")
                _Mask = objMO("IPSubnet")
                _IpGateway = objMO("DefaultIPGateway")
                _Mac = CStr(objMO("MacAddress"))
                ' DhcpEnabled is stored as "TRUE" or "FALSE". ModificaRete compares its DHCP
                ' argument against the same "TRUE" text, so a value read here can be passed
                ' straight back.
                _Dhcp = (objMO("DhcpEnabled").ToString.ToUpper)
                Exit For
            Next
        Catch ex As Exception
            _Mac = Nothing
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' This applies settings to the first adapter configuration matching ConfAdapter.Cfg.Adapter.
    ''' It returns True when no adapter matches, because only a failed WMI call or an exception
    ''' returns False.
    ''' </summary>
    Public Shared Function ModificaRete(NuovoIP As String, NuovaNetMask As String, NuovoGateway As String, NuovoDhcp As String) As Boolean

        Dim objMgmtMethodParams As ManagementBaseObject = Nothing
        Dim objMgmtMethodBaseParams As ManagementBaseObject = Nothing
        Dim adapterConfigurato As String = ConfAdapter.Cfg.Adapter
        Dim result As ManagementBaseObject = Nothing

        Try
            Dim objClass As New ManagementClass("Win32_NetworkAdapterConfiguration")
            For Each objMO As ManagementObject In objClass.GetInstances
                If objMO("Description") <> adapterConfigurato Then
                    Continue For
                End If

                ' Any text other than "TRUE", in any letter case, selects a static configuration.
                If NuovoDhcp.ToUpper <> "TRUE" Then

                    objMgmtMethodParams = objMO.GetMethodParameters("EnableStatic")

                    ' The WMI method takes arrays, so the single address and mask are each wrapped
                    ' in a one-element array.
                    objMgmtMethodParams("IPAddress") = New String() {NuovoIP}
                    objMgmtMethodParams("SubnetMask") = New String() {NuovaNetMask}

                    result = objMO.InvokeMethod("EnableStatic", objMgmtMethodParams, Nothing)
                    ' A ReturnValue of 0 or 1 counts as success. For example, 1 passes and 66
                    ' returns False before the gateway is touched, which leaves the new static
                    ' address in place.
                    If CInt(result("ReturnValue")) > 1 Then Return False ' 1: riuscito, serve il riavvio

                    ' Set the gateway address and metric.
                    objMgmtMethodBaseParams = objMO.GetMethodParameters("SetGateways")
                    objMgmtMethodBaseParams("DefaultIPGateway") = New String() {NuovoGateway}
                    ' Each gateway needs a matching entry in the metric array, so one gateway goes
                    ' with one metric of 1.
                    objMgmtMethodBaseParams("GatewayCostMetric") = New Integer() {1}

                    result = objMO.InvokeMethod("SetGateways", objMgmtMethodBaseParams, Nothing)
                    If CInt(result("ReturnValue")) > 1 Then Return False
                Else
                    objMgmtMethodParams = objMO.GetMethodParameters("EnableDHCP")
                    result = objMO.InvokeMethod("EnableDHCP", objMgmtMethodParams, Nothing)
                    If CInt(result("ReturnValue")) > 1 Then Return False
                End If

                Exit For
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This invokes Win32Shutdown with caller-supplied flags on every OS instance. It returns False
    ''' as soon as one call gives a nonzero result.
    ''' </summary>
    Public Shared Function Reboot(C As String) As Boolean
        Try
            Dim outParams As ManagementBaseObject = Nothing
            Dim classInstance As New ManagementClass("Win32_OperatingSystem")
            classInstance.Get()
            ' abilito i privilegi
            classInstance.Scope.Options.EnablePrivileges = True
            Dim inParams As ManagementBaseObject = classInstance.GetMethodParameters("Win32Shutdown")
            ' The flags arrive as a string, and WMI converts them to the parameter's numeric type.
            inParams("Flags") = C
            inParams("Reserved") = "0"
            For Each objOS As ManagementObject In classInstance.GetInstances()
                outParams = objOS.InvokeMethod("Win32Shutdown", inParams, Nothing)
                If CInt(outParams("ReturnValue")) <> 0 Then Return False
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The result is every process name, each preceded by "|". For example, processes a and b give
    ''' "|a|b", and no processes give an empty string. Nothing is returned on error.
    ''' </summary>
    Public Shared Function VediProcessi() As String
        Try
            VediProcessi = String.Empty
            Dim procList() As Process
            Dim index As Integer
            procList = Process.GetProcesses

            For index = 0 To procList.Length - 1
                VediProcessi = VediProcessi & "|" & procList(index).ProcessName
            Next
            Return VediProcessi
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' This kills every process whose name matches exactly and returns True even when none matched.
    ''' The first failed Kill stops the loop and returns False, while processes already killed stay
    ''' killed.
    ''' </summary>
    Public Shared Function KillProcesso(Nome As String) As Boolean
        Try
            Dim procList() As Process
            Dim index As Integer

            procList = Process.GetProcesses

            For index = 0 To procList.Length - 1
                If procList(index).ProcessName = Nome Then
                    procList(index).Kill()
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' This starts the program under the given account without waiting for it to finish. It returns
    ''' "OK", or the full exception text if the start fails.
    ''' </summary>
    Public Shared Function StartProcesso(Nome As String, User As String, Tdom As String, Tpw As String) As String
        Try
            'Password must hand over as a secure string
            Dim spassw As New Security.SecureString
            For i As Integer = 0 To Tpw.Length - 1
                ' The password is copied one character at a time into the SecureString, which has
                ' no constructor taking a plain string.
                spassw.AppendChar(CChar(Tpw.Substring(i, 1)))
            Next

            'the process is going to run
            Dim p As New Process()
            p.StartInfo.FileName = Nome 'Specify exe name.
            p.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            'from the properity of process we can set the user name/domain name and password
            p.StartInfo.UserName = User
            p.StartInfo.Password = spassw
            p.StartInfo.Domain = Tdom
            ' Process.Start accepts UserName and Password only when UseShellExecute is False.
            p.StartInfo.UseShellExecute = False
            p.Start()
            Return "OK"
        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function
    Public Shared Function ValidaIp(Campo As String) As Boolean
        Try
            Dim V() As String = Campo.Split("."c)
            If V.Length > 4 Then
                Return False
                Exit Function
            End If
            For I As Integer = 0 To 3
                If CInt(V(I)) > 255 Then
                    Return False
                    Exit Function
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
''' <summary>
''' This buffers incoming bytes and extracts whole frames made of a 1-byte type, a 4-byte
''' little-endian length and a body of that length.
''' </summary>
Public Class TLVRiassemblatore

    Private buffer As List(Of Byte) = New List(Of Byte)()

    Public Sub Add(bytes As Byte())
        Me.Add(bytes, bytes.Length)
    End Sub

    Public Sub Add(bytes As Byte(), count As Integer)
        Me.Add(bytes, 0, count)
    End Sub

    ''' <summary>
    ''' This appends bytes index through index+count-1 in order. An out-of-range index or a Nothing
    ''' array throws before or during the copy.
    ''' </summary>
    Public Sub Add(bytes As Byte(), index As Integer, count As Integer)
        For i As Integer = index To index + count - 1
            buffer.Add(bytes(i))
        Next
    End Sub

    ''' <summary>
    ''' This returns one complete frame, header included, and removes it from the front of the
    ''' buffer. It returns Nothing while fewer than 7 bytes are buffered or the body is incomplete,
    ''' so callers loop until Nothing to drain several frames.
    ''' </summary>
    Public Function GetMessate() As Byte()
        Dim length As Integer
        Dim message As Byte()
        If Me.buffer.Count < 7 Then Return Nothing
        Using stream As MemoryStream = New MemoryStream(Me.buffer.ToArray())
            Dim reader As BinaryReader = New BinaryReader(stream)
            Dim [type] As Byte = reader.ReadByte()
            length = reader.ReadInt32()

            ' A negative length cannot be resynchronised, so all buffered data is discarded.
            If length < 0 Then
                Me.buffer.Clear()
                Return Nothing
            End If

            ' As a worked case, with length 3 and 10 bytes buffered, 3 <= 5 holds. The array has
            ' upper bound 7, so it holds 8 bytes, which are copied and removed, leaving 2 bytes
            ' for the next frame.
            If length <= buffer.Count - 5 Then
                message = New Byte(4 + length) {}
                Array.Copy(Me.buffer.ToArray(), message, message.Length)
                Me.buffer.RemoveRange(0, message.Length)
                Return message
            End If
        End Using

        Return Nothing
    End Function
End Class
