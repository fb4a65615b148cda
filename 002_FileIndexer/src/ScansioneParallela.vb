Imports System.Collections.Concurrent
Imports System.Data.SQLite
Imports System.Threading

''' <summary>Esito di una scansione: i conteggi, la durata e se e' stata annullata.</summary>
Public NotInheritable Class EsitoScansione
    Public Property FileTrovati As Long
    Public Property FileInseriti As Long
    Public Property FileRimossi As Long
    Public Property CartelleEsaminate As Long
    Public Property DocumentiIndicizzati As Long
    Public Property Durata As TimeSpan
    Public Property Annullata As Boolean
End Class

''' <summary>
''' Avanzamento della scansione in due fasi: prima l'elenco dei file, poi la
''' lettura dei documenti (FaseContenuti).
''' </summary>
Public NotInheritable Class AvanzamentoScansione
    Public Property FaseContenuti As Boolean
    Public Property FileTrovati As Long
    Public Property FileInseriti As Long
    Public Property CartelleEsaminate As Long
    Public Property DocumentiEsaminati As Long
    Public Property DocumentiDaEsaminare As Long
End Class

''' <summary>
''' Scansione delle cartelle radice.
'''
''' Le cartelle si elencano in parallelo, un livello dell'albero alla volta; ogni
''' file trovato riceve la generazione della scansione. La scrittura nel database
''' resta su una sola connessione, a blocchi di transazioni. Al termine si tolgono
''' i file che la generazione non ha visto e si leggono le parole chiave dei
''' documenti.
''' </summary>
Public NotInheritable Class ScansioneParallela

    ''' <summary>Quanti file attendono al massimo la scrittura nel database.</summary>
    Private Const CAPACITA_BUFFER As Integer = 5000

    ''' <summary>Quanti file si scrivono in una transazione.</summary>
    Private Const DIMENSIONE_BATCH As Integer = 500

    ''' <summary>Ogni quanti millisecondi al piu' si segnala l'avanzamento.</summary>
    Private Const INTERVALLO_AVANZAMENTO_MS As Long = 200

    ''' <summary>
    ''' Grado di parallelismo quando il chiamante non ne indica uno: l'elenco delle
    ''' cartelle attende soprattutto il disco, quindi si va oltre il numero di processori.
    ''' </summary>
    Public Shared ReadOnly Property GradoParallelismoPredefinito As Integer = Math.Max(2, Environment.ProcessorCount * 2)

    Private Sub New()
    End Sub

    ''' <summary>Contatori condivisi fra i thread dell'elenco e lo scrittore.</summary>
    Private NotInheritable Class Contatori
        Public Trovati As Long
        Public Inseriti As Long
        Public Cartelle As Long
        Public UltimoAvviso As Long
    End Class

    ''' <summary>
    ''' Scansiona le radici e ne restituisce l'esito. L'annullamento ferma l'elenco fra
    ''' una cartella e l'altra; quanto gia' trovato resta scritto.
    ''' </summary>
    Public Shared Function Esegui(radici As IEnumerable(Of String),
                                  svuotaPrima As Boolean,
                                  annulla As CancellationToken,
                                  avanzamento As Action(Of AvanzamentoScansione),
                                  Optional estraiContenuti As Boolean = True,
                                  Optional gradoParallelismo As Integer = 0) As EsitoScansione

        Dim cronometro = Stopwatch.StartNew()
        Dim esito As New EsitoScansione()
        Dim grado = If(gradoParallelismo > 0, gradoParallelismo, GradoParallelismoPredefinito)
        Dim elenco = radici.ToList()

        If svuotaPrima Then Archivio.SvuotaIndice()
        Dim generazione = Db.ProssimaGenerazione()

        Dim conta As New Contatori()

        ' Segnala l'avanzamento dell'elenco, non piu' spesso dell'intervallo fissato
        ' salvo quando finale e' True.
        Dim avvisa As Action(Of Boolean) =
            Sub(finale)
                If avanzamento Is Nothing Then Return
                Dim adesso = cronometro.ElapsedMilliseconds
                Dim precedente = Interlocked.Read(conta.UltimoAvviso)
                If Not finale AndAlso adesso - precedente < INTERVALLO_AVANZAMENTO_MS Then Return
                If Not finale AndAlso Interlocked.CompareExchange(conta.UltimoAvviso, adesso, precedente) <> precedente Then Return
                avanzamento(New AvanzamentoScansione With {
                    .FileTrovati = Interlocked.Read(conta.Trovati),
                    .FileInseriti = Interlocked.Read(conta.Inseriti),
                    .CartelleEsaminate = Interlocked.Read(conta.Cartelle)})
            End Sub

        ' Le radici il cui albero e' stato elencato per intero: solo da queste si tolgono
        ' i file non visti.
        Dim complete As New List(Of String)

        Using buffer As New BlockingCollection(Of VoceFile)(CAPACITA_BUFFER)

            Dim scrittore = Task.Factory.StartNew(
                Sub()
                    Try
                        ScriviFile(buffer, generazione, conta)
                    Catch
                        ' Lo scrittore e' caduto: l'elenco non deve restare in attesa.
                        buffer.CompleteAdding()
                        Throw
                    End Try
                End Sub, TaskCreationOptions.LongRunning)

            Try
                For Each radice In elenco
                    If annulla.IsCancellationRequested Then Exit For
                    If ElencaAlbero(radice, buffer, annulla, grado, conta, avvisa) Then complete.Add(radice)
                Next
            Finally
                If Not buffer.IsAddingCompleted Then buffer.CompleteAdding()
                ' Un errore dello scrittore arriva qui, dentro un'AggregateException.
                scrittore.Wait()
            End Try
        End Using
        avvisa(True)

        ' Una radice con una cartella non letta conserva le sue righe.
        If Not annulla.IsCancellationRequested Then
            For Each radice In complete
                esito.FileRimossi += Archivio.RimuoviNonVisti(radice, generazione)
            Next
        End If

        If estraiContenuti AndAlso Not annulla.IsCancellationRequested Then
            esito.DocumentiIndicizzati = EstrazioneContenuti.Esegui(elenco, annulla,
                Sub(fatti, totale)
                    If avanzamento IsNot Nothing Then
                        avanzamento(New AvanzamentoScansione With {
                            .FaseContenuti = True,
                            .FileTrovati = conta.Trovati,
                            .FileInseriti = conta.Inseriti,
                            .CartelleEsaminate = conta.Cartelle,
                            .DocumentiEsaminati = fatti,
                            .DocumentiDaEsaminare = totale})
                    End If
                End Sub, grado)
        End If

        esito.FileTrovati = conta.Trovati
        esito.FileInseriti = conta.Inseriti
        esito.CartelleEsaminate = conta.Cartelle
        esito.Annullata = annulla.IsCancellationRequested
        esito.Durata = cronometro.Elapsed
        Return esito
    End Function

    ''' <summary>
    ''' Elenca l'albero di una radice, un livello alla volta con le cartelle del livello
    ''' in parallelo, e accoda ogni file trovato. True se ogni cartella e' stata letta
    ''' per intero e la scansione non e' stata annullata.
    ''' </summary>
    Private Shared Function ElencaAlbero(radice As String, buffer As BlockingCollection(Of VoceFile),
                                         annulla As CancellationToken, grado As Integer,
                                         conta As Contatori, avvisa As Action(Of Boolean)) As Boolean
        Dim completa = True
        Dim livello As New List(Of String) From {radice}
        Dim opzioni As New ParallelOptions With {.MaxDegreeOfParallelism = grado}

        While livello.Count > 0 AndAlso Not annulla.IsCancellationRequested
            Dim prossimo As New ConcurrentBag(Of String)
            Parallel.ForEach(livello, opzioni,
                Sub(cartella, stato)
                    ' L'annullamento si controlla fra una cartella e l'altra.
                    If annulla.IsCancellationRequested Then
                        stato.Stop()
                        Return
                    End If
                    Dim contenuto = Enumerazione.Leggi(cartella)
                    If Not contenuto.Completa Then
                        completa = False
                        Registro.ScriviErrore("cartella non letta per intero (errore " & contenuto.Errore.ToString() & "): " & cartella)
                    End If
                    For Each voce In contenuto.FileTrovati
                        Try
                            buffer.Add(voce)
                        Catch ex As InvalidOperationException
                            ' lo scrittore si e' fermato: il suo errore arriva al chiamante
                            stato.Stop()
                            Return
                        End Try
                        Interlocked.Increment(conta.Trovati)
                    Next
                    For Each sottocartella In contenuto.Sottocartelle
                        prossimo.Add(sottocartella)
                    Next
                    Interlocked.Increment(conta.Cartelle)
                    avvisa(False)
                End Sub)
            livello = prossimo.ToList()
        End While

        Return completa AndAlso Not annulla.IsCancellationRequested
    End Function

    ''' <summary>
    ''' Scrive i file accodati su una sola connessione: un percorso gia' noto riceve la
    ''' nuova generazione e le date, uno nuovo si inserisce. Una transazione ogni
    ''' DIMENSIONE_BATCH file.
    ''' </summary>
    Private Shared Sub ScriviFile(buffer As BlockingCollection(Of VoceFile), generazione As Long, conta As Contatori)
        Using connessione = Db.Apri(),
              aggiorna = connessione.CreateCommand(),
              inserisci = connessione.CreateCommand()

            aggiorna.CommandText = "UPDATE FilePosition SET Generazione = @g, DataCreazione = @dc, DataModifica = @dm WHERE Path = @p"
            inserisci.CommandText = "INSERT INTO FilePosition (NomeFile, Path, Generazione, DataCreazione, DataModifica) VALUES (@n, @p, @g, @dc, @dm)"
            For Each comando In {aggiorna, inserisci}
                comando.Parameters.Add("@p", Data.DbType.String)
                comando.Parameters.Add("@dc", Data.DbType.String)
                comando.Parameters.Add("@dm", Data.DbType.String)
                comando.Parameters.AddWithValue("@g", generazione)
            Next
            inserisci.Parameters.Add("@n", Data.DbType.String)

            Dim transazione = connessione.BeginTransaction()
            Dim nelBatch = 0
            Try
                For Each voce In buffer.GetConsumingEnumerable()
                    For Each comando In {aggiorna, inserisci}
                        comando.Transaction = transazione
                        comando.Parameters("@p").Value = voce.Percorso
                        comando.Parameters("@dc").Value = Archivio.TestoData(voce.Creazione)
                        comando.Parameters("@dm").Value = Archivio.TestoData(voce.Modifica)
                    Next
                    If aggiorna.ExecuteNonQuery() = 0 Then
                        inserisci.Parameters("@n").Value = IO.Path.GetFileName(voce.Percorso)
                        inserisci.ExecuteNonQuery()
                        Interlocked.Increment(conta.Inseriti)
                    End If

                    ' Una transazione ogni DIMENSIONE_BATCH file tiene limitata ciascuna.
                    nelBatch += 1
                    If nelBatch >= DIMENSIONE_BATCH Then
                        transazione.Commit()
                        transazione.Dispose()
                        transazione = connessione.BeginTransaction()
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
    End Sub

End Class
