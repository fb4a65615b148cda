Imports System.Configuration.Install
Imports System.Data.SQLite
Imports System.ServiceProcess

''' <summary>
''' I lavori del servizio: FileIndexerService.exe /console come processo, in
''' una copia della cartella dei programmi con il suo database e intervalli brevi.
''' </summary>
<TestFixture, NonParallelizable>
Public Class ProveServizio

    ''' <summary>
    ''' Per-test copy of the program folder, reassigned by each Avvia call; Sql and Registro look
    ''' for FileIndex.db and FileIndexer.log inside it.
    ''' </summary>
    Private _cartella As String
    Private _processo As Process
    ''' <summary>
    ''' Standard output collected from the service process; it is locked because OutputDataReceived
    ''' fires on a thread other than the test's.
    ''' </summary>
    Private _uscita As New Text.StringBuilder()

    ''' <summary>Copia i programmi in una cartella nuova e avvia il servizio in console.</summary>
    Private Sub Avvia()
        ' A fresh folder on every start gives each test its own database and log, so counts and
        ' log text from earlier tests cannot leak in.
        _cartella = NuovaCartella("servizio")
        Dim programmi = Path.GetDirectoryName(Db.CartellaApplicazione())
        ' File.Copy throws if any of these files is missing from the program folder or already
        ' exists in the target, so the test fails at startup rather than later.
        For Each nome In {"FileIndexerService.exe", "FileIndexer.Core.dll", "FileIndexer.Core.dll.config",
                          "System.Data.SQLite.dll", "System.Data.SQLite.dll.config", "libkernel32.so"}
            File.Copy(Path.Combine(programmi, nome), Path.Combine(_cartella, nome))
        Next
        ' Short values for SecondiRicaricaConfigurazione and SecondiRitardoScansioneIniziale keep
        ' the waits below within their limits.
        File.WriteAllText(Path.Combine(_cartella, "FileIndexerService.exe.config"),
            "<configuration><appSettings>" &
            "<add key=""SecondiRicaricaConfigurazione"" value=""1"" />" &
            "<add key=""SecondiRitardoScansioneIniziale"" value=""4"" />" &
            "</appSettings></configuration>")
        ' Stdin is redirected because writing an empty line to it is how both the tests and Ferma
        ' stop the console service.
        Dim avvio As New ProcessStartInfo("mono", "FileIndexerService.exe /console") With {
            .WorkingDirectory = _cartella, .UseShellExecute = False,
            .RedirectStandardInput = True, .RedirectStandardOutput = True}
        _processo = Process.Start(avvio)
        ' The handler must be attached before BeginOutputReadLine. At end of stream e.Data is
        ' Nothing, and AppendLine then just adds an empty line.
        AddHandler _processo.OutputDataReceived,
            Sub(s, e)
                SyncLock _uscita
                    _uscita.AppendLine(e.Data)
                End SyncLock
            End Sub
        _processo.BeginOutputReadLine()
        ' Avvia returns only once the service has logged its start, so every test begins with a
        ' running service.
        AttendiRegistro("servizio avviato")
    End Sub

    Private Function Uscita() As String
        SyncLock _uscita
            Return _uscita.ToString()
        End SyncLock
    End Function

    ''' <summary>
    ''' Returning an empty string while the log does not exist yet lets the Contains checks simply
    ''' stay false until it appears.
    ''' </summary>
    Private Function Registro() As String
        Dim percorso = Path.Combine(_cartella, "FileIndexer.log")
        If Not File.Exists(percorso) Then Return ""
        ' Sharing ReadWrite and Delete lets the test read the log while the service still holds it
        ' open for writing.
        Using lettore As New StreamReader(New FileStream(percorso, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete))
            Return lettore.ReadToEnd()
        End Using
    End Function

    Private Sub AttendiRegistro(testo As String)
        Attendi(Function() Registro().Contains(testo), 40)
    End Sub

    ''' <summary>Esegue un comando sul database del servizio, come farebbe la finestra.</summary>
    Private Function Sql(comando As String, Optional percorso As String = Nothing) As Object
        ' BusyTimeout lets test commands wait out locks the service holds on the same database
        ' instead of failing at once.
        Using cn As New SQLiteConnection("Data Source=" & Path.Combine(_cartella, "FileIndex.db") & ";BusyTimeout=10000")
            cn.Open()
            Using cmd = cn.CreateCommand()
                cmd.CommandText = comando
                ' @p is bound on every call, even when percorso is Nothing; commands that do not
                ' use it ignore it.
                cmd.Parameters.AddWithValue("@p", percorso)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Private Function Righe(percorso As String) As Long
        ' ExecuteScalar returns COUNT(*) as an Object, hence the conversion before comparing with
        ' whole numbers.
        Return Convert.ToInt64(Sql("SELECT COUNT(*) FROM FilePosition WHERE Path = @p", percorso))
    End Function

    ''' <summary>Aggiunge una cartella a PathList e attende che il servizio la sorvegli.</summary>
    Private Function Sorveglia(nome As String) As String
        Dim cartella = NuovaCartella(nome)
        ' Inserting an active row into PathList is what the service picks up as a new folder to
        ' watch.
        Sql("INSERT INTO PathList (Path, Attivo) VALUES (@p, 1)", cartella)
        AttendiRegistro("sorveglianza attiva su " & cartella)
        Return cartella
    End Function

    <TearDown>
    Public Sub Ferma()
        ' Sends the same empty-line stop request as the tests, and kills the process if it has not
        ' exited after 20000 ms.
        If _processo IsNot Nothing AndAlso Not _processo.HasExited Then
            _processo.StandardInput.WriteLine()
            If Not _processo.WaitForExit(20000) Then _processo.Kill()
        End If
        ' Clearing the field makes a later Ferma skip a process that is already stopped.
        _processo = Nothing
    End Sub

    <Test>
    Public Sub AvvioEArrestoDallaConsole()
        Avvia()
        ' The database path is checked only after the "Registro: " line appears, so the startup
        ' output is complete.
        Attendi(Function() Uscita().Contains("Registro: "))
        StringAssert.Contains("Database: " & Path.Combine(_cartella, "FileIndex.db"), Uscita())
        AttendiRegistro("servizio licenze: versione dimostrativa")
        _processo.StandardInput.WriteLine()
        Assert.That(_processo.WaitForExit(20000), [Is].True)
        StringAssert.Contains("=== servizio arrestato ===", Registro())
    End Sub

    <Test>
    Public Sub CreazioneEliminazioneRinominaECartellaNuova()
        Avvia()
        ' file gia' presenti, che indicizza la scansione pianificata
        Dim cartella = NuovaCartella("sorvegliata")
        Dim scansionato = Path.Combine(cartella, "a.txt")
        Dim daRinominare = Path.Combine(Directory.CreateDirectory(Path.Combine(cartella, "sub")).FullName, "b.txt")
        File.WriteAllText(scansionato, "a")
        File.WriteAllText(daRinominare, "b")
        Sql("INSERT INTO PathList (Path, Attivo) VALUES (@p, 1)", cartella)
        AttendiRegistro("sorveglianza attiva su " & cartella)
        ' Both pre-existing files, a.txt and sub/b.txt, must be counted by the scheduled scan
        ' before the live events are tested.
        AttendiRegistro("fine scansione completa pianificata: 2 file trovati, 2 aggiunti")
        File.Delete(scansionato)
        File.Move(daRinominare, Path.Combine(cartella, "sub", "c.txt"))
        ' A delete and a move inside a subfolder must leave no rows under the old paths and
        ' exactly one under sub/c.txt.
        Attendi(Function() Righe(scansionato) = 0 AndAlso Righe(daRinominare) = 0 AndAlso Righe(Path.Combine(cartella, "sub", "c.txt")) = 1)

        Dim nuovo = Path.Combine(cartella, "nuovo.docx")
        ScriviOpenXml(nuovo, "ordine fornitore")
        Attendi(Function() Convert.ToString(Sql("SELECT Contenuto FROM FilePosition WHERE Path = @p", nuovo)) = "ordine fornitore")

        Dim rinominato = Path.Combine(cartella, "rinominato.docx")
        File.Move(nuovo, rinominato)
        Attendi(Function() Righe(rinominato) = 1 AndAlso Righe(nuovo) = 0)

        File.Delete(rinominato)
        Attendi(Function() Righe(rinominato) = 0)

        Dim albero = Path.Combine(cartella, "albero")
        Directory.CreateDirectory(Path.Combine(albero, "ramo"))
        File.WriteAllText(Path.Combine(albero, "ramo", "foglia.txt"), "x")
        ' A folder created with content already inside must be scanned as a whole, not only
        ' watched.
        AttendiRegistro("nuova cartella " & albero)
        Attendi(Function() Righe(Path.Combine(albero, "ramo", "foglia.txt")) = 1)
        ' una sola riga per ogni file sul disco
        Threading.Thread.Sleep(1000)
        ' The files left on disk are sub/c.txt and albero/ramo/foglia.txt, so any duplicate or
        ' stale row would push the count above 2.
        Assert.That(Convert.ToInt64(Sql("SELECT COUNT(*) FROM FilePosition")), [Is].EqualTo(2))
    End Sub

    <Test>
    Public Sub CartellaAggiuntaMentreGiraSiSorveglia()
        Avvia()
        Dim cartella = Sorveglia("aggiunta")
        ' Sorveglia has already waited for the watch to start, so the reconfiguration message must
        ' already be in the log.
        StringAssert.Contains("elenco cartelle modificato: riconfigurazione", Registro())
        ' una cartella tolta dall'elenco si smette di sorvegliarla
        Sql("UPDATE PathList SET Attivo = 0")
        ' Split gives 3 pieces when the phrase appears twice: once for the insert and once for the
        ' deactivation.
        Attendi(Function() Registro().Split({"elenco cartelle modificato"}, StringSplitOptions.None).Length = 3, 40)
    End Sub

    <Test>
    Public Sub ScansioneCompletaPianificata()
        Avvia()
        Dim cartella = NuovaCartella("pianificata")
        File.WriteAllText(Path.Combine(cartella, "gia-presente.txt"), "x")
        Sql("INSERT INTO PathList (Path, Attivo) VALUES (@p, 1)", cartella)
        AttendiRegistro("fine scansione completa pianificata: 1 file trovati, 1 aggiunti, 0 rimossi, 1 cartelle")
    End Sub

    <Test>
    Public Sub InstallatoreLocalSystemAvvioAutomaticoRitardato()
        ' The installer is only built and inspected, never run, so these checks need no
        ' administrator rights.
        Dim installatore As New ProjectInstaller()
        Dim processo = installatore.Installers.OfType(Of ServiceProcessInstaller)().Single()
        Dim servizio = installatore.Installers.OfType(Of ServiceInstaller)().Single()
        Assert.That(processo.Account, [Is].EqualTo(ServiceAccount.LocalSystem))
        Assert.That(servizio.StartType, [Is].EqualTo(ServiceStartMode.Automatic))
        Assert.That(servizio.DelayedAutoStart, [Is].True)
        ' The installer's service name must match the service class's own ServiceName.
        Assert.That(servizio.ServiceName, [Is].EqualTo(New ServizioIndicizzazione().ServiceName))
        Assert.That(GetType(ProjectInstaller).GetCustomAttributes(GetType(ComponentModel.RunInstallerAttribute), False), [Is].Not.Empty)
    End Sub

End Class
