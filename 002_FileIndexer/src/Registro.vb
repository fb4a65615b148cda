Imports System.Globalization
Imports System.IO


''' <summary>
''' Registro su file, per poter intervenire in una situazione di emergenza.
'''
''' Viene scritto nella cartella del database, il punto in cui si cercherà
''' traccia di quanto è accaduto.
'''
''' Scrivere il registro non deve mai compromettere l'applicazione: ogni errore
''' di scrittura viene ingoiato.
''' </summary>
Public Module Registro

    ''' <summary>Dimensione oltre la quale il registro viene ruotato prima di una nuova scrittura.</summary>
    Private Const DIMENSIONE_MASSIMA As Long = 2 * 1024 * 1024

    ''' <summary>
    ''' Cached after the first computation from Db.PercorsoDb.
    ''' </summary>
    Private _percorso As String
    Private ReadOnly _lucchetto As New Object()

    ''' <summary>
    ''' Percorso del file di registro, accanto al database. Calcolato la prima
    ''' volta che viene usato.
    ''' </summary>
    Public ReadOnly Property Percorso As String
        Get
            If String.IsNullOrEmpty(_percorso) Then
                _percorso = Path.Combine(Path.GetDirectoryName(Db.PercorsoDb), "FileIndexer.log")
            End If
            Return _percorso
        End Get
    End Property

    Public Sub Scrivi(messaggio As String)
        Scrivi("INFO", messaggio)
    End Sub

    Public Sub ScriviErrore(messaggio As String, Optional ex As Exception = Nothing)
        If ex Is Nothing Then
            Scrivi("ERRORE", messaggio)
        Else
            ' Only the exception type and message are written, never the stack trace.
            Scrivi("ERRORE", messaggio & " -> " & ex.GetType().Name & ": " & ex.Message)
        End If
    End Sub

    Private Sub Scrivi(livello As String, messaggio As String)
        Try
            ' The lock serialises rotation and append within this process only. The pid on each
            ' line separates processes sharing the file.
            SyncLock _lucchetto
                ' Rotation comes before the append, so the file exceeds the limit by at most one
                ' line.
                Ruota()
                Dim riga = String.Format(CultureInfo.InvariantCulture,
                                         "{0:yyyy-MM-dd HH:mm:ss} [{1}] (pid {2}) {3}",
                                         DateTime.Now,
                                         livello,
                                         Diagnostics.Process.GetCurrentProcess().Id,
                                         messaggio)
                ' AppendAllText recreates the file right after a rotation has moved it.
                File.AppendAllText(Percorso, riga & Environment.NewLine)
            End SyncLock
        Catch
            ' il registro non deve interrompere mai nulla
        End Try
    End Sub

    ''' <summary>Sposta il registro quando supera la dimensione massima ammessa.</summary>
    Private Sub Ruota()

        Try
            Dim attuale = New FileInfo(Percorso)
            ' A missing file, or one under 2 MiB (2,097,152 bytes), is left in place.
            If Not attuale.Exists OrElse attuale.Length < DIMENSIONE_MASSIMA Then Return

            Dim precedente = Percorso & ".1"
            ' Only one older generation is kept. The previous .1 must go first, because File.Move
            ' fails when the destination exists.
            If File.Exists(precedente) Then File.Delete(precedente)
            File.Move(Percorso, precedente)
        Catch
        End Try
    End Sub

End Module
