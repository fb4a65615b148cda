Imports System.Collections.Concurrent
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.ServiceProcess
Imports System.Threading

''' <summary>
''' Servizio FileIndexer che tiene il database aggiornato senza bisogno che
''' l'interfaccia sia attiva.
'''
''' Tre compiti distinti:
''' 1) Monitoraggio in tempo reale delle cartelle elencate in PathList tramite
'''    FileSystemWatcher: ogni creazione, eliminazione o rinominazione viene
'''    accodata e applicata al database da un thread dedicato.
''' 2) Scansione completa di tutte le cartelle attive a intervalli regolari
'''    (per recuperare eventuali modifiche avvenute mentre il servizio era
'''    fermo). Il primo giro parte poco dopo l'avvio.
''' 3) Riverifica periodica dell'elenco di cartelle attive come rete di
'''    sicurezza: se la configurazione dovesse staccarsi dalle cartelle
'''    realmente sorvegliate, viene riagganciata senza riavvio.
'''
''' Le scansioni complete sono serializzate da un mutex gestito da Db.
''' </summary>
Public Class ServizioIndicizzazione
    Inherits ServiceBase

    ''' <summary>
    ''' Only the scheduled full scan waits for the scan mutex, for up to one minute (60000 ms).
    ''' Scans triggered by events pass 0 and are deferred at once.
    ''' </summary>
    Private Const ATTESA_MUTEX_MS As Integer = 60000

    ' FileSystemWatcher attivi, uno per ciascuna cartella radice presente in PathList.
    Private ReadOnly _sorveglianti As New List(Of FileSystemWatcher)()
    ' Radici effettivamente sorvegliate: serve alla riverifica periodica per capire
    ' se l'elenco in PathList è cambiato e riagganciare i sorveglianti senza riavvio.
    Private ReadOnly _radiciSorvegliate As New List(Of String)()

    ' Coda degli eventi dei watcher, svuotata da un thread dedicato per non
    ' rallentare i callback dei sorveglianti.
    Private _coda As BlockingCollection(Of Evento)
    Private _applicatore As Thread
    ''' <summary>
    ''' Its token goes to every scan, so cancelling it in OnStop interrupts a scan that is already
    ''' running.
    ''' </summary>
    Private _governo As CancellationTokenSource

    ''' <summary>
    ''' System.Threading.Timer callbacks run on thread-pool threads and can overlap a previous
    ''' callback still running. The lock and the scan mutex keep the shared work serialized.
    ''' </summary>
    Private _timerConfigurazione As Timer
    Private _timerScansione As Timer

    ''' <summary>
    ''' Tipo di modifica accodata dai sorveglianti e applicata al database in un
    ''' thread separato. Il tipo RiscansionaRadice non è generato da un evento del
    ''' file system: serve a recuperare le modifiche perse quando il buffer del
    ''' watcher si è riempito, e richiede una scansione mirata della radice coinvolta.
    ''' </summary>
    Private Enum TipoEvento
        Creato
        Eliminato
        Rinominato
        RiscansionaRadice
    End Enum

    ''' <summary>
    ''' PercorsoPrecedente is set only for Rinominato. For RiscansionaRadice, Percorso holds the
    ''' watched root.
    ''' </summary>
    Private Structure Evento
        Public Tipo As TipoEvento
        Public Percorso As String
        Public PercorsoPrecedente As String
    End Structure

    ''' <summary>
    ''' This name must match the installer's ServiceName. With AutoLog off, start and stop are not
    ''' written to the Windows event log; only Registro records them.
    ''' </summary>
    Public Sub New()
        ServiceName = "FileIndexerService"
        CanStop = True
        CanShutdown = True
        CanPauseAndContinue = False
        AutoLog = False
    End Sub

    ''' <summary>
    ''' Order matters here. The database is initialised before anything uses it. The queue and
    ''' applicator thread exist before the watchers, because Accoda drops events while _coda is
    ''' Nothing.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            Registro.Scrivi("=== avvio servizio, database: " & Db.PercorsoDb & " ===")

            ' Crea o aggiorna il database se mancante o con schema precedente.
            Db.Inizializza()

            ' Primo contatto in background con il servizio di licenza, senza bloccare l'avvio.
            ThreadPool.QueueUserWorkItem(Sub(stato) Licenza.ContattaServizio(VersioneServizio()))

            ' Must exist before the scan timer starts, since EseguiScansione reads _governo.Token.
            _governo = New CancellationTokenSource()

            ' Thread applicatore: raccoglie gli eventi dei sorveglianti e aggiorna
            ' il database uno alla volta, senza bloccare la callback dei watcher.
            _coda = New BlockingCollection(Of Evento)()
            ' As a background thread it cannot keep the process alive if the Join in OnStop times
            ' out.
            _applicatore = New Thread(AddressOf CicloApplicazione) With {
                .IsBackground = True,
                .Name = "FileIndexer.Applicatore"
            }
            _applicatore.Start()

            ' Aggancia un FileSystemWatcher per ogni cartella radice attiva in PathList.
            ConfiguraSorveglianti()

            ' Riverifica periodica dell'elenco di cartelle attive (rete di sicurezza).
            Dim intervalloConfig As Integer = LeggiIntero("SecondiRicaricaConfigurazione", 30) * 1000
            ' The default of 30 s gives 30000 ms for both the first run and the period. A setting
            ' of 0 runs the check once immediately and never again.
            _timerConfigurazione = New Timer(AddressOf RiverificaConfigurazione, Nothing,
                intervalloConfig, intervalloConfig)

            ' Scansione completa periodica; il primo giro parte dopo un breve ritardo
            ' per non pesare sul disco subito dopo l'avvio.
            Dim intervalloScansione As Long = LeggiIntero("MinutiScansioneCompleta", 360) * 60L * 1000L
            Dim ritardoPrimoGiro As Long = LeggiIntero("SecondiRitardoScansioneIniziale", 20) * 1000L

            ' Zero or negative disables repetition: -1 is Timeout.Infinite, so only the first run
            ' after ritardoPrimoGiro happens.
            If intervalloScansione <= 0 Then intervalloScansione = -1
            _timerScansione = New Timer(AddressOf ScansioneCompletaPianificata, Nothing,
                ritardoPrimoGiro, intervalloScansione)

            Registro.Scrivi("servizio avviato")
        Catch ex As Exception
            Registro.ScriviErrore("avvio del servizio non riuscito", ex)
            ' Rethrowing makes the start fail, so the service does not keep running
            ' half-initialised.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Sent to the licence service at start and on each scheduled scan.
    ''' </summary>
    Private Shared Function VersioneServizio() As String
        Return GetType(ServizioIndicizzazione).Assembly.GetName().Version.ToString()
    End Function

    ''' <summary>
    ''' Timers go first so no new scan or recheck starts, then watchers so no new events arrive. The
    ''' running scan is cancelled next, and CompleteAdding comes last so the applicator drains the
    ''' queue and ends.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Registro.Scrivi("arresto servizio in corso")
        Try
            ' Dispose without a wait handle does not wait for a callback already running; a scan
            ' in progress is ended by the cancellation below.
            If _timerConfigurazione IsNot Nothing Then _timerConfigurazione.Dispose()
            If _timerScansione IsNot Nothing Then _timerScansione.Dispose()

            RimuoviSorveglianti()

            If _governo IsNot Nothing Then _governo.Cancel()
            ' Events already queued are still applied, and any scan they start sees the cancelled
            ' token.
            If _coda IsNot Nothing Then _coda.CompleteAdding()

            If _applicatore IsNot Nothing Then
                ' Waits at most 10 seconds; a thread still busy after that is a background thread
                ' and ends with the process.
                _applicatore.Join(TimeSpan.FromSeconds(10))
            End If
        Catch ex As Exception
            Registro.ScriviErrore("arresto non pulito", ex)
        End Try
        Registro.Scrivi("=== servizio arrestato ===")
    End Sub

    ''' <summary>
    ''' Received only because CanShutdown is True. Shutdown gets the same cleanup as stop.
    ''' </summary>
    Protected Overrides Sub OnShutdown()
        OnStop()
    End Sub

    ''' <summary>
    ''' Crea tanti sorveglianti quante sono le cartelle attive in PathList.
    ''' Le cartelle mancanti o non accessibili non bloccano gli altri
    ''' sorveglianti: saranno agganciate in seguito dalla riverifica di configurazione.
    ''' </summary>
    Private Sub ConfiguraSorveglianti()
        Dim percorsi As List(Of String)
        Try
            percorsi = Archivio.CaricaPercorsiAttivi()
        Catch ex As Exception
            Registro.ScriviErrore("lettura di PathList non riuscita", ex)
            ' Existing watchers stay unchanged when PathList cannot be read.
            Return
        End Try

        ' The lock spans removal and rebuild, so EventoUtilizzabile and RiverificaConfigurazione
        ' never see a half-built list. RimuoviSorveglianti takes the same lock again, which
        ' Monitor allows on the same thread.
        SyncLock _sorveglianti
            RimuoviSorveglianti()

            For Each radice In percorsi
                ' A skipped root is missing from _radiciSorvegliate. The counts then differ, so
                ' every recheck rebuilds all watchers until the folder appears.
                If Not Directory.Exists(radice) Then
                    Registro.Scrivi("cartella non disponibile, ignorata: " & radice)
                    Continue For
                End If

                Try
                    ' Only name changes are watched, so content and attribute changes raise no
                    ' events. 65536 bytes is the largest buffer the watcher accepts; on overflow
                    ' the Error event fires instead.
                    Dim sorvegliante = New FileSystemWatcher(radice) With {
                        .IncludeSubdirectories = True,
                        .NotifyFilter = NotifyFilters.FileName Or NotifyFilters.DirectoryName,
                        .InternalBufferSize = 65536
                    }
                    AddHandler sorvegliante.Created, AddressOf SuCreazione
                    AddHandler sorvegliante.Deleted, AddressOf SuEliminazione
                    AddHandler sorvegliante.Renamed, AddressOf SuRinomina
                    AddHandler sorvegliante.Error, AddressOf SuErroreSorvegliante
                    ' Enabled only after all handlers are attached, so no event is raised without
                    ' a handler.
                    sorvegliante.EnableRaisingEvents = True

                    _sorveglianti.Add(sorvegliante)
                    ' Added in PathList order, because the recheck compares the two lists position
                    ' by position.
                    _radiciSorvegliate.Add(radice)
                    Registro.Scrivi("sorveglianza attiva su " & radice)
                Catch ex As Exception
                    Registro.ScriviErrore("impossibile sorvegliare " & radice, ex)
                End Try
            Next
        End SyncLock
    End Sub

    Private Sub RimuoviSorveglianti()
        SyncLock _sorveglianti
            For Each sorvegliante In _sorveglianti
                Try
                    ' Disabled first so no callback runs while handlers are removed and the
                    ' watcher is disposed.
                    sorvegliante.EnableRaisingEvents = False
                    RemoveHandler sorvegliante.Created, AddressOf SuCreazione
                    RemoveHandler sorvegliante.Deleted, AddressOf SuEliminazione
                    RemoveHandler sorvegliante.Renamed, AddressOf SuRinomina
                    RemoveHandler sorvegliante.Error, AddressOf SuErroreSorvegliante
                    sorvegliante.Dispose()
                Catch
                    ' lo smontaggio dei watcher non deve far crollare il servizio
                End Try
            Next
            _sorveglianti.Clear()
            _radiciSorvegliate.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' A change in order or count rebuilds every watcher; a difference in letter case alone does
    ''' not.
    ''' </summary>
    Private Sub RiverificaConfigurazione(ByVal stato As Object)
        Try
            Dim attuali = Archivio.CaricaPercorsiAttivi()
            Dim modifiche As Boolean

            SyncLock _sorveglianti
                modifiche = attuali.Count <> _radiciSorvegliate.Count
                If Not modifiche Then
                    For i = 0 To attuali.Count - 1
                        If Not String.Equals(attuali(i), _radiciSorvegliate(i), StringComparison.OrdinalIgnoreCase) Then
                            modifiche = True
                            Exit For
                        End If
                    Next
                End If
            End SyncLock

            If modifiche Then
                Registro.Scrivi("elenco cartelle modificato: riconfigurazione")
                ' Called outside the lock; ConfiguraSorveglianti takes it itself and rereads
                ' PathList.
                ConfiguraSorveglianti()
            End If
        Catch ex As Exception
            Registro.ScriviErrore("riverifica della configurazione non riuscita", ex)
        End Try
    End Sub

    ' ===== Eventi del sorvegliante =====

    Private Sub Accoda(ByVal tipo As TipoEvento, ByVal percorso As String, Optional ByVal precedente As String = Nothing)
        ' Runs on the watcher's thread, and the collection is unbounded, so Add does not block.
        ' Events that arrive before the queue exists or after CompleteAdding are dropped,
        ' including when Add throws after the check.
        Try
            If _coda IsNot Nothing AndAlso Not _coda.IsAddingCompleted Then
                _coda.Add(New Evento With {
                    .Tipo = tipo,
                    .Percorso = percorso,
                    .PercorsoPrecedente = precedente
                })
            End If
        Catch
            ' coda in chiusura: gli eventi residui non serviranno più
        End Try
    End Sub

    Private Sub SuCreazione(ByVal mittente As Object, ByVal e As FileSystemEventArgs)
        Accoda(TipoEvento.Creato, e.FullPath)
    End Sub

    Private Sub SuEliminazione(ByVal mittente As Object, ByVal e As FileSystemEventArgs)
        Accoda(TipoEvento.Eliminato, e.FullPath)
    End Sub

    Private Sub SuRinomina(ByVal mittente As Object, ByVal e As RenamedEventArgs)
        Accoda(TipoEvento.Rinominato, e.FullPath, e.OldFullPath)
    End Sub

    ''' <summary>
    ''' Vero se il percorso può essere gestito come evento dai sorveglianti: non è
    ''' vuoto, non è la radice di un'unità (ad esempio E:\) e non coincide con una
    ''' delle radici sorvegliate.
    ''' </summary>
    Private Function EventoUtilizzabile(ByVal percorso As String) As Boolean
        If String.IsNullOrWhiteSpace(percorso) Then Return False

        ' Le radici di unità non si gestiscono come evento.
        If Archivio.RadiceDiUnita(percorso) Then Return False

        SyncLock _sorveglianti
            For Each radice In _radiciSorvegliate
                ' Trailing separators are trimmed before comparing, so "D:\Foto\" matches the root
                ' "D:\Foto".
                If String.Equals(percorso.TrimEnd(Path.DirectorySeparatorChar),
                                 radice.TrimEnd(Path.DirectorySeparatorChar),
                                 StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            Next
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Il sorvegliante segnala perdita di eventi quando il suo buffer si riempie.
    ''' Riscansionare la radice coinvolta ripristina lo stato del database senza
    ''' dover ricaricare manualmente tutta la struttura.
    ''' </summary>
    Private Sub SuErroreSorvegliante(ByVal mittente As Object, ByVal e As ErrorEventArgs)
        ' The sender's Path is the watched root. Without a watcher as sender, nothing is
        ' rescanned.
        Dim sorvegliante = TryCast(mittente, FileSystemWatcher)
        Dim radice = If(sorvegliante IsNot Nothing, sorvegliante.Path, Nothing)
        Registro.ScriviErrore("sorvegliante in errore su " & If(radice, "?") & ": si riscansiona", e.GetException())
        ' The root is rescanned directly, bypassing EventoUtilizzabile, which would reject a root
        ' path.
        If radice IsNot Nothing Then Accoda(TipoEvento.RiscansionaRadice, radice)
    End Sub

    ''' <summary>
    ''' Thread applicatore: riceve dalla coda un evento per volta e aggiorna il
    ''' database. Termina quando CompleteAdding() è stata chiamata e la coda
    ''' è stata svuotata.
    ''' </summary>
    Private Sub CicloApplicazione()
        Try
            ' Blocks until an event arrives, and ends only after CompleteAdding once the queue is
            ' empty. A failing event is logged and the loop continues.
            For Each ev In _coda.GetConsumingEnumerable()
                Try
                    Applica(ev)
                Catch ex As Exception
                    Registro.ScriviErrore("evento non applicato su " & ev.Percorso, ex)
                End Try
            Next
        Catch ex As OperationCanceledException
            ' normale arresto del servizio
        Catch ex As Exception
            Registro.ScriviErrore("ciclo di applicazione interrotto", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The licence is checked per event. While it is unusable, events are consumed and discarded,
    ''' not kept for later.
    ''' </summary>
    Private Sub Applica(ev As Evento)
        ' Versione dimostrativa scaduta: il servizio non tocca il database.
        If Not Licenza.Utilizzabile Then Return

        Select Case ev.Tipo

            Case TipoEvento.Creato
                ' File o cartella appena creati: si aggiungono al database.
                If EventoUtilizzabile(ev.Percorso) Then AggiungiPercorso(ev.Percorso)

            Case TipoEvento.Eliminato
                ' File o cartella eliminati: si tolgono dal database.
                If EventoUtilizzabile(ev.Percorso) Then Rimuovi(ev.Percorso)

            Case TipoEvento.Rinominato
                Dim rimossi As Integer = 0
                ' The old path is removed silently so only the combined line below is logged. If
                ' it still exists, Rimuovi re-adds it and reports 0.
                If EventoUtilizzabile(ev.PercorsoPrecedente) Then rimossi = Rimuovi(ev.PercorsoPrecedente, True)
                If EventoUtilizzabile(ev.Percorso) Then AggiungiPercorso(ev.Percorso)
                Registro.Scrivi("rinominato " & ev.PercorsoPrecedente & " -> " & ev.Percorso &
                    " (" & rimossi.ToString(CultureInfo.InvariantCulture) & " record tolti)")

            Case TipoEvento.RiscansionaRadice
                ' Waits 0 ms. If another scan holds the mutex, the recovery is skipped and the
                ' result ignored, which leaves it to the next full scan.
                EseguiScansione(New String() {ev.Percorso}, "recupero dopo overflow del sorvegliante", 0)

        End Select
    End Sub

    ''' <summary>
    ''' Toglie dal database ciò che non esiste più. Se il percorso è ancora
    ''' presente, viene invece aggiunto come fosse una nuova aggiunta.
    ''' </summary>
    Private Function Rimuovi(ByVal percorso As String, Optional ByVal muto As Boolean = False) As Integer
        ' Events are applied after they happen, so a path recreated in the meantime is re-added
        ' rather than removed.
        If File.Exists(percorso) OrElse Directory.Exists(percorso) Then
            AggiungiPercorso(percorso)
            Return 0
        End If

        ' The event does not say whether a file or a folder went away, so both the file record and
        ' any subtree are removed.
        Dim eliminati As Integer = Archivio.RimuoviFile(percorso)
        eliminati += Archivio.RimuoviSottoalbero(percorso)
        If eliminati > 0 AndAlso Not muto Then
            Registro.Scrivi("eliminati " & eliminati.ToString(CultureInfo.InvariantCulture) & " record: " & percorso)
        End If
        Return eliminati
    End Function

    ''' <summary>
    ''' File appena creati: se l'inserimento nel database riesce se ne legge
    ''' anche il contenuto. Per una cartella appena creata si scandisce il suo
    ''' sottoalbero.
    ''' </summary>
    Private Sub AggiungiPercorso(ByVal percorso As String)
        If File.Exists(percorso) Then
            ' Content is read only when InserisciFile returns True.
            If Archivio.InserisciFile(percorso) Then
                Registro.Scrivi("aggiunto: " & percorso)
                LeggiContenuto(percorso)
            End If
        ElseIf Directory.Exists(percorso) Then
            ' Uses the default 0 ms wait: while another scan runs, the new folder is left to the
            ' next full scan.
            EseguiScansione(New String() {percorso}, "nuova cartella " & percorso)
        End If
    End Sub

    Private Sub LeggiContenuto(ByVal percorso As String)
        If Not Contenuto.EstrazioneAttiva OrElse Not Contenuto.EstensioneSupportata(percorso) Then Return
        Try
            Dim parole = Contenuto.EstraiParoleChiave(percorso)
            If parole IsNot Nothing Then Archivio.AggiornaContenuto(percorso, parole)
        Catch ex As Exception
            ' testo illeggibile: il file resta comunque indicizzato
            Registro.ScriviErrore("contenuto non estratto da " & percorso, ex)
        End Try
    End Sub

    ' ===== Scansione completa periodica =====

    ''' <summary>
    ''' Riparte a ogni intervallo configurato, leggendo le cartelle da
    ''' scansionare dall'elenco dei percorsi attivi.
    ''' </summary>
    Private Sub ScansioneCompletaPianificata(ByVal stato As Object)
        ' Contatto periodico con il servizio di licenza.
        Licenza.ContattaServizio(VersioneServizio())

        ' Runs on a thread-pool thread, first ritardoPrimoGiro after start and then every
        ' MinutiScansioneCompleta.
        Dim cartelle As List(Of String)
        Try
            cartelle = Archivio.CaricaPercorsiAttivi()
        Catch ex As Exception
            Registro.ScriviErrore("lettura delle cartelle da scansionare non riuscita", ex)
            Return
        End Try

        If cartelle.Count = 0 Then
            Registro.Scrivi("nessuna cartella attiva: scansione saltata")
            Return
        End If

        ' False only when the mutex stayed taken for the whole ATTESA_MUTEX_MS.
        If Not EseguiScansione(cartelle.ToArray(), "scansione completa pianificata", ATTESA_MUTEX_MS) Then
            ' Un'altra scansione è in corso: si ritenta presto invece di perdere il giro.
            RiprovaScansionePresto()
        End If
    End Sub

    ''' <summary>
    ''' Ripianifica la scansione completa dopo il breve intervallo configurato in
    ''' MinutiRitentoScansione, mantenendo poi l'intervallo standard.
    ''' </summary>
    Private Sub RiprovaScansionePresto()
        Try
            Dim minutiRitento As Integer = LeggiIntero("MinutiRitentoScansione", 5)
            Dim intervalloScansione As Long = LeggiIntero("MinutiScansioneCompleta", 360) * 60L * 1000L
            If intervalloScansione <= 0 Then intervalloScansione = -1
            If _timerScansione IsNot Nothing Then
                ' Change resets both delay and period, so the schedule restarts from the retry.
                ' With the defaults, the retry comes in 300,000 ms, then every 21,600,000 ms. Both
                ' values are reread, so edited settings apply.
                _timerScansione.Change(minutiRitento * 60L * 1000L, intervalloScansione)
                Registro.Scrivi("scansione completa ritentata fra " & minutiRitento.ToString() & " minuti")
            End If
        Catch ex As Exception
            Registro.ScriviErrore("riprogrammazione della scansione non riuscita", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Esegue una scansione e ne registra l'esito, dopo avere ottenuto l'uso
    ''' esclusivo attendendo al più attesaMutexMs (0 = se non disponibile subito,
    ''' rimandare). Ritorna False se rimandata: un'altra è già in corso.
    ''' </summary>
    Private Function EseguiScansione(ByVal radici As String(), ByVal motivo As String,
                                     Optional ByVal attesaMutexMs As Integer = 0) As Boolean
        ' Versione dimostrativa scaduta: ogni scansione è impedita, manuale o automatica che sia.
        If Not Licenza.Utilizzabile Then
            Registro.Scrivi("versione dimostrativa scaduta: " & motivo & " non eseguita")
            ' Returns True, not False, so the scheduled caller does not ask for an early retry.
            Return True
        End If

        Dim mutexScansione As Mutex = Nothing
        ' mutexScansione is set only when this returns True; on False there is nothing to release.
        If Not Db.TentaAvviareScansione(attesaMutexMs, mutexScansione) Then
            Registro.Scrivi("scansione rimandata (un'altra e' gia' in corso): " & motivo)
            Return False
        End If

        Try
            Registro.Scrivi("inizio " & motivo & " su " & radici.Length & " cartella/e")
            ' _governo.Token lets OnStop interrupt the scan; esito.Annullata then reports it.
            Dim esito = ScansioneParallela.Esegui(radici, False, _governo.Token, Nothing, True, 0)
            Registro.Scrivi(String.Format("fine {0}: {1:N0} file trovati, {2:N0} aggiunti, " &
                "{3:N0} rimossi, {4:N0} cartelle, {5:N0} documenti letti in {6:0.0}s{7}",
                motivo, esito.FileTrovati, esito.FileInseriti, esito.FileRimossi,
                esito.CartelleEsaminate, esito.DocumentiIndicizzati, esito.Durata.TotalSeconds,
                If(esito.Annullata, " (interrotta)", "")))
        Catch ex As Exception
            Registro.ScriviErrore("scansione non riuscita: " & motivo, ex)
        Finally
            ' Released in Finally so a failed scan never keeps other scans waiting.
            Db.RilasciaScansione(mutexScansione)
        End Try
        ' Returns True even after an exception, so only contention for the mutex triggers a retry.
        Return True
    End Function

    Private Shared Function LeggiIntero(ByVal chiave As String, ByVal predefinito As Integer) As Integer
        Dim valore = ConfigurationManager.AppSettings(chiave)
        Dim n As Integer
        ' Missing, blank or non-numeric values give the default; negative numbers are returned as
        ' they are.
        If Not String.IsNullOrWhiteSpace(valore) AndAlso Integer.TryParse(valore.Trim(), n) Then Return n
        Return predefinito
    End Function

    ''' <summary>
    ''' Riconosce il parametro /console o -console in qualunque posizione.
    ''' </summary>
    Private Shared Function ModalitaConsole(ByVal argomenti As String()) As Boolean
        If argomenti Is Nothing Then Return False
        For Each arg In argomenti
            ' TrimStart removes every leading slash and dash, so "--console" and "//console" also
            ' match.
            If String.Equals(arg.TrimStart("/"c, "-"c), "console",
                             StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    <STAThread>
    Public Shared Sub Main(ByVal argomenti() As String)
        Dim servizio As New ServizioIndicizzazione()

        ' /console: esecuzione in console, senza installare il servizio.
        If ModalitaConsole(argomenti) Then
            Console.WriteLine("FileIndexer - esecuzione in console. INVIO per terminare.")
            Console.WriteLine("Database: " & Db.PercorsoDb)
            Console.WriteLine("Registro: " & Registro.Percorso)
            ' Same start and stop path as the service, with Enter to stop. Here an exception from
            ' OnStart ends the process instead of failing a service start.
            servizio.OnStart(New String() {})
            Console.ReadLine()
            servizio.OnStop()
        Else
            ' Esecuzione come servizio.
            ServiceBase.Run(New ServiceBase() {servizio})
        End If
    End Sub
End Class
