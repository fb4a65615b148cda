Imports System.Collections.Concurrent
Imports System.Configuration
Imports System.Data.SQLite

Imports System.Threading

''' <summary>
''' Estrazione differita del contenuto.
'''
''' Al termine della scansione il contenuto dei documenti ancora da esaminare
''' viene estratto. Il contenuto è l'elenco delle parole chiave custodite nelle
''' proprietà del file.
'''
''' La lettura delle parole chiave avviene in parallelo, ma la scrittura nel
''' database resta su una sola connessione.
''' </summary>
Public NotInheritable Class EstrazioneContenuti

    ''' <summary>Quanti documenti letti possono attendere al massimo la scrittura nel database.</summary>
    Private Const CAPACITA_BUFFER As Integer = 2000

    ''' <summary>Quanti documenti si leggono prima di scrivere nel database.</summary>
    Private Const DIMENSIONE_BATCH As Integer = 500

    ''' <summary>
    ''' Quanti documenti si esaminano al massimo per scansione, se la configurazione
    ''' non dice altrimenti: mette un tetto alla memoria occupata dall'elenco.
    ''' </summary>
    Private Const DOCUMENTI_PER_SCANSIONE As Integer = 20000

    ''' <summary>
    ''' Legge dalla configurazione quanti documenti si esaminano al massimo per
    ''' scansione: così l'amministratore può alzare o abbassare il tetto senza toccare
    ''' il codice. Senza un valore valido vale il tetto predefinito.
    ''' </summary>
    Private Shared Function LeggiTetto() As Integer

        ' Blank, non-numeric, zero or negative values all fall back to DOCUMENTI_PER_SCANSIONE.
        ' For example "0" or "abc" gives 20000.
        Dim valore = ConfigurationManager.AppSettings("MaxDocumentiPerScansione")

        Dim letto As Integer
        If Not String.IsNullOrWhiteSpace(valore) AndAlso Integer.TryParse(valore.Trim(), letto) AndAlso letto > 0 Then

            Return letto
        End If

        Return DOCUMENTI_PER_SCANSIONE
    End Function

    ''' <summary>
    ''' The class exposes only shared members and cannot be instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Estrae il contenuto dei documenti recuperati in tutte le radici, al
    ''' termine della scansione.
    ''' </summary>
    Public Shared Function Esegui(radici As IEnumerable(Of String),
                                  annulla As CancellationToken,
                                  Optional avanzamento As Action(Of Long, Long) = Nothing,
                                  Optional gradoParallelismo As Integer = 0) As Long

        ' With extraction disabled nothing is listed or written, and the result is zero.
        If Not Contenuto.EstrazioneAttiva Then Return 0

        ' Le estensioni dei documenti di cui si estrae il contenuto. Gli altri formati
        ' restano ricercabili per nome.
        Dim estensioni As String() = ".doc,.docx,.pdf,.txt,.xls,.xlsx".Split(","c)
        Dim tetto = LeggiTetto()
        Dim documenti As New List(Of String)
        For Each radice In radici
            If annulla.IsCancellationRequested Then Exit For
            ' Roots after the cap is reached are not visited at all.
            If documenti.Count >= tetto Then Exit For
            ' Each root gets only the remaining quota, so the list never exceeds the cap. With a
            ' cap of 20000 and 18000 already listed, the next root adds at most 2000.
            documenti.AddRange(Archivio.ElencaDaEsaminare(radice, estensioni, tetto - documenti.Count))
        Next
        ' Returns before the writer task and buffer exist. The progress callback is never invoked
        ' in this case.
        If documenti.Count = 0 Then Return 0

        ' The total is fixed before reading starts. Progress is measured against it even when the
        ' run is cancelled early.
        Dim totaleGlobale As Long = documenti.Count
        Dim esaminati As Long = 0
        Dim arricchiti As Long = 0

        ' Il token è collegato ad annulla, così che anche un errore nella scrittura
        ' possa fermare le letture.
        Using legato = CancellationTokenSource.CreateLinkedTokenSource(annulla)

            Dim token = legato.Token

            ' Una sola connessione al database, e quindi una sola scrittura: le due
            ' cose che non possono procedere in parallelo. Le parole chiave richiedono
            ' invece letture delle proprietà, ed è lì che il parallelismo guadagna.
            Dim buffer = New BlockingCollection(Of KeyValuePair(Of String, String))(CAPACITA_BUFFER)

            ' LongRunning gives the writer its own thread, so blocking on the buffer does not take
            ' a pool thread from Parallel.ForEach.
            Dim scrittore = Task.Factory.StartNew(
                Sub()
                    Try
                        Using connessione = Db.Apri(),
                              comando = connessione.CreateCommand()

                            comando.CommandText = "UPDATE FilePosition SET Contenuto = @c WHERE Path = @p"
                            Dim pContenuto = comando.Parameters.Add("@c", Data.DbType.String)
                            Dim pPath = comando.Parameters.Add("@p", Data.DbType.String)

                            ' A commit after every DIMENSIONE_BATCH updates keeps each transaction
                            ' bounded. With 1200 pairs there are commits at 500 and 1000, then a
                            ' final one with 200.
                            Dim transazione = connessione.BeginTransaction()
                            comando.Transaction = transazione
                            Dim nelBatch = 0

                            Try

                                ' The loop ends only once CompleteAdding has been called and the
                                ' buffer is drained.
                                For Each coppia In buffer.GetConsumingEnumerable()
                                    pContenuto.Value = coppia.Value
                                    pPath.Value = coppia.Key
                                    ' Only rows actually updated are counted. A path absent from
                                    ' FilePosition is consumed but not counted.
                                    If comando.ExecuteNonQuery() > 0 Then
                                        Interlocked.Increment(arricchiti)
                                    End If

                                    nelBatch += 1
                                    If nelBatch >= DIMENSIONE_BATCH Then

                                        transazione.Commit()
                                        transazione.Dispose()
                                        transazione = connessione.BeginTransaction()
                                        comando.Transaction = transazione
                                        nelBatch = 0
                                    End If
                                Next

                                transazione.Commit()
                            Catch
                                Try : transazione.Rollback() : Catch : End Try
                                Throw
                            Finally
                                transazione.Dispose()
                            End Try
                        End Using
                    Catch
                        ' Cancelling the linked token stops the readers. CompleteAdding makes a
                        ' blocked Add throw, so no reader waits forever on a full buffer after the
                        ' writer has died.
                        legato.Cancel()
                        buffer.CompleteAdding()
                        Throw
                    End Try
                End Sub, TaskCreationOptions.LongRunning)

            ' A gradoParallelismo of zero or less uses the default degree.
            Dim opzioni As New ParallelOptions With {
                .CancellationToken = token,
                .MaxDegreeOfParallelism = If(gradoParallelismo > 0,
                                              gradoParallelismo,
                                              ScansioneParallela.GradoParallelismoPredefinito)}

            Try

                Parallel.ForEach(documenti, opzioni,
                    Sub(percorso)
                        ' Si aggiorna ogni documento esaminato, non soltanto i riusciti:
                        ' altrimenti la barra resta ferma quando la lettura delle parole
                        ' chiave non dà nulla.

                        Dim parole = Contenuto.EstraiParoleChiave(percorso)
                        ' Il valore restituito dall'incremento è il numero di questo
                        ' documento, così che ogni multiplo di 25 venga avvisato una volta sola.
                        Dim fatti = Interlocked.Increment(esaminati)

                        If avanzamento IsNot Nothing Then
                            ' Only multiples of 25 trigger the callback. The call after the loop
                            ' reports the exact final count.
                            If fatti Mod 25 = 0 Then avanzamento(fatti, totaleGlobale)
                        End If

                        ' A document with no keywords counts as examined, but nothing is queued
                        ' for it.
                        If parole Is Nothing Then Return

                        Try
                            ' Add blocks while CAPACITA_BUFFER pairs are waiting, which bounds
                            ' memory when reading outpaces writing.
                            buffer.Add(New KeyValuePair(Of String, String)(percorso, parole), token)
                        Catch ex As OperationCanceledException

                        Catch ex As InvalidOperationException

                        End Try
                    End Sub)

            Catch ex As OperationCanceledException

            Finally

                ' Must run after cancellation or a reader error too, or the writer's loop never
                ' ends and Wait hangs. The guard is needed because the writer may already have
                ' completed adding.
                If Not buffer.IsAddingCompleted Then buffer.CompleteAdding()
            End Try

            Try
                ' A writer failure is rethrown here, wrapped in AggregateException, after the
                ' buffer is disposed.
                scrittore.Wait()
            Finally
                buffer.Dispose()
            End Try
        End Using

        ' Always reports at the end, even when the count is not a multiple of 25.
        If avanzamento IsNot Nothing Then avanzamento(Interlocked.Read(esaminati), totaleGlobale)
        ' This is the number of rows updated, not the number of documents examined.
        Return Interlocked.Read(arricchiti)
    End Function

End Class
