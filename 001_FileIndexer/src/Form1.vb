Imports System.IO
Imports System.Threading
Imports System.ComponentModel
Imports System.ServiceProcess
Imports FileIndexer.Core

Public Class Form1

    ' Numero massimo di righe mostrate in elenco, cosi' anche una ricerca che "prende tutto"
    ' resta immediata da caricare.
    Private Const MAX_RIGHE_RISULTATO As Integer = 5000

    ' Nome del servizio di scansione e indicizzazione in background.
    Private Const NOME_SERVIZIO As String = "FileIndexerService"

    ' Risultati della ricerca.
    Dim _dt As DataTable

    ' Elenco in memoria delle cartelle da scansionare (ricaricato dopo ogni salvataggio).
    Dim _percorsi As New List(Of VocePercorso)

    ' Tiene conto del fatto che la lista viene ricaricata in automatico: in quel momento
    ' le notifiche di spunta non vanno propagate al database, perche' gia' riflettono
    ' lo stato appena letto.
    Dim _aggiornamentoElenco As Boolean

    ' Evita di avviare due scansioni contemporanee.
    Dim _scansioneInCorso As Boolean

    ' Governa l'eventuale annullamento della scansione manuale in corso.
    Dim _governoScansione As CancellationTokenSource

    ' Distingue l'uscita volontaria (menu o verifica della licenza) dalla semplice chiusura
    ' della finestra col pulsante X: in quest'ultimo caso si riduce a icona.
    Dim _uscitaRichiesta As Boolean

    ' Mostra il messaggio di promemoria sul vassoio una sola volta per sessione.
    Dim _avvisoVassoioMostrato As Boolean

    ' Ultimo controllo della licenza presso il servizio: il controllo avviene ad ogni avvio
    ' e ad ogni ricerca, ma non piu' di una volta all'ora.
    Dim _ultimoControlloLicenza As DateTime = DateTime.MinValue

    ' Controllo periodico della licenza durante la prova.
    Dim _controlloProva As ControlloProva

    ' Carica elenco e licenza all'avvio.
    '
    ' La prima verifica della licenza avviene qui, sincrona, prima di mostrare il programma.
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' A recreated window handle (ShowInTaskbar under Mono) raises Load again: it runs once.
        If iconaVassoio.Visible Then Return

        ' Alta risoluzione DPI: aggiustamenti di layout non gestiti dal designer.
        CorreggiScalaAltoDpi()

        PreparaVassoio()


        Try
            ' The database is initialised before anything that reads Archivio.
            Db.Inizializza()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Errore di inizializzazione del database",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' Prima verifica della licenza contro il servizio, prima di mostrare tutto e avviare il
        ' timer della prova. Se la licenza non c'e', l'uscita viene rimandata a
        ' quando il form avra' finito il primo giro: chiudere durante il Load lascerebbe l'icona
        ' sul vassoio senza un motivo.
        If Not VerificaLicenza() Then
            ' The flag makes FormClosing treat the queued Close as a real exit rather than as a
            ' reduction to the tray.
            _uscitaRichiesta = True
            ' Close is queued and runs only after Load has finished, so it is never called while
            ' the form is still loading.
            BeginInvoke(New MethodInvoker(AddressOf Close))
            Return
        End If

        ' The folder list is loaded only after the licence check has let the program continue.
        CaricaElencoPercorsi()

        ' Conteggio dei record gia' presenti nell'indice: si vede subito se e' il caso di
        ' lanciare una scansione.
        AggiornaConteggioTotale()

        ' Se il programma e' stato avviato con l'opzione /tray, resta subito nel vassoio
        ' senza comparire sul desktop.
        If AvvioNelVassoioRichiesto() Then
            ' Hiding is queued because the form becomes visible only after Load returns; a Hide
            ' inside Load would be undone.
            BeginInvoke(New MethodInvoker(AddressOf NascondiNelVassoio))
        End If

    End Sub

    ' Verifica lo stato della licenza all'avvio e informa l'utente senza mai essere
    ' invadente. Ritorna True se il programma puo' continuare.
    Private Function VerificaLicenza() As Boolean

        ' Il contatto col servizio puo' richiedere qualche istante: si mostra il puntatore occupato.
        _ultimoControlloLicenza = DateTime.UtcNow
        Cursor.Current = Cursors.WaitCursor
        Dim esito = Licenza.ContattaServizio(Application.ProductVersion)
        Cursor.Current = Cursors.Default

        ' Se il servizio ha inviato un avviso e la licenza non e' completa, lo si mostra.
        If Not String.IsNullOrEmpty(Licenza.Avviso) AndAlso Not Licenza.Stato = StatoLicenza.Completa Then
            MessageBox.Show(Licenza.Avviso, "FileIndexer - licenza",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

        ' Case Else covers every state other than Completa and Prova, such as ProvaScaduta.
        Select Case Licenza.Verifica()

            Case StatoLicenza.Completa

                AggiornaTitolo()
                Return True

            Case StatoLicenza.Prova

                ' Prova in corso oppure appena avviata col primo lancio: in entrambi i casi il
                ' programma parte e si accende un conto alla rovescia. Un utente di cui la prova
                ' e' gia' esaurita per tempo non passa da qui, ma da ChiediAttivazione piu' sotto.
                AggiornaTitolo()
                ' The periodic check starts only when this first contact did not reach the
                ' service.
                If Not esito.Raggiunto Then
                    AvviaControlloProva()
                End If

                ' The notice appears at every start during the last five days, including day 0.
                If Licenza.GiorniRimanenti <= 5 Then
                    MessageBox.Show("Questa e' una versione dimostrativa di FileIndexer: " &
                                    Licenza.Descrizione.Replace("versione dimostrativa, ", "") & "." & vbCrLf & vbCrLf &
                                    "Alla scadenza la ricerca non sara' piu' disponibile. " &
                                    "L'indice resta sul computer e torna utilizzabile attivando la licenza " &
                                    "(menu dell'icona, Licenza...).",
                                    "Versione dimostrativa", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Return True

            Case Else

                ' Prova scaduta o codice non valido: l'utente deve attivare la licenza.
                Return ChiediAttivazione(obbligatoria:=True)

        End Select

    End Function

    ' Aggiorna titolo della finestra e testo del pulsante in base allo stato della licenza.
    Private Sub AggiornaTitolo()
        If Licenza.Stato = StatoLicenza.Completa Then
            Me.Text = "FileIndexer"
            btnLicenza.Text = "Licenza"
        Else
            Me.Text = "FileIndexer - " & Licenza.Descrizione
            btnLicenza.Text = "Attiva licenza..."
        End If
    End Sub

    ' Apre la finestra di attivazione. In modalita "obbligatoria" la chiusura della
    ' finestra senza codice indica che l'utente rinuncia, e il programma si arresta:
    ' il bottone della finestra assume il significato di uscita anziche' di semplice
    ' chiusura. Ritorna True se la licenza risulta attivata.
    Private Function ChiediAttivazione(obbligatoria As Boolean) As Boolean

        Dim testo As String
        If Licenza.Stato = StatoLicenza.ProvaScaduta Then
            testo = "Il periodo di prova di " & Licenza.GIORNI_PROVA.ToString() & " giorni e' terminato." & vbCrLf & vbCrLf &
                    "Per continuare a usare FileIndexer inserisci il codice di attivazione. " &
                    "Se non l'hai ancora, registrati: lo riceverai per email dopo aver confermato l'indirizzo." & vbCrLf & vbCrLf &
                    "L'indice resta sul computer e torna utilizzabile appena attivi la licenza."
        Else
            testo = "FileIndexer: " & Licenza.Descrizione & "." & vbCrLf & vbCrLf &
                    "Inserisci il codice di attivazione ricevuto per email, oppure registrati per riceverlo."
        End If

        ' The same dialog serves both modes; only the button text changes, between "Esci" and
        ' "Chiudi".
        Using finestra As New FormAttivazione(Licenza.Client, "FileIndexer", testo, AddressOf Licenza.Attiva,
                                              If(obbligatoria, "Esci", "Chiudi"))
            ' Any result other than OK, including closing the window, counts as no activation.
            ' Using disposes the dialog in every case.
            If finestra.ShowDialog(Me) <> DialogResult.OK Then Return False
        End Using
        ' Il controllo della prova non ha piu' ragione d'essere.
        _controlloProva?.Dispose()
        _controlloProva = Nothing
        AggiornaTitolo()
        Return True

    End Function

    ' Avvia il controllo periodico della licenza presso il servizio durante la prova.
    Private Sub AvviaControlloProva()
        ' Any earlier check is released first, so only one runs at a time.
        _controlloProva?.Dispose()
        _controlloProva = New ControlloProva("FileIndexer",
                                             Function() Licenza.ContattaServizio(Application.ProductVersion),
                                             Sub(esito) LicenzaVerificata(),
                                             Sub()
                                                 _uscitaRichiesta = True
                                                 Close()
                                             End Sub)
        _controlloProva.Avvia()
    End Sub

    ' Dopo ogni verifica periodica: se la licenza non e' piu' utilizzabile si chiede
    ' l'attivazione, e in caso di rinuncia il programma si chiude.
    Private Sub LicenzaVerificata()
        AggiornaTitolo()
        ' The window is shown before the dialog so the dialog has a visible owner.
        If Not Licenza.Utilizzabile Then
            MostraDalVassoio()
            If Not ChiediAttivazione(obbligatoria:=True) Then
                _uscitaRichiesta = True
                Close()
            End If
        End If
    End Sub

    ' Voce "Licenza..." del menu del vassoio.
    Private Sub mnuLicenza_Click(sender As Object, e As EventArgs)
        ' Se arrivo con il menu, mostro il programma sul desktop.
        MostraDalVassoio()
        MostraLicenza()
    End Sub

    Private Sub btnLicenza_Click(sender As Object, e As EventArgs) Handles btnLicenza.Click
        MostraLicenza()
    End Sub

    ' Con licenza completa mostra solo un messaggio; altrimenti apre la finestra di attivazione.
    Private Sub MostraLicenza()
        If Licenza.Stato = StatoLicenza.Completa Then
            MessageBox.Show("FileIndexer e' attivato su questo computer (versione completa).",
                            "FileIndexer - licenza", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ChiediAttivazione(obbligatoria:=False)
        End If
    End Sub

    ' Controllo durante l'uso: la licenza viene riverificata al massimo una volta all'ora.
    ' Ritorna True se si puo' proseguire.
    Private Function LicenzaAncoraValida() As Boolean
        ' With a last check at 10:00, a search at 10:59 reuses the cached state and one at 11:00
        ' rechecks.
        If DateTime.UtcNow.Subtract(_ultimoControlloLicenza).TotalHours >= 1 Then
            _ultimoControlloLicenza = DateTime.UtcNow
            Licenza.Riverifica()
            AggiornaTitolo()
        End If

        If Licenza.Utilizzabile Then Return True

        MessageBox.Show("Il periodo di prova e' terminato: la ricerca non e' piu' disponibile." & vbCrLf & vbCrLf &
                        "Attiva la licenza per continuare.",
                        "Versione dimostrativa scaduta", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        ' This call is not mandatory: if the user declines, only this search is skipped and the
        ' program stays open.
        Return ChiediAttivazione(obbligatoria:=False)
    End Function

    ' True se il programma e' stato lanciato con l'opzione /tray.
    Private Shared Function AvvioNelVassoioRichiesto() As Boolean
        For Each argomento In Environment.GetCommandLineArgs()
            ' Matching ignores case, so "/TRAY" is accepted too; the executable path among the
            ' arguments never matches.
            If String.Equals(argomento, "/tray", StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ' Allineamenti dei controlli che il designer non conserva in alta risoluzione.
    Private Sub CorreggiScalaAltoDpi()
        ' La lista arriva fino alla base del pulsante Rimuovi.
        clbPercorsi.Height = btnRimuoviPath.Bottom - clbPercorsi.Top
        ' L'etichetta di stato segue la barra di avanzamento, ne prende l'altezza e arriva
        ' fino al bordo destro dei pulsanti dell'elenco.
        lblStato.Left = prgAvanzamento.Right + prgAvanzamento.Margin.Right
        lblStato.Width = btnRimuoviPath.Right - lblStato.Left
        lblStato.Height = prgAvanzamento.Height
    End Sub

    ' Mostra quanti record contiene il database in tutto.
    Private Sub AggiornaConteggioTotale()
        Try
            ' N0 groups thousands using the current culture, so 12345 reads "12.345" with Italian
            ' settings.
            lblConteggio.Text = String.Format("Record nel database: {0:N0}", Archivio.ContaRecord())
        Catch ex As Exception
            lblConteggio.Text = "Database non disponibile."
        End Try
    End Sub

    ' Prepara icona e menu dell'area di notifica, perche' anche a finestra chiusa resti
    ' nel vassoio l'accesso al programma e alla licenza.
    Private Sub PreparaVassoio()
        Try
            ' La finestra e il vassoio usano l'icona dell'eseguibile.
            Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
            iconaVassoio.Icon = Icon
        Catch
            ' Icona non disponibile: si tiene quella predefinita.
        End Try

        iconaVassoio.Visible = True

        ' Licenza... si inserisce prima del separatore che precede la voce «Esci».
        Dim mnuLicenza As New ToolStripMenuItem("Licenza...")
        AddHandler mnuLicenza.Click, AddressOf mnuLicenza_Click
        ' Items before the insert are Apri(0), sep1(1), Scansiona(2), Stato(3), Avvia(4),
        ' Arresta(5), sep2(6), Esci(7). IndexOf gives 7, so the item goes in at 6, ahead of sep2.
        ' If mnuEsci is missing, -1 - 1 = -2 is clamped to 0.
        menuVassoio.Items.Insert(Math.Max(0, menuVassoio.Items.IndexOf(mnuEsci) - 1), mnuLicenza)
    End Sub

    ' Ridotto a icona: il processo resta in vita ma l'applicazione scompare dalla barra.
    Private Sub NascondiNelVassoio()
        ShowInTaskbar = False
        Me.Hide()

        ' The reminder balloon is shown once per session.
        If Not _avvisoVassoioMostrato Then
            _avvisoVassoioMostrato = True
            iconaVassoio.ShowBalloonTip(5000, "FileIndexer",
                                        "L'applicazione resta in esecuzione qui. Doppio clic per riaprirla, " &
                                        "'Esci' dal menu per chiuderla.", ToolTipIcon.Info)
        End If
    End Sub

    ' Riapre la finestra e la riporta sulla barra delle applicazioni.
    Private Sub MostraDalVassoio()
        Me.Show()
        ShowInTaskbar = True
        ' A minimized window is restored to Normal, otherwise it would stay out of sight after
        ' Show.
        If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
        Activate()
    End Sub

    Private Sub iconaVassoio_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles iconaVassoio.MouseDoubleClick
        MostraDalVassoio()
    End Sub

    ' Ridurre a icona porta il programma nel vassoio.
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If WindowState = FormWindowState.Minimized Then NascondiNelVassoio()
    End Sub

    ' Stato del servizio aggiornato prima di mostrare il menu dell'icona, per sapere quali voci abilitare.
    Private Sub menuVassoio_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles menuVassoio.Opening

        Dim stato = LeggiStatoServizio()

        If stato Is Nothing Then
            mnuStatoServizio.Text = "Servizio: non installato"
            mnuAvviaServizio.Enabled = False
            mnuArrestaServizio.Enabled = False
        Else
            mnuStatoServizio.Text = "Servizio: " & DescriviStato(stato.Value)
            ' Start is offered only when the service is Stopped, and Stop only when it is Running;
            ' pending or paused states disable both.
            mnuAvviaServizio.Enabled = (stato.Value = ServiceControllerStatus.Stopped)
            mnuArrestaServizio.Enabled = (stato.Value = ServiceControllerStatus.Running)
        End If

        mnuScansionaOra.Enabled = Not _scansioneInCorso

    End Sub

    ' Nothing (Nullable) se il servizio non esiste o non e' possibile interrogarlo.
    Private Shared Function LeggiStatoServizio() As ServiceControllerStatus?
        Try
            ' Any exception while reading Status returns Nothing, so the menu then shows "non
            ' installato".
            Using sc As New ServiceController(NOME_SERVIZIO)
                Return sc.Status
            End Using
        Catch
            ' Servizio non installato: nella voce di menu se ne informa l'utente.
            Return Nothing
        End Try
    End Function

    Private Shared Function DescriviStato(stato As ServiceControllerStatus) As String
        Select Case stato
            Case ServiceControllerStatus.Running
                Return "in esecuzione"
            Case ServiceControllerStatus.Stopped
                Return "arrestato"
            Case ServiceControllerStatus.StartPending
                Return "in avvio"
            Case ServiceControllerStatus.StopPending
                Return "in arresto"
            Case ServiceControllerStatus.Paused
                Return "sospeso"
            Case Else
                Return stato.ToString()
        End Select
    End Function

    Private Sub mnuApri_Click(sender As Object, e As EventArgs) Handles mnuApri.Click
        MostraDalVassoio()
    End Sub

    Private Sub mnuScansionaOra_Click(sender As Object, e As EventArgs) Handles mnuScansionaOra.Click
        MostraDalVassoio()
        ' A scan already running is left alone; the window is only shown.
        If Not _scansioneInCorso Then btnScansiona.PerformClick()
    End Sub

    Private Sub mnuAvviaServizio_Click(sender As Object, e As EventArgs) Handles mnuAvviaServizio.Click
        ComandaServizio(avvia:=True)
    End Sub

    Private Sub mnuArrestaServizio_Click(sender As Object, e As EventArgs) Handles mnuArrestaServizio.Click
        ComandaServizio(avvia:=False)
    End Sub

    ' Avvia o arresta il servizio: richiede i privilegi di amministratore, se mancano
    ' l'operazione fallisce e lo si spiega all'utente.
    Private Sub ComandaServizio(avvia As Boolean)
        Try
            Using sc As New ServiceController(NOME_SERVIZIO)
                If avvia Then
                    sc.Start()
                    ' If the state is not reached within 20 seconds, WaitForStatus throws and the
                    ' Catch shows the message.
                    sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(20))
                Else
                    sc.Stop()
                    sc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(20))
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show("Non e' stato possibile " & If(avvia, "avviare", "arrestare") & " il servizio." &
                            vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf &
                            "Avviare e arrestare un servizio richiede i privilegi di amministratore: " &
                            "esegui FileIndexer come amministratore, oppure usa services.msc.",
                            "Servizio", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub mnuEsci_Click(sender As Object, e As EventArgs) Handles mnuEsci.Click
        _uscitaRichiesta = True
        Close()
    End Sub

    ' Legge l'elenco dal database e lo mostra nella CheckedListBox. La spunta riflette il
    ' campo «Attivo»: e' questo che la scansione consulta per sapere cosa indicizzare.
    Private Sub CaricaElencoPercorsi(Optional idDaSelezionare As Long = 0)

        Try
            _percorsi = Archivio.CaricaPathList()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Errore di lettura dell'elenco cartelle",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' The flag is set before the list is filled, so ticks applied by the reload are not
        ' written back to the database.
        _aggiornamentoElenco = True
        Try
            clbPercorsi.BeginUpdate()
            clbPercorsi.Items.Clear()
            For Each voce In _percorsi
                clbPercorsi.Items.Add(voce, voce.Attivo)
            Next
            clbPercorsi.EndUpdate()

            ' 0 means no selection, since the lookup matches only Ids greater than 0.
            If idDaSelezionare > 0 Then
                ' The position in _percorsi matches the position in clbPercorsi, because the items
                ' were added in the same order.
                For i As Integer = 0 To _percorsi.Count - 1
                    If _percorsi(i).Id = idDaSelezionare Then
                        clbPercorsi.SelectedIndex = i
                        Exit For
                    End If
                Next
            End If
        Finally
            ' Clearing the flag in Finally matters: if it stayed True after an exception, every
            ' later tick would be silently ignored.
            _aggiornamentoElenco = False
        End Try

        AggiornaStatoPulsantiPercorsi()

    End Sub

    ' Durante la scansione, o quando si scansionano tutte le unita' fisse, l'elenco non
    ' si modifica. «Modifica» e «Rimuovi» richiedono inoltre una voce selezionata.
    Private Sub AggiornaStatoPulsantiPercorsi()
        ' Path editing is allowed only when no scan is running and the single-drive list is in
        ' use.
        Dim attivi = Not _scansioneInCorso AndAlso Not chkTutteLeUnita.Checked
        clbPercorsi.Enabled = attivi
        btnAggiungiPath.Enabled = attivi
        btnModificaPath.Enabled = attivi AndAlso clbPercorsi.SelectedIndex >= 0
        btnRimuoviPath.Enabled = attivi AndAlso clbPercorsi.SelectedIndex >= 0
    End Sub

    ' Chiede una cartella partendo da percorsoIniziale; Nothing se l'utente annulla.
    Private Function ChiediCartella(percorsoIniziale As String) As String
        ' The dialog starts from the given folder only if it still exists.
        If Not String.IsNullOrEmpty(percorsoIniziale) AndAlso Directory.Exists(percorsoIniziale) Then
            fbdCartella.SelectedPath = percorsoIniziale
        End If
        If fbdCartella.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
        Return fbdCartella.SelectedPath
    End Function

    ' True se il percorso e' gia' presente nell'elenco, esclusa la voce con Id idDaEscludere.
    Private Function PercorsoGiaPresente(percorso As String, idDaEscludere As Long) As Boolean
        For Each voce In _percorsi
            ' Paths are compared ignoring case, so C:\Dati and c:\dati count as the same folder.
            If voce.Id <> idDaEscludere AndAlso String.Equals(voce.Percorso, percorso, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub btnAggiungiPath_Click(sender As Object, e As EventArgs) Handles btnAggiungiPath.Click
        Dim cartella = ChiediCartella(Nothing)
        If String.IsNullOrEmpty(cartella) Then Return
        ' 0 excludes no entry, because a folder not yet saved has no Id.
        If PercorsoGiaPresente(cartella, 0) Then
            MessageBox.Show("La cartella e' gia' presente nell'elenco.", "Elenco cartelle",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' A new folder is saved as active, and the reload selects it through the returned Id.
            Dim id = Archivio.InserisciPath(cartella, True)
            CaricaElencoPercorsi(id)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Errore di salvataggio", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnModificaPath_Click(sender As Object, e As EventArgs) Handles btnModificaPath.Click
        Dim i = clbPercorsi.SelectedIndex
        If i < 0 Then Return
        ' This depends on _percorsi and clbPercorsi sharing the same order.
        Dim voce = _percorsi(i)
        Dim nuovo = ChiediCartella(voce.Percorso)
        ' A path that differs only in letter case counts as unchanged.
        If String.IsNullOrEmpty(nuovo) OrElse String.Equals(nuovo, voce.Percorso, StringComparison.OrdinalIgnoreCase) Then Return
        If PercorsoGiaPresente(nuovo, voce.Id) Then
            MessageBox.Show("La cartella e' gia' presente nell'elenco.", "Elenco cartelle",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            Archivio.AggiornaPath(voce.Id, nuovo, voce.Attivo)
            CaricaElencoPercorsi(voce.Id)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Errore di salvataggio", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnRimuoviPath_Click(sender As Object, e As EventArgs) Handles btnRimuoviPath.Click
        Dim i = clbPercorsi.SelectedIndex
        If i < 0 Then Return
        Dim voce = _percorsi(i)
        If MessageBox.Show("Rimuovere dall'elenco la cartella seguente?" & vbCrLf & voce.Percorso,
                           "Conferma", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            Archivio.EliminaPath(voce.Id)
            ' The list is reloaded with no selection, since the removed entry no longer exists.
            CaricaElencoPercorsi()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Errore di eliminazione", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Ogni cambio di spunta viene salvato subito nel database.
    Private Sub clbPercorsi_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles clbPercorsi.ItemCheck
        If _aggiornamentoElenco Then Return
        ' Indexes outside _percorsi are ignored.
        If e.Index < 0 OrElse e.Index >= _percorsi.Count Then Return
        Dim voce = _percorsi(e.Index)
        ' NewValue is the state about to be applied, not the current one.
        Dim attivo = (e.NewValue = CheckState.Checked)
        Try
            Archivio.AggiornaPath(voce.Id, voce.Percorso, attivo)
            voce.Attivo = attivo
        Catch ex As Exception
            ' ItemCheck fires before the check changes. Restoring NewValue keeps the box unchanged
            ' when the save fails, and voce.Attivo is updated only after a successful save.
            e.NewValue = e.CurrentValue
            MessageBox.Show(ex.Message, "Errore di salvataggio", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub clbPercorsi_SelectedIndexChanged(sender As Object, e As EventArgs) Handles clbPercorsi.SelectedIndexChanged
        AggiornaStatoPulsantiPercorsi()
    End Sub

    Private Sub chkTutteLeUnita_CheckedChanged(sender As Object, e As EventArgs) Handles chkTutteLeUnita.CheckedChanged
        AggiornaStatoPulsantiPercorsi()
    End Sub

    ' Parametri della scansione passati al BackgroundWorker.
    Private Class ArgomentiScansione
        Public Radici As List(Of String)
        Public SvuotaPrima As Boolean
    End Class

    Private Sub btnScansiona_Click(sender As Object, e As EventArgs) Handles btnScansiona.Click

        ' A second click while the worker is busy does nothing.
        If bgwScansione.IsBusy Then Return

        Dim radici As New List(Of String)

        If chkTutteLeUnita.Checked Then

            ' Radici di tutte le unita' fisse pronte; quelle che non rispondono si saltano.
            For Each drive In DriveInfo.GetDrives()
                Try
                    ' A drive whose properties throw is skipped by the empty Catch.
                    If drive.IsReady AndAlso drive.DriveType = DriveType.Fixed Then
                        radici.Add(drive.RootDirectory.FullName)
                    End If
                Catch
                End Try
            Next
            If radici.Count = 0 Then
                MessageBox.Show("Nessuna unita' fissa disponibile.", "Scansione",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        Else
            Dim mancanti As New List(Of String)
            ' Le cartelle spuntate che esistono vengono scansionate; quelle inesistenti
            ' vengono segnalate prima di essere ignorate.
            For Each voce As VocePercorso In clbPercorsi.CheckedItems
                If Directory.Exists(voce.Percorso) Then
                    radici.Add(voce.Percorso)
                Else
                    mancanti.Add(voce.Percorso)
                End If
            Next
            If radici.Count = 0 Then
                MessageBox.Show("Seleziona almeno una cartella valida nell'elenco.", "Scansione",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                clbPercorsi.Focus()
                Return
            End If
            If mancanti.Count > 0 AndAlso
               MessageBox.Show("Le cartelle seguenti non esistono e verranno ignorate:" & vbCrLf &
                               String.Join(vbCrLf, mancanti.ToArray()) & vbCrLf & vbCrLf & "Continuare?",
                               "Scansione", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
                Return
            End If
        End If

        ' The confirmation is asked only when emptying was chosen.
        If chkSvuotaPrima.Checked AndAlso
           MessageBox.Show("Tutti i record esistenti verranno eliminati. Continuare?", "Conferma",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If


        ' The Checked value is copied here on the UI thread, so the worker never reads controls.
        Dim args As New ArgomentiScansione With {.Radici = radici, .SvuotaPrima = chkSvuotaPrima.Checked}

        ' A new token source is created for each scan; RunWorkerCompleted disposes it and sets the
        ' field back to Nothing.
        _governoScansione = New CancellationTokenSource()
        ImpostaInterfacciaScansione(True)
        lblStato.Text = "Scansione avviata..."
        bgwScansione.RunWorkerAsync(args)

    End Sub

    Private Sub btnAnnulla_Click(sender As Object, e As EventArgs) Handles btnAnnulla.Click
        ' Cancelling needs both a running worker and a token source.
        If bgwScansione.IsBusy AndAlso _governoScansione IsNot Nothing Then
            _governoScansione.Cancel()
            ' The button is disabled so cancel is not requested twice; the end of the scan leaves
            ' it disabled anyway.
            btnAnnulla.Enabled = False
            lblStato.Text = "Annullamento in corso..."
        End If
    End Sub

    ' Centralizza attivazione/disattivazione dei controlli durante la scansione.
    Private Sub ImpostaInterfacciaScansione(inCorso As Boolean)
        ' The flag is set before AggiornaStatoPulsantiPercorsi, because that method reads it to
        ' lock the list.
        _scansioneInCorso = inCorso
        btnScansiona.Enabled = Not inCorso
        btnAnnulla.Enabled = inCorso
        AggiornaStatoPulsantiPercorsi()
        chkTutteLeUnita.Enabled = Not inCorso
        chkSvuotaPrima.Enabled = Not inCorso
        ' Searching is disabled while the index is being rewritten.
        grpRicerca.Enabled = Not inCorso
        btnSalvaNote.Enabled = Not inCorso
        prgAvanzamento.Style = If(inCorso, ProgressBarStyle.Marquee, ProgressBarStyle.Continuous)
        ' The bar is reset only at the end, when it returns to continuous style.
        If Not inCorso Then prgAvanzamento.Value = 0
        Me.Cursor = If(inCorso, Cursors.AppStarting, Cursors.Default)
    End Sub

    Private Class RisultatoLavoro
        Public Esito As EsitoScansione
        Public Occupato As Boolean
    End Class

    Private Sub bgwScansione_DoWork(sender As Object, e As DoWorkEventArgs) Handles bgwScansione.DoWork

        Dim args = DirectCast(e.Argument, ArgomentiScansione)

        ' Un'altra scansione (ad esempio quella del servizio) potrebbe essere in corso:
        ' si attende al massimo 3 secondi, poi si rinuncia.
        Dim guardiano As Mutex = Nothing
        ' The wait lasts up to 3000 ms. When the lock is not obtained, the method returns before
        ' the Try, so RilasciaScansione only ever runs for a scan that got the lock.
        If Not Db.TentaAvviareScansione(3000, guardiano) Then
            e.Result = New RisultatoLavoro With {.Occupato = True}
            Return
        End If

        Try
            ' The percentage is always 0 because the bar runs in marquee style during the scan;
            ' only UserState carries data.
            Dim esito = ScansioneParallela.Esegui(args.Radici, args.SvuotaPrima, _governoScansione.Token,
                                                  Sub(avanzamento) bgwScansione.ReportProgress(0, avanzamento))
            e.Result = New RisultatoLavoro With {.Esito = esito}
        Finally
            ' Finally releases the lock even when the scan throws or is cancelled.
            Db.RilasciaScansione(guardiano)
        End Try

    End Sub

    Private Sub bgwScansione_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles bgwScansione.ProgressChanged
        Dim stato = TryCast(e.UserState, AvanzamentoScansione)
        If stato Is Nothing Then Return
        ' The scan reports two phases, listing files first and then reading documents, each with
        ' its own counters.
        If stato.FaseContenuti Then
            lblStato.Text = String.Format("Lettura documenti: {0:N0} di {1:N0}", stato.DocumentiEsaminati, stato.DocumentiDaEsaminare)
        Else
            lblStato.Text = String.Format("{0:N0} file - {1:N0} nuovi - {2:N0} cartelle",
                                          stato.FileTrovati, stato.FileInseriti, stato.CartelleEsaminate)
        End If
    End Sub

    Private Sub bgwScansione_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bgwScansione.RunWorkerCompleted

        ImpostaInterfacciaScansione(False)
        ' The token source is disposed only here, once the worker has finished with it.
        If _governoScansione IsNot Nothing Then
            _governoScansione.Dispose()
            _governoScansione = Nothing
        End If

        ' When DoWork threw, e.Result must not be read, because RunWorkerCompletedEventArgs
        ' rethrows on access. That is why the error is checked first and the method returns.
        If e.Error IsNot Nothing Then
            lblStato.Text = "Errore durante la scansione."
            MessageBox.Show(e.Error.Message, "Errore", MessageBoxButtons.OK, MessageBoxIcon.Error)
            AggiornaConteggioTotale()
            Return
        End If

        Dim lavoro = TryCast(e.Result, RisultatoLavoro)
        ' With no result object, the scan is reported as completed with no figures.
        If lavoro Is Nothing Then
            lblStato.Text = "Scansione completata."
        ElseIf lavoro.Occupato Then
            lblStato.Text = "Scansione gia' in corso."
            MessageBox.Show("Un'altra scansione e' gia' in corso, probabilmente quella del servizio." &
                            vbCrLf & "Riprova fra qualche istante.", "Scansione",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        ElseIf lavoro.Esito.Annullata Then
            lblStato.Text = String.Format("Annullata: {0:N0} file, {1:N0} nuovi.",
                                          lavoro.Esito.FileTrovati, lavoro.Esito.FileInseriti)
        Else
            Dim esito = lavoro.Esito
            lblStato.Text = String.Format("Completata in {0:0.0}s: {1:N0} file, {2:N0} nuovi, {3:N0} rimossi, {4:N0} documenti letti.",
                                          esito.Durata.TotalSeconds, esito.FileTrovati, esito.FileInseriti,
                                          esito.FileRimossi, esito.DocumentiIndicizzati)
            ' The balloon is used only when the window is hidden in the tray, where the label
            ' cannot be seen.
            If Not Me.Visible Then
                iconaVassoio.ShowBalloonTip(5000, "Scansione completata",
                                            String.Format("{0:N0} file indicizzati, {1:N0} nuovi.",
                                                          esito.FileTrovati, esito.FileInseriti),
                                            ToolTipIcon.Info)
            End If
        End If

        AggiornaConteggioTotale()

    End Sub

    ' Decodifica il campo selezionato per la ricerca a partire dai RadioButton.
    Private Function CampoSelezionato() As String
        ' The radio buttons are checked in order; "Tutti" is returned when none of the first three
        ' is checked.
        If rbNomeFile.Checked Then Return "NomeFile"
        If rbNote.Checked Then Return "Note"
        If rbContenuto.Checked Then Return "Contenuto"
        Return "Tutti"
    End Function

    ' Invoca l'avvio della ricerca permettendone l'attivazione solo con licenza valida
    Private Sub EseguiRicerca(testo As String)

        ' La ricerca e' il fulcro dell'applicazione: e' li' che la licenza
        ' viene rilevata assente o scaduta, e non solo all'avvio.
        If Not LicenzaAncoraValida() Then Return

        Try
            Me.Cursor = Cursors.WaitCursor
            _dt = Archivio.Cerca(testo, CampoSelezionato(), MAX_RIGHE_RISULTATO,
                                 txtCartellaRicerca.Text.Trim())

            ' I dati vengono caricati in blocco sospendendo il layout della griglia.
            dgvRisultati.SuspendLayout()
            dgvRisultati.DataSource = _dt
            dgvRisultati.ResumeLayout()

            Dim messaggio = String.Format("Risultati: {0:N0}", _dt.Rows.Count)
            If txtCartellaRicerca.Text.Trim().Length > 0 Then
                messaggio &= " in " & txtCartellaRicerca.Text.Trim() & " e sottocartelle"
            End If
            ' When the count reaches the cap, there may be more matches than those shown; for
            ' example, 5000 rows are listed even if 8000 match.
            If _dt.Rows.Count >= MAX_RIGHE_RISULTATO Then
                messaggio &= String.Format(" (visualizzati i primi {0:N0} - affina la ricerca)", MAX_RIGHE_RISULTATO)
            End If
            lblConteggio.Text = messaggio

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Errore di ricerca", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Me.Cursor = Cursors.Default
        End Try

    End Sub

    Private Sub btnCerca_Click(sender As Object, e As EventArgs) Handles btnCerca.Click
        EseguiRicerca(txtRicerca.Text)
    End Sub

    Private Sub btnMostraTutti_Click(sender As Object, e As EventArgs) Handles btnMostraTutti.Click
        txtRicerca.Clear()
        txtCartellaRicerca.Clear()
        EseguiRicerca("")
    End Sub

    Private Sub txtRicerca_KeyDown(sender As Object, e As KeyEventArgs) Handles txtRicerca.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' SuppressKeyPress stops Enter from reaching the text box as a keystroke.
            e.SuppressKeyPress = True
            EseguiRicerca(txtRicerca.Text)
        End If
    End Sub

    Private Sub txtCartellaRicerca_KeyDown(sender As Object, e As KeyEventArgs) Handles txtCartellaRicerca.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            ' Enter in the folder box runs the search with the text from the main search box.
            EseguiRicerca(txtRicerca.Text)
        End If
    End Sub

    Private Sub btnSfogliaCartellaRicerca_Click(sender As Object, e As EventArgs) Handles btnSfogliaCartellaRicerca.Click
        ' Se e' gia' indicata una cartella esistente, la finestra di scelta parte da li'.
        Dim corrente = txtCartellaRicerca.Text.Trim()
        If corrente.Length > 0 AndAlso Directory.Exists(corrente) Then
            fbdCartellaRicerca.SelectedPath = corrente
        End If
        If fbdCartellaRicerca.ShowDialog(Me) = DialogResult.OK Then
            txtCartellaRicerca.Text = fbdCartellaRicerca.SelectedPath
        End If
    End Sub

    ' Percorso del file nella riga corrente (terza colonna della griglia).
    Private Function PercorsoSelezionato() As String
        If dgvRisultati.CurrentRow Is Nothing Then Return Nothing
        Dim cella = dgvRisultati.CurrentRow.Cells(colPath.Index)
        If cella Is Nothing OrElse cella.Value Is Nothing Then Return Nothing
        Return Convert.ToString(cella.Value)
    End Function

    Private Sub btnApriFile_Click(sender As Object, e As EventArgs) Handles btnApriFile.Click
        ApriFileSelezionato()
    End Sub

    Private Sub dgvRisultati_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvRisultati.CellDoubleClick
        ' Il doppio clic sulle note e' riservato alla modifica, non deve scatenare l'apertura del file.
        If e.RowIndex >= 0 AndAlso e.ColumnIndex <> colNote.Index Then ApriFileSelezionato()
    End Sub

    ' Apre il file della riga corrente con il programma associato.
    Private Sub ApriFileSelezionato()
        Dim percorso = PercorsoSelezionato()
        If String.IsNullOrEmpty(percorso) Then Return

        ' A missing file is reported before Process.Start is tried.
        If Not File.Exists(percorso) Then
            MessageBox.Show("Il file non esiste piu' nel percorso indicato:" & vbCrLf & percorso,
                            "File non trovato", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            Process.Start(percorso)
        Catch ex As Exception
            MessageBox.Show("Impossibile aprire il file:" & vbCrLf & ex.Message,
                            "Errore", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnApriCartella_Click(sender As Object, e As EventArgs) Handles btnApriCartella.Click
        Dim percorso = PercorsoSelezionato()
        If String.IsNullOrEmpty(percorso) Then Return

        Try
            If File.Exists(percorso) Then
                ' Explorer evidenzia direttamente il file all'interno della cartella.
                Process.Start("explorer.exe", "/select,""" & percorso & """")
            Else
                ' When the file is gone, its folder is opened if it still exists.
                Dim cartella = Path.GetDirectoryName(percorso)
                If Directory.Exists(cartella) Then
                    Process.Start("explorer.exe", """" & cartella & """")
                Else
                    MessageBox.Show("Cartella non trovata.", "Errore",
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Errore", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Salva solo le righe effettivamente modificate.
    Private Sub btnSalvaNote_Click(sender As Object, e As EventArgs) Handles btnSalvaNote.Click
        If _dt Is Nothing Then Return

        ' EndEdit commits a cell still being edited into the DataTable, so its row is Modified
        ' before the loop checks it.
        dgvRisultati.EndEdit()

        Dim aggiornati As Integer = 0
        Try
            Me.Cursor = Cursors.WaitCursor
            For Each riga As DataRow In _dt.Rows
                If riga.RowState = DataRowState.Modified Then
                    Dim id = Convert.ToInt64(riga("ID"))
                    ' A DBNull note is passed as Nothing.
                    Dim nota = If(IsDBNull(riga("Note")), Nothing, Convert.ToString(riga("Note")))
                    Archivio.AggiornaNota(id, nota)
                    aggiornati += 1
                End If
            Next
            ' AcceptChanges runs only after every save has succeeded. If one fails midway, all
            ' rows stay Modified, and the next click saves them again, including those already
            ' written.
            _dt.AcceptChanges()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Errore di salvataggio", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' On error the label keeps its previous text.
            Return
        Finally
            Me.Cursor = Cursors.Default
        End Try

        lblConteggio.Text = String.Format("Note salvate: {0:N0}", aggiornati)
    End Sub

    ' La chiusura della finestra da parte dell'utente riduce nel vassoio; l'uscita vera
    ' chiede conferma se una scansione e' in corso e in tal caso la annulla.
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Close() called from code also arrives here as UserClosing, so only _uscitaRichiesta
        ' tells a real exit from the X button. Other reasons, such as a Windows shutdown, always
        ' close.
        If e.CloseReason = CloseReason.UserClosing AndAlso Not _uscitaRichiesta Then
            ' Il pulsante X non chiude: il programma resta nel vassoio.
            e.Cancel = True
            NascondiNelVassoio()
            Return
        End If

        If bgwScansione.IsBusy Then
            If MessageBox.Show("Scansione in corso. Uscire comunque?", "Conferma",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                e.Cancel = True
                ' The flag is cleared when the user stays, so a later X reduces to the tray again
                ' instead of quitting.
                _uscitaRichiesta = False
                Return
            End If
            ' The scan is asked to stop, and closing goes on without waiting for it.
            If _governoScansione IsNot Nothing Then _governoScansione.Cancel()
        End If

        ' The icon is hidden so it does not linger in the tray after the process ends.
        iconaVassoio.Visible = False
    End Sub

End Class
