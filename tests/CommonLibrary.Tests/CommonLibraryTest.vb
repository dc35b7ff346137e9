''' <summary>
''' Lavori della libreria comune, attraverso le sue classi. Una sola classe: ConfAdapter è un singleton condiviso.
''' </summary>
Public Class CommonLibraryTest
    Private Shared ReadOnly Base As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Runs once before any test, so the shared ConfAdapter is created here. Only
    ''' NullReferenceException is caught, so any other exception from that first access still fails
    ''' the type initializer.
    ''' </summary>
    Shared Sub New()
        ' Nel dominio di xunit non c'è assembly d'ingresso: il primo ConfAdapter.Cfg fallisce in Leggi()
        ' (percorso accanto al programma) ma lascia la configurazione vuota in memoria.
        Try
            ' The value is discarded. The read is there only so that ConfAdapter sets up its
            ' in-memory configuration.
            Dim c = ConfAdapter.Cfg
        Catch ex As NullReferenceException
        End Try
    End Sub

    ''' <summary>
    ''' Each name is resolved against Base and deleted as a file or as a folder. Names that do not
    ''' exist are skipped, so Finally blocks can call it even when a test stopped before creating
    ''' them.
    ''' </summary>
    Private Shared Sub Cancella(ParamArray nomi As String())
        For Each n In nomi
            Dim p = Path.Combine(Base, n)
            If File.Exists(p) Then File.Delete(p)
            ' The recursive delete removes anything still inside the folder, even if its files
            ' were not listed first.
            If Directory.Exists(p) Then Directory.Delete(p, True)
        Next
    End Sub

    <Fact>
    Public Sub LicenzaAttivataMaRifiutataDaOgniEdizione()
        Const chiave As String = "00112233445566778899AABBCCDDEEFF"
        Dim msg As String = Nothing
        Directory.CreateDirectory(Path.Combine(Base, "mleic")) ' serve quando MONO_IOMAP mappa "mleic\"
        Try
            ' The static activation returns 0 and stores the 32-hex-digit key verbatim in
            ' Licenza.txt beside the program, as the next assertion reads back.
            Assert.Equal(0, GestoreLicenze.AttivaLicenza(chiave, msg))
            Assert.Equal(chiave, File.ReadAllText(Path.Combine(Base, "Licenza.txt")))
            Dim pro As New LicenzaProfessional()
            ' The Professional edition stores the same key in its own file under the mleic folder.
            Assert.Equal(0, pro.AttivaLicenza(chiave, msg))
            Assert.Equal(chiave, File.ReadAllText(Path.Combine(Base, "mleic\lve2.pck")))

            ' Activation only stores the key. Every edition check still returns -1, and the static
            ' check reports NonValida, so no edition accepts it.
            Assert.Equal(-1, pro.ControllaLicenza(msg))
            Assert.Equal(-1, New LicenzaLight().ControllaLicenza(msg))
            Assert.Equal(-1, New LicenzaDEMO().ControllaLicenza(msg))
            Assert.Equal(-1, New LicenzaMagazinoLight().ControllaLicenza(msg))
            Assert.Equal(-1, pro.CheckLicenza(chiave, msg))
            Assert.Equal(TipologieLicenze.NonValida, GestoreLicenze.CheckLicenza(chiave, msg))

            ' A freshly built manager reports NonAttiva rather than NonValida. It has every
            ' feature flag off and zero authorised terminals.
            Dim g As New GestoreLicenze()
            Assert.Equal(TipologieLicenze.NonAttiva, g.TipoLicenza)
            Assert.False(g.UtilizzaFiscalPrinter OrElse g.UtilizzaSleepPrinter OrElse g.ConfiguraNumeroTavoli OrElse
                         g.TallonsRestoTicket OrElse g.MagazinoBase OrElse g.FatturaFineMese OrElse g.GestioneGrattaEVinci OrElse
                         g.GestioneOperatori OrElse g.LicenzaRistoAttiva OrElse g.GestioneCartePrepagate)
            Assert.Equal(0, g.NumeroTerminaliAutorizzati)
        Finally
            Cancella("Licenza.txt", "mleic\lve2.pck", "mleic")
        End Try
    End Sub

    <Fact>
    Public Sub LicenzeRistoraEReportInattiveColMessaggio()
        Dim msg As String = Nothing
        Dim risto As New LicenzaRistora("00112233")
        ' Before any activation, both the restaurant and the report licence expose a fixed status
        ' text.
        Assert.Equal(-1, risto.ControllaLicenza(msg))
        Assert.False(risto.LicenzaRistoAttiva)
        Assert.Equal("lincenza non attivata", risto.AlfaStatoLicenzaRisto)
        Dim rep = GestoreLicenze.ControlloLicenzeReport()
        Assert.False(rep.LicenzaReportAttiva)
        Assert.Equal("licenza non attiva", rep.AlfaStatoLicenzaReport)

        Directory.CreateDirectory(Path.Combine(Base, "mleic"))
        Directory.CreateDirectory(Path.Combine(Base, "admin"))
        Try
            ' The 16-digit key starts with the same 8 hex digits given to LicenzaRistora, followed
            ' by 00000004. Both activations return 0, and their files under mleic and admin are
            ' removed in Finally.
            Assert.Equal(0, GestoreLicenze.AttivaLicenzaRisto("0011223300000004", msg))
            Assert.Equal(0, GestoreLicenze.AttivaLicenzaReport("0011223300000004", msg))
            Assert.Equal(-1, risto.ControllaLicenza(msg))
            Assert.False(risto.LicenzaRistoAttiva)
            ' After activation the check still fails. The status text now equals the message the
            ' check just returned in msg, instead of the fixed text.
            Assert.Equal(msg, risto.AlfaStatoLicenzaRisto)
            rep = GestoreLicenze.ControlloLicenzeReport()
            Assert.False(rep.LicenzaReportAttiva)
            Assert.NotEqual("licenza non attiva", rep.AlfaStatoLicenzaReport)
        Finally
            Cancella("mleic\rmtdist.enc", "admin\rms_rou0001_1.", "mleic", "admin")
        End Try
    End Sub

    <Fact>
    Public Sub VerificaPeriodicaSenzaChiaveDiRegistroScadeTraDieciAnni()
        Dim dati As New dativerificaperiodica()
        Dim msg As String = Nothing
        ' With no registry key, LeggiParametri returns FILE_NOT_EXIST with that message. It still
        ' fills DataScadenza with a default expiry ten years from today.
        Assert.Equal(VerificaPeriodica.ERRORCODE.FILE_NOT_EXIST, VerificaPeriodica.LeggiParametri(dati, msg))
        Assert.Equal("La chiave di registro non esiste", msg)
        Assert.Equal(Date.Today.AddYears(10), dati.DataScadenza)
    End Sub

    <Fact>
    Public Sub FrameTLVArrivatiAPezziSiRicompongonoEsconoInOrdine()
        ' Two frames are joined into one stream to mimic data arriving in chunks. The first is a
        ' Comando for the cashier display with a text payload. The second is a Controllo
        ' ReloadMainScreen with state 1 and the one-byte Boolean True.
        Dim a = New EntitaBuffer(CByte(EnumTipo.Comando), periferiche.DisplayCassiere, 0, Encoding.UTF8.GetBytes("TOTALE 12,50")).ToSendTLV()
        Dim b = New EntitaBuffer(CByte(EnumTipo.Controllo), CmdControllo.ReloadMainScreen, 1, BitConverter.GetBytes(True)).ToSendTLV()
        Dim flusso = a.Concat(b).ToArray()
        Dim r As New TLVRiassemblatore()
        Dim coda As New ListaEntitaBuffer()
        ' Four bytes do not complete a frame, so GetMessate returns Nothing.
        r.Add(flusso, 0, 4)
        Assert.Null(r.GetMessate())
        ' Adding a.Length bytes from offset 4 delivers the rest of a plus the first 4 bytes of b.
        ' GetMessate returns exactly a and keeps b's partial bytes, so the next call returns
        ' Nothing.
        r.Add(flusso, 4, a.Length) ' resto del primo frame e inizio del secondo
        Dim m = r.GetMessate()
        Assert.Equal(a, m)
        coda.Add(EntitaBuffer.ParseTLV(m))
        Assert.Null(r.GetMessate())
        ' Skipping a.Length + 4 bytes sends only what is left of b, which completes the second
        ' frame.
        r.Add(flusso.Skip(a.Length + 4).ToArray())
        coda.Add(EntitaBuffer.ParseTLV(r.GetMessate()))

        ' Decoda hands entries back in the order they were added, and returns Nothing once the
        ' list is empty.
        Dim e1 = coda.Decoda()
        Assert.Equal({CByte(EnumTipo.Comando), CByte(periferiche.DisplayCassiere), CByte(0)}, {e1.Tipo, e1.Periferica, e1.Stato})
        Assert.Equal("TOTALE 12,50", Encoding.UTF8.GetString(e1.Buffer.ToArray()))
        Dim e2 = coda.Decoda()
        Assert.Equal({CByte(EnumTipo.Controllo), CByte(CmdControllo.ReloadMainScreen), CByte(1)}, {e2.Tipo, e2.Periferica, e2.Stato})
        Assert.True(BitConverter.ToBoolean(e2.Buffer.ToArray(), 0))
        Assert.Null(coda.Decoda())
        ' Accoda takes the raw fields in the same order as the EntitaBuffer constructor, so 8
        ' lands in Periferica.
        coda.Accoda(5, 8, 0, Encoding.ASCII.GetBytes("APRI"))
        Assert.Equal(CByte(8), coda.Decoda().Periferica)
        ' A frame with an empty payload, arriving alone, must still be seen as complete.
        r.Add(New EntitaBuffer(CByte(EnumTipo.Controllo), CmdControllo.ReloadMainScreen, 0, {}).ToSendTLV()) ' frame senza dati, da solo
        Assert.Equal(CByte(CmdControllo.ReloadMainScreen), EntitaBuffer.ParseTLV(r.GetMessate()).Periferica)
    End Sub

    <Fact>
    Public Sub AccodaEDecodaSuDueThreadNonPerdonoElementi()
        Const n As Integer = 50000
        Dim coda As New ListaEntitaBuffer()
        Dim letti As New List(Of Integer)
        Dim produttore = Threading.Tasks.Task.Run(Sub()
                                                      For i = 0 To n - 1
                                                          coda.Accoda(1, 0, 0, BitConverter.GetBytes(i))
                                                      Next
                                                  End Sub)
        ' The 30-second deadline ends the loop if items are lost, and the final assertion then
        ' fails instead of hanging.
        Dim fine = Date.Now.AddSeconds(30)
        While letti.Count < n AndAlso Date.Now < fine
            Dim e = coda.Decoda()
            ' A Nothing from Decoda only means the producer has not caught up yet, so the loop
            ' keeps polling.
            If e IsNot Nothing Then letti.Add(BitConverter.ToInt32(e.Buffer.ToArray(), 0))
        End While
        produttore.Wait()
        ' Comparing with 0 to n-1 checks both the count and the first-in, first-out order across
        ' the two threads.
        Assert.Equal(Enumerable.Range(0, n), letti)
    End Sub

    <Fact>
    Public Sub ConfAdapterScriveELeggeAdapterXml()
        ' A random temporary folder exercises the overloads that take an explicit directory,
        ' without touching the program folder.
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Try
            Dim predefinito = CType(ConfAdapter.Leggi(dir), ConfAdapter) ' nessun file: scrive il default e lo rilegge
            Assert.Equal(String.Empty, predefinito.Adapter)
            ConfAdapter.Cfg.Adapter = "eth0"
            ConfAdapter.Save(dir)
            ' Changing the value after Save shows that Leggi returns what the file holds, not the
            ' current in-memory value.
            ConfAdapter.Cfg.Adapter = "altro"
            Dim letto = CType(ConfAdapter.Leggi(dir), ConfAdapter)
            Assert.Equal("eth0", letto.Adapter)
            ' Leggi replaces the shared Cfg with the object it has just read.
            Assert.Same(letto, ConfAdapter.Cfg)
        Finally
            Directory.Delete(dir, True)
            ' Reset, because every test in the class shares ConfAdapter.
            ConfAdapter.Cfg.Adapter = String.Empty
        End Try
    End Sub

    <Fact>
    Public Sub HexConvertEGestioneCriptaturaAndataERitorno()
        Dim b As Byte() = {10, 255, 16}
        ' ToStringa defaults to lowercase byte pairs joined by dashes, and False drops the dashes.
        ' ToBytes accepts dashes or a 0x or 0X prefix.
        Assert.Equal("0a-ff-10", HexConvert.ToStringa(b))
        Assert.Equal("0aff10", HexConvert.ToStringa(b, False))
        Assert.Equal(b, HexConvert.ToBytes("0a-ff-10"))
        Assert.Equal(b, HexConvert.ToBytes("0x0AFF10"))
        Assert.Equal(b, HexConvert.ToBytes("0X0AFF10"))

        ' 48 hex digits give a 24-byte key, the full Triple DES key size. The 16-byte plaintext
        ' fills two 8-byte blocks.
        Dim chiave = HexConvert.ToBytes("0123456789abcdeffedcba987654321089abcdef01234567")
        Dim dati = Encoding.ASCII.GetBytes("20301231PASSWORD")
        Dim g As New GestioneCriptatura()
        Dim cifrati = g.Encrypt(dati, chiave, Nothing)
        Assert.NotEqual(dati, cifrati)
        Assert.Equal(dati, g.Decrypt(cifrati, chiave, Nothing))
    End Sub

    <Fact>
    Public Sub DatiVerificaPeriodicaCifratiSiDecifranoConLaStessaChiave()
        Const chiave As String = "0123456789abcdeffedcba987654321089abcdef01234567" ' inventata: CRIPTOKEY resta segnaposto
        Dim dati As New dativerificaperiodica() With {.DataScadenza = New Date(2031, 3, 9), .PwdAmministratore = "abc",
                                                      .DomandaSegreta = "Colore?", .RispostaSegreta = "rosso"}
        Dim d As String = Nothing, p As String = Nothing, q As String = Nothing, r As String = Nothing, msg As String = Nothing
        ' DataScadenzaCriptata returns the Integer 0, while the other three return the String "0".
        ' Each writes its ciphertext to its ByRef argument.
        Assert.Equal(0, dati.DataScadenzaCriptata(chiave, d, msg))
        Assert.Equal("0", dati.PwdAmministratoreCriptata(chiave, p, msg))
        Assert.Equal("0", dati.DomandaSegretaCriptata(chiave, q, msg))
        Assert.Equal("0", dati.RispostaSegretaCriptata(chiave, r, msg))
        Dim letti As New dativerificaperiodica()
        ' The four ciphertexts go back in the same order: date, password, question, answer.
        ' Assert.Equal then compares the rebuilt object with the original through Equals.
        Assert.Equal(0, letti.DecriptaAndAssegna(chiave, d, p, q, r, msg))
        Assert.Equal(dati, letti)
    End Sub

    <Fact>
    Public Sub KillProcessoTerminaIlProcessoColNome()
        ' A random six-character suffix gives a unique process name, so KillProcesso cannot end an
        ' unrelated sleeping process.
        Dim nome = "dormi" & Path.GetRandomFileName().Replace(".", "").Substring(0, 6)
        Dim exe = Path.Combine(Path.GetTempPath(), nome)
        ' Copying /bin/sleep under that name gives the process that name, which ties this test to
        ' a Unix host.
        File.Copy("/bin/sleep", exe, True)
        Try
            Using p = Process.Start(exe, "60")
                ' KillProcesso returns True for the named process. WaitForExit, limited to 10
                ' seconds, confirms it ended long before its 60-second sleep.
                Assert.True(RmtLib.KillProcesso(nome))
                Assert.True(p.WaitForExit(10000))
            End Using
        Finally
            File.Delete(exe)
        End Try
    End Sub

    <Fact>
    Public Sub ConfAdapterAccantoAUnProgrammaInUnaCartellaConSpazio()
        ' il percorso di ConfAdapter è quello dell'assembly d'ingresso: serve un programma vero in quella cartella
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & " con spazio")
        ' A folder name containing a space checks that the default path still works there.
        Directory.CreateDirectory(dir)
        Try
            Dim dll = Path.Combine(dir, "CommonLibrary.dll")
            ' Copying the library beside the compiled program makes the program load that copy, so
            ' its entry assembly lives in this folder.
            File.Copy(GetType(ConfAdapter).Assembly.Location, dll)
            Dim par As New CodeDom.Compiler.CompilerParameters({dll}, Path.Combine(dir, "Prova.exe")) With {.GenerateExecutable = True}
            Dim res = New Microsoft.CSharp.CSharpCodeProvider().CompileAssemblyFromSource(par,
                "class P { static void Main() { CommonLibrary.ConfAdapter.Cfg.Adapter = ""eth1""; CommonLibrary.ConfAdapter.Save();" &
                " System.Console.Write(((CommonLibrary.ConfAdapter)CommonLibrary.ConfAdapter.Leggi()).Adapter); } }")
            Assert.Empty(res.Errors)
            ' The path is quoted because of the space. Standard output is read to the end before
            ' WaitForExit so a full pipe cannot block the child.
            Dim info As New ProcessStartInfo("mono", """" & par.OutputAssembly & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
            Using p = Process.Start(info)
                Assert.Equal("eth1", p.StandardOutput.ReadToEnd())
                p.WaitForExit()
            End Using
            ' Adapter.xml appearing in the program folder confirms that Save with no argument
            ' writes beside the entry assembly.
            Assert.Contains("<Adapter>eth1</Adapter>", File.ReadAllText(Path.Combine(dir, "Adapter.xml")))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub LicenzaPalmariSalvaECaricaIlNumero()
        Dim msg As String = Nothing
        Dim letta As LicenzaPalmari = Nothing
        Try
            Assert.Equal(0, LicenzaPalmari.Salva("SN", New LicenzaPalmari() With {.NumeroLicenze = 5}, msg))
            Assert.Equal(0, LicenzaPalmari.Carica("SN", letta, msg))
            Assert.Equal(5, letta.NumeroLicenze)
        Finally
            Cancella("LicenzaPalmari.txt")
        End Try
        ' After LicenzaPalmari.txt is deleted, Carica still returns 0 and yields zero licences
        ' rather than an error.
        Assert.Equal(0, LicenzaPalmari.Carica("SN", letta, msg))
        Assert.Equal(0, letta.NumeroLicenze)
    End Sub

    <Fact>
    Public Sub SenzaSchedaNeBiosLettiRmtLibRestituisceNothing()
        ' qui WMI non risponde: nessuna scheda trovata, nessun BIOS letto
        Assert.Null(RmtLib.IpGateway)
        ' With no network adapter or BIOS found, these properties yield Nothing instead of
        ' throwing.
        Assert.Null(RmtLib.Mask)
        Assert.Null(RmtLib.IpAddress)
        Assert.Null(RmtLib.BiosVersion)
    End Sub

    <Fact>
    Public Sub ValidaIpAccettaSoloQuattroNumeriFinoA255()
        ' The boundary values 0 and 255 are accepted in every position.
        For Each ip In {"192.168.1.10", "0.0.0.0", "255.255.255.255"}
            Assert.True(RmtLib.ValidaIp(ip), ip)
        Next
        ' Rejected inputs cover a part above 255, too few or too many parts, non-numeric parts and
        ' the empty string.
        For Each ip In {"256.1.1.1", "10.0.0", "1.2.3.4.5", "a.b.c.d", ""}
            Assert.False(RmtLib.ValidaIp(ip), ip)
        Next
    End Sub
End Class
