Imports System.Data.Common
Imports System.Data.SQLite
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading

Public Module Db
    ' Mutua esclusione per la scansione: due esecuzioni che si sovrappongono
    ' non devono incrementare insieme il contatore delle generazioni. Il
    ' nome Global\ è condiviso da tutta la macchina.
    Private Const NOME_MUTEX_SCANSIONE As String = "Global\FileIndexer.ScansioneCompleta"

    Private _percorsoDb As String
    Private _nativeCaricata As Boolean

    ' Si carica in anticipo l'SQLite.Interop.dll di 32 o 64 bit dalla
    ' sottocartella della piattaforma.
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Function LoadLibrary(percorsoFile As String) As IntPtr
    End Function

    Private ReadOnly _lucchetto As New Object()

    ' ---- Percorso e connessione -----------------------------------------

    Public ReadOnly Property PercorsoDb As String
        Get
            ' Il percorso viene risolto una sola volta. Se non viene
            ' impostato dalla configurazione, il file del database risiede
            ' accanto all'assembly.
            If String.IsNullOrEmpty(_percorsoDb) Then
                ' This is read only on first access. A later change to DbPath takes effect only in
                ' a new process.
                Dim impostato = System.Configuration.ConfigurationManager.AppSettings("DbPath")
                If String.IsNullOrWhiteSpace(impostato) Then
                    _percorsoDb = Path.Combine(CartellaApplicazione(), "FileIndex.db")
                Else
                    ' Il percorso può contenere variabili d'ambiente come
                    ' %LOCALAPPDATA%, che vengono sostituite con il loro valore.
                    _percorsoDb = Environment.ExpandEnvironmentVariables(impostato.Trim())
                End If
            End If
            Return _percorsoDb
        End Get
    End Property

    Public Function CartellaApplicazione() As String
        Return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
    End Function

    Public ReadOnly Property StringaConnessione As String
        Get
            ' Attese al blocco, impianto WAL, sincronizzazione normale e
            ' numero di versione sono costanti dell'intera applicazione.
            Return New SQLiteConnectionStringBuilder() With {
                .DataSource = PercorsoDb,
                .Version = 3,
                .Pooling = True,
                .BusyTimeout = 10000,
                .JournalMode = SQLiteJournalModeEnum.Wal,
                .SyncMode = SynchronizationModes.Normal,
                .FailIfMissing = False
            }.ToString()
        End Get
    End Property

    ' Carica una sola volta la libreria nativa adatta alla piattaforma
    ' del processo (x64 o x86), se presente nella sua sottocartella.
    Private Sub AssicuraLibreriaNativa()
        If _nativeCaricata Then Exit Sub

        SyncLock _lucchetto
            If _nativeCaricata Then Exit Sub
            ' IntPtr.Size is 8 in a 64-bit process and 4 in a 32-bit one.
            Dim architettura = If(IntPtr.Size = 8, "x64", "x86")
            Dim interop = Path.Combine(CartellaApplicazione(), architettura, "SQLite.Interop.dll")
            If File.Exists(interop) Then
                ' The result is not checked, and _nativeCaricata becomes True even when the file
                ' is absent or the load fails. So the lookup happens at most once per process.
                LoadLibrary(interop)
            End If
            _nativeCaricata = True
        End SyncLock
    End Sub

    ' ---- Apertura di una connessione con le impostazioni predefinite ----
    ' Apre la connessione e imposta busy_timeout su ciascuna connessione,
    ' così che un blocco momentaneo venga atteso invece di fallire subito.

    Public Function Apri() As SQLiteConnection
        AssicuraLibreriaNativa()
        Dim cn As New SQLiteConnection(StringaConnessione)
        cn.Open()

        Using comando = cn.CreateCommand()
            comando.CommandText = "PRAGMA busy_timeout = 10000;"
            comando.ExecuteNonQuery()
        End Using

        ' The caller owns the returned connection and must dispose it. With Pooling on, disposing
        ' returns it to the pool.
        Return cn
    End Function

    ' ---- Inizializzazione dello schema ----------------------------------
    ' Crea lo schema se manca e aggiorna un database esistente a cui
    ' mancano le colonne Contenuto, DataCreazione e DataModifica.

    Public Sub Inizializza()
        AssicuraLibreriaNativa()

        ' La cartella in cui risiede il database deve esistere prima che
        ' SQLite crei il file.
        Dim cartella = Path.GetDirectoryName(PercorsoDb)
        If Not String.IsNullOrEmpty(cartella) AndAlso Not Directory.Exists(cartella) Then
            Directory.CreateDirectory(cartella)
        End If

        Using cn = Apri()
            Using comando = cn.CreateCommand()
                ' The INSERT OR IGNORE seeds 'generazione' with 1 only when the row is missing, so
                ' an existing counter is kept. CREATE TABLE IF NOT EXISTS leaves an older table
                ' unchanged, which is why missing columns are added separately below. Path is
                ' NOCASE with a unique index, so two paths that differ only in letter case cannot
                ' both be stored.
                comando.CommandText =
                    "CREATE TABLE IF NOT EXISTS FilePosition (" &
                    "  ID           INTEGER PRIMARY KEY AUTOINCREMENT," &
                    "  NomeFile     TEXT    NOT NULL COLLATE NOCASE," &
                    "  Path         TEXT    NOT NULL COLLATE NOCASE," &
                    "  Note         TEXT," &
                    "  Contenuto    TEXT," &
                    "  DataCreazione TEXT," &
                    "  DataModifica  TEXT," &
                    "  Generazione  INTEGER NOT NULL DEFAULT 0" &
                    ");" &
                    "CREATE UNIQUE INDEX IF NOT EXISTS IX_FilePosition_Path ON FilePosition (Path);" &
                    "CREATE INDEX IF NOT EXISTS IX_FilePosition_NomeFile ON FilePosition (NomeFile);" &
                    "CREATE TABLE IF NOT EXISTS PathList (" &
                    "  ID     INTEGER PRIMARY KEY AUTOINCREMENT," &
                    "  Path   TEXT    NOT NULL COLLATE NOCASE," &
                    "  Attivo INTEGER NOT NULL DEFAULT 1" &
                    ");" &
                    "CREATE UNIQUE INDEX IF NOT EXISTS IX_PathList_Path ON PathList (Path);" &
                    "CREATE TABLE IF NOT EXISTS Stato (" &
                    "  Chiave TEXT    PRIMARY KEY," &
                    "  Valore INTEGER NOT NULL" &
                    ");" &
                    "INSERT OR IGNORE INTO Stato (Chiave, Valore) VALUES ('generazione', 1);"
                comando.ExecuteNonQuery()
            End Using

            ' Operazioni idempotenti: le colonne vengono aggiunte solo
            ' quando mancano. In un database già aggiornato ogni chiamata
            ' esegue soltanto una query PRAGMA.
            AssicuraColonna(cn, "Contenuto")
            AssicuraColonna(cn, "DataCreazione")
            AssicuraColonna(cn, "DataModifica")

            ' Una voce con percorso relativo non sarebbe più aggiornabile
            ' dalla scansione, che confronta solo chiavi assolute. Questo
            ' passaggio avviene una sola volta per database e rimuove tali
            ' voci.
            AssicuraPercorsiAssoluti(cn)
        End Using
    End Sub

    Private Sub AssicuraPercorsiAssoluti(cn As SQLiteConnection)
        Dim risolto As Long
        Using comando = cn.CreateCommand()
            ' The 0 is seeded only on first run, so the flag survives later initializations.
            comando.CommandText = "INSERT OR IGNORE INTO Stato (Chiave, Valore) VALUES ('percorsiAssoluti', 0);" &
                                  "SELECT Valore FROM Stato WHERE Chiave = 'percorsiAssoluti';"
            risolto = Convert.ToInt64(comando.ExecuteScalar())
        End Using

        If risolto <> 0 Then Exit Sub

        ' The flag is written only after this removal returns. If the removal throws, the flag
        ' stays 0 and the step runs again on the next Inizializza.
        Dim rimossi = Archivio.RimuoviPercorsiRelativi()
        Using comando = cn.CreateCommand()
            comando.CommandText = "UPDATE Stato SET Valore = 1 WHERE Chiave = 'percorsiAssoluti'"
            comando.ExecuteNonQuery()
        End Using

        If rimossi > 0 Then
            Registro.Scrivi("rimossi " & rimossi.ToString() & " record con percorso non assoluto: verranno reinseriti dalla prossima scansione")
        End If
    End Sub

    Private Sub AssicuraColonna(cn As SQLiteConnection, nome As String)
        Dim presente = False
        Using comando = cn.CreateCommand()
            comando.CommandText = "PRAGMA table_info(FilePosition)"
            Using lettore = comando.ExecuteReader()
                While lettore.Read()
                    ' Column 1 of table_info holds the column name. SQLite column names are
                    ' case-insensitive, hence the ignore-case match.
                    If String.Equals(lettore.GetString(1), nome, StringComparison.OrdinalIgnoreCase) Then
                        presente = True
                        Exit While
                    End If
                End While
            End Using
        End Using

        If presente Then Exit Sub

        Using comando = cn.CreateCommand()
            ' nome is concatenated into the SQL, so it must be a fixed column identifier like the
            ' three literals passed by Inizializza.
            comando.CommandText = "ALTER TABLE FilePosition ADD COLUMN " & nome & " TEXT"
            comando.ExecuteNonQuery()
        End Using
        Registro.Scrivi("colonna " & nome & " aggiunta a FilePosition")
    End Sub

    ' ---- Mutua esclusione della scansione -------------------------------

    ' Chiede il mutex di scansione, condiviso da tutta la macchina. La
    ' MutexSecurity concede l'accesso al gruppo Utenti, così anche un
    ' utente standard può aprire il mutex creato da un amministratore.
    Public Function TentaAvviareScansione(attesaMs As Integer, <Out()> ByRef mutex As Mutex) As Boolean
        ' mutex stays Nothing unless the wait succeeds or the mutex is found abandoned. The error
        ' paths still return True without holding it, and RilasciaScansione accepts Nothing.
        mutex = Nothing
        Dim mutexLocale As Mutex
        Try
            Dim sicurezza As New System.Security.AccessControl.MutexSecurity()
            sicurezza.AddAccessRule(New System.Security.AccessControl.MutexAccessRule(
                New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.BuiltinUsersSid, Nothing),
                System.Security.AccessControl.MutexRights.Modify Or System.Security.AccessControl.MutexRights.Synchronize,
                System.Security.AccessControl.AccessControlType.Allow))
            Dim nuovoCreato As Boolean
            ' The access rules apply only when this call creates the mutex. An existing mutex
            ' keeps the rules set by whoever created it.
            mutexLocale = New Mutex(False, NOME_MUTEX_SCANSIONE, nuovoCreato, sicurezza)
        Catch ex As Exception
            ' Il coordinamento è un mezzo di sicurezza: se non è
            ' disponibile, lo si annota e si va avanti senza, invece di
            ' bloccare la scansione.
            Registro.ScriviErrore("coordinamento fra scansioni non disponibile, si prosegue", ex)
            Return True
        End Try

        Try
            If mutexLocale.WaitOne(attesaMs, False) Then
                mutex = mutexLocale
                Return True
            End If
        Catch ex As AbandonedMutexException
            ' Un mutex abbandonato da un altro processo passa comunque in
            ' possesso di chi lo attende: si prosegue con la scansione.
            mutex = mutexLocale
            Return True
        Catch ex As Exception
            Registro.ScriviErrore("attesa sul mutex di scansione non riuscita, si prosegue", ex)
            mutexLocale.Dispose()
            Return True
        End Try
        mutexLocale.Dispose()
        ' This is the only False result, and it means the wait timed out. An attesaMs of 0 tests
        ' the mutex without waiting.
        Return False
    End Function

    Public Sub RilasciaScansione(mutex As Mutex)
        If mutex Is Nothing Then Exit Sub
        Try
            ' ReleaseMutex throws when the calling thread does not own the mutex, so it must be
            ' called on the thread that acquired it. The exception is swallowed so that Dispose
            ' still runs.
            mutex.ReleaseMutex()
        Catch
        End Try
        mutex.Dispose()
    End Sub

    ' ---- Generazione della scansione ------------------------------------
    ' Il numero di generazione cresce di uno a ogni scansione. Incremento e
    ' lettura avvengono nello stesso comando.

    Public Function ProssimaGenerazione() As Long
        Using cn = Apri()
            Using comando = cn.CreateCommand()
                comando.CommandText = "UPDATE Stato SET Valore = Valore + 1 WHERE Chiave = 'generazione';" &
                                      "SELECT Valore FROM Stato WHERE Chiave = 'generazione';"
                ' Starting from the seeded value 1, the first scan gets 2 and the next gets 3. If
                ' the 'generazione' row is missing, the UPDATE changes nothing, the SELECT returns
                ' no row, and Convert.ToInt64 of Nothing gives 0.
                Return Convert.ToInt64(comando.ExecuteScalar())
            End Using
        End Using
    End Function

End Module
