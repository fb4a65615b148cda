Imports System.Reflection
Imports System.Threading

''' <summary>
''' I lavori della finestra, con la vera Form1 sotto Xvfb e il sostituto del
''' servizio licenze in ascolto (SOLLAZO_LICENZE_URL).
''' </summary>
<TestFixture, Apartment(ApartmentState.STA), NonParallelizable>
Public Class ProveFinestra

    ''' <summary>
    ''' Holds the form opened by Apri so that Chiudi can shut it down after each test, including one
    ''' that fails partway through.
    ''' </summary>
    Private _finestra As Form1

    ''' <summary>
    ''' Shows a real Form1 and waits until it is visible and its caption begins with "FileIndexer".
    ''' The tests that assert on the caption therefore read it only after startup has set it.
    ''' </summary>
    Private Function Apri() As Form1
        _finestra = New Form1()
        _finestra.Show()
        Attendi(Function() _finestra.Visible AndAlso _finestra.Text.StartsWith("FileIndexer"))
        Return _finestra
    End Function

    ''' <summary>
    ''' Every test starts from an emptied database, so record counts such as "Record nel database:
    ''' 0" do not depend on earlier tests.
    ''' </summary>
    <SetUp>
    Public Sub Prepara()
        DatabasePulito()
    End Sub

    ''' <summary>
    ''' Uses the Esci menu item rather than Close because Close only hides the form to the tray, as
    ''' VassoioNascondeRiapreEdEsce shows. The explicit Dispose then releases the window.
    ''' </summary>
    <TearDown>
    Public Sub Chiudi()
        ' The tray test already ends with Esci, so the form may already be disposed here; the
        ' check avoids a second exit.
        If _finestra IsNot Nothing AndAlso Not _finestra.IsDisposed Then
            _finestra.mnuEsci.PerformClick()
            _finestra.Dispose()
        End If
        _finestra = Nothing
    End Sub

    ''' <summary>
    ''' Starts a scan and answers its dialogs with the given handlers, in the order the dialogs
    ''' appear. It returns only when the scan is fully finished.
    ''' </summary>
    Private Sub Scansiona(f As Form1, ParamArray gestori As Action(Of Form)())
        ConDialoghi(Sub()
                        f.btnScansiona.PerformClick()
                        ' Waiting on both conditions means the completion work that re-enables the
                        ' button has also run, not just the background thread. Without it,
                        ' assertions could read the status label before the final summary is
                        ' written.
                        Attendi(Function() Not f.bgwScansione.IsBusy AndAlso f.btnScansiona.Enabled)
                    End Sub, gestori)
    End Sub

    <Test>
    Public Sub AvvioMostraStatoDellaProvaEConteggio()
        Dim f = Apri()
        ' A fresh trial reported by the substitute licence service gives 30 days. The same text
        ' must also reach the log file checked below.
        Assert.That(f.Text, [Is].EqualTo("FileIndexer - versione dimostrativa, 30 giorni rimanenti"))
        Assert.That(f.lblConteggio.Text, [Is].EqualTo("Record nel database: 0"))
        Assert.That(File.Exists(Db.PercorsoDb), [Is].True)
        ' The database file is created at startup inside the application folder, not in the
        ' working directory.
        Assert.That(Path.GetDirectoryName(Db.PercorsoDb), [Is].EqualTo(Db.CartellaApplicazione()))
        Assert.That(File.ReadAllText(Registro.Percorso), Does.Contain("servizio licenze: versione dimostrativa, 30 giorni rimanenti"))
    End Sub

    <Test>
    Public Sub ElencoCartelle_AggiungiRifiutaDoppioneModificaSpuntaRimuovi()
        Dim prima = NuovaCartella("elenco")
        Dim seconda = NuovaCartella("elenco")
        Dim f = Apri()

        f.fbdCartella.SelectedPath = prima
        ' The handler answers the folder browser with OK, and the new folder is listed checked by
        ' default.
        ConDialoghi(Sub() f.btnAggiungiPath.PerformClick(), Rispondi(DialogResult.OK))
        Assert.That(f.clbPercorsi.Items.Cast(Of Object).Select(Function(o) o.ToString()), [Is].EqualTo({prima}))
        Assert.That(f.clbPercorsi.GetItemChecked(0), [Is].True)

        f.fbdCartella.SelectedPath = prima
        ' Adding the same folder again raises two dialogs: the browser and then the duplicate
        ' warning. The warning text is read from the second entry, and the list still holds one
        ' item.
        Dim visti = ConDialoghi(Sub() f.btnAggiungiPath.PerformClick(), Rispondi(DialogResult.OK), Rispondi(DialogResult.OK))
        Assert.That(visti(1), Does.Contain("gia' presente"))
        Assert.That(f.clbPercorsi.Items.Count, [Is].EqualTo(1))

        f.clbPercorsi.SelectedIndex = 0
        ' The handler picks the second folder inside the open browser before closing it with OK.
        ' This stands in for a user choosing a folder.
        ConDialoghi(Sub() f.btnModificaPath.PerformClick(),
                    Sub(d)
                        f.fbdCartella.SelectedPath = seconda
                        d.DialogResult = DialogResult.OK
                    End Sub)
        Assert.That(Archivio.CaricaPathList().Single().Percorso, [Is].EqualTo(seconda))

        ' Unchecking the item is persisted at once with no save step. The stored row turns
        ' inactive and no active paths remain.
        f.clbPercorsi.SetItemChecked(0, False)
        Assert.That(Archivio.CaricaPathList().Single().Attivo, [Is].False)
        Assert.That(Archivio.CaricaPercorsiAttivi(), [Is].Empty)

        f.clbPercorsi.SelectedIndex = 0
        ' Removal asks for confirmation; answering Yes deletes the row from both the database and
        ' the list.
        ConDialoghi(Sub() f.btnRimuoviPath.PerformClick(), Rispondi(DialogResult.Yes))
        Assert.That(Archivio.CaricaPathList(), [Is].Empty)
        Assert.That(f.clbPercorsi.Items.Count, [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub ScansioneIndicizzaRimuoveSvuotaEAnnulla()
        Dim radice = NuovaCartella("scansione")
        Directory.CreateDirectory(Path.Combine(radice, "sotto"))
        File.WriteAllText(Path.Combine(radice, "uno.txt"), "1")
        File.WriteAllText(Path.Combine(radice, "sotto", "due.log"), "2")
        ScriviOpenXml(Path.Combine(radice, "sotto", "relazione.docx"), "bilancio trimestrale")
        ' The root is registered as active together with a "manca" subfolder that is never
        ' created, so every scan of this test first asks about the missing folder.
        Archivio.InserisciPath(radice, True)
        Archivio.InserisciPath(Path.Combine(radice, "manca"), True)
        Dim f = Apri()
        Dim fasi As New List(Of String)
        ' Records the status label at each progress report, so intermediate phases can be asserted
        ' after the scan ends.
        AddHandler f.bgwScansione.ProgressChanged, Sub() fasi.Add(f.lblStato.Text)

        ' la cartella mancante si nomina e si salta dopo la conferma
        Scansiona(f, Sub(d)
                         StringAssert.Contains("manca", TestoDialogo(d))
                         d.DialogResult = DialogResult.Yes
                     End Sub)
        ' Three files are found: uno.txt, due.log and relazione.docx. Both .txt and .docx are
        ' candidates, hence "Lettura documenti: 2 di 2", but only the docx yields keywords, giving
        ' "1 documenti letti".
        Assert.That(f.lblStato.Text, Does.Contain(": 3 file, 3 nuovi, 0 rimossi, 1 documenti letti."))
        Assert.That(fasi, Does.Contain("3 file - 3 nuovi - 2 cartelle").And.Contain("Lettura documenti: 2 di 2"))
        Assert.That(f.lblConteggio.Text, [Is].EqualTo("Record nel database: 3"))
        Dim riga = Archivio.Cerca("bilancio", "Contenuto", 10).Rows.Cast(Of DataRow).Single()
        Assert.That(riga("NomeFile"), [Is].EqualTo("relazione.docx"))
        ' The modification date is stored as text in the form yyyy-MM-dd HH:mm:ss.
        Assert.That(riga("DataModifica").ToString(), Does.Match("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$"))

        File.Delete(Path.Combine(radice, "uno.txt"))
        ' After uno.txt is deleted, the rescan finds 2 files and no new ones, and drops the stale
        ' row: "1 rimossi". Yes again answers the missing-folder prompt.
        Scansiona(f, Rispondi(DialogResult.Yes))
        Assert.That(f.lblStato.Text, Does.Contain(": 2 file, 0 nuovi, 1 rimossi"))

        ' svuota prima, dopo la conferma: tutti i file tornano nuovi
        f.chkSvuotaPrima.Checked = True
        Dim visti As New List(Of String)
        ' The first handler answers the missing-folder prompt; the second captures the emptying
        ' confirmation. Because the database is emptied first, both remaining files count as new.
        Scansiona(f, Rispondi(DialogResult.Yes), Sub(d)
                                                      visti.Add(TestoDialogo(d))
                                                      d.DialogResult = DialogResult.Yes
                                                  End Sub)
        Assert.That(visti.Single(), Does.Contain("verranno eliminati"))
        Assert.That(f.lblStato.Text, Does.Contain(": 2 file, 2 nuovi"))
        f.chkSvuotaPrima.Checked = False

        ' Annulla subito dopo l'avvio
        ConDialoghi(Sub()
                        f.btnScansiona.PerformClick()
                        f.btnAnnulla.PerformClick()
                        Attendi(Function() Not f.bgwScansione.IsBusy AndAlso f.btnScansiona.Enabled)
                    End Sub, Rispondi(DialogResult.Yes))
        Assert.That(f.lblStato.Text, Does.StartWith("Annullata:"))

        ' nessuna cartella valida: un avviso, nessuna scansione
        For indice As Integer = 0 To f.clbPercorsi.Items.Count - 1
            f.clbPercorsi.SetItemChecked(indice, f.clbPercorsi.Items(indice).ToString().EndsWith("manca"))
        Next
        Dim avvisi = ConDialoghi(Sub() f.btnScansiona.PerformClick(), Rispondi(DialogResult.OK))
        Assert.That(avvisi.Single(), Does.Contain("almeno una cartella valida"))
    End Sub

    ''' <summary>
    ''' Selects the field radio button, fills the text and folder filter, and runs the search. It
    ''' returns the table bound to the results grid.
    ''' </summary>
    Private Function Cerca(f As Form1, testo As String, campo As RadioButton, Optional cartella As String = "") As DataTable
        campo.Checked = True
        f.txtRicerca.Text = testo
        f.txtCartellaRicerca.Text = cartella
        f.btnCerca.PerformClick()
        Return DirectCast(f.dgvRisultati.DataSource, DataTable)
    End Function

    ''' <summary>
    ''' Records paths through Archivio without creating files, so paths such as C:\Docs\a.txt need
    ''' not exist.
    ''' </summary>
    Private Shared Sub Inserisci(ParamArray percorsi As String())
        For Each voce In percorsi
            Archivio.InserisciFile(voce)
        Next
    End Sub

    <Test>
    Public Sub RicercaPerCampoConAsteriscoCartellaEInvio()
        Dim docs = NuovaCartella("docs")
        Dim sotto = Directory.CreateDirectory(Path.Combine(docs, "sub")).FullName
        Dim altro = Path.Combine(NuovaCartella("altro"), "lettera2.doc")
        ' Two files sit under docs, one of them in the "sub" subfolder; lettera2.doc lies outside
        ' it and is the only one given content.
        Inserisci(Path.Combine(docs, "lettera.doc"), Path.Combine(sotto, "listino.xls"), altro)
        Archivio.AggiornaContenuto(altro, "preventivo")
        Dim f = Apri()

        ' The asterisk is a wildcard: "let*doc" matches lettera.doc and lettera2.doc, giving 2.
        Assert.That(Cerca(f, "let*doc", f.rbNomeFile).Rows.Count, [Is].EqualTo(2))
        Assert.That(f.lblConteggio.Text, [Is].EqualTo("Risultati: 2"))
        ' Restricted to docs, "l" matches lettera.doc and listino.xls, but not lettera2.doc
        ' elsewhere. The label names the folder.
        Assert.That(Cerca(f, "l", f.rbNomeFile, docs).Rows.Count, [Is].EqualTo(2))
        Assert.That(f.lblConteggio.Text, [Is].EqualTo("Risultati: 2 in " & docs & " e sottocartelle"))
        ' la sottocartella scelta con "..."
        f.txtCartellaRicerca.Text = ""
        ' The "..." button fills the folder filter from the browser, so only listino.xls in sub
        ' matches the empty text.
        ConDialoghi(Sub() f.btnSfogliaCartellaRicerca.PerformClick(),
                    Sub(d)
                        f.fbdCartellaRicerca.SelectedPath = sotto
                        d.DialogResult = DialogResult.OK
                    End Sub)
        f.btnCerca.PerformClick()
        Assert.That(f.lblConteggio.Text, [Is].EqualTo("Risultati: 1 in " & sotto & " e sottocartelle"))
        ' "preventivo" exists only as content of lettera2.doc: content search finds it, name
        ' search does not, and the all-fields search does.
        Assert.That(Cerca(f, "preventivo", f.rbContenuto).Rows(0)("Path"), [Is].EqualTo(altro))
        Assert.That(Cerca(f, "preventivo", f.rbNomeFile).Rows.Count, [Is].EqualTo(0))
        Assert.That(Cerca(f, "preventivo", f.rbTutti).Rows.Count, [Is].EqualTo(1))

        ' Invio nella casella del testo avvia la ricerca
        f.rbNomeFile.Checked = True
        f.txtRicerca.Text = "listino"
        f.txtCartellaRicerca.Text = ""
        ' OnKeyDown is protected, so it is invoked through reflection to simulate Enter in the
        ' search box, which must run the search.
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(f.txtRicerca, {New KeyEventArgs(Keys.Enter)})
        Assert.That(f.lblConteggio.Text, [Is].EqualTo("Risultati: 1"))
    End Sub

    <Test>
    Public Sub RicercaOltreIlLimiteAvvisa()
        ' One transaction wraps the 5001 inserts, so they are committed together.
        Using cn = Db.Apri(), transazione = cn.BeginTransaction(), cmd = cn.CreateCommand()
            cmd.CommandText = "INSERT INTO FilePosition (NomeFile, Path) VALUES (@n, @p)"
            Dim n = cmd.Parameters.Add("@n", DbType.String)
            Dim p = cmd.Parameters.Add("@p", DbType.String)
            For indice As Integer = 1 To 5001
                n.Value = "f" & indice & ".txt"
                p.Value = "C:\Molti\f" & indice & ".txt"
                cmd.ExecuteNonQuery()
            Next
            transazione.Commit()
        End Using
        Dim f = Apri()
        ' Empty text matches every row, but the grid is capped at 5000 of the 5001 rows and the
        ' label warns that only the first ones are shown.
        Assert.That(Cerca(f, "", f.rbNomeFile).Rows.Count, [Is].EqualTo(5000))
        Assert.That(f.lblConteggio.Text, Does.Contain("(visualizzati i primi"))
    End Sub

    <Test>
    Public Sub SalvaNoteSalvaLeRigheModificate()
        Inserisci("C:\Docs\a.txt", "C:\Docs\b.txt")
        Dim f = Apri()
        Dim tabella = Cerca(f, "", f.rbNomeFile)
        ' Edits the note cell of the second row, which the final assertion expects to be b.txt.
        ' Only that edited row is saved.
        f.dgvRisultati.CurrentCell = f.dgvRisultati.Rows(1).Cells(f.colNote.Index)
        f.dgvRisultati.BeginEdit(True)
        f.dgvRisultati.EditingControl.Text = "da rivedere"
        f.btnSalvaNote.PerformClick()
        Assert.That(f.lblConteggio.Text, [Is].EqualTo("Note salvate: 1"))
        Assert.That(Archivio.Cerca("rivedere", "Note", 10).Rows(0)("Path"), [Is].EqualTo("C:\Docs\b.txt"))
    End Sub

    <Test>
    Public Sub ApriCartellaContenitoreEFileScomparso()
        Dim cartella = NuovaCartella("apri")
        Dim presente = Path.Combine(cartella, "presente.txt")
        File.WriteAllText(presente, "x")
        Inserisci(presente, Path.Combine(cartella, "sparito.txt"))
        ' The test command sets this variable to the file written by the explorer.exe substitute.
        ' Deleting the file first means its reappearance proves a fresh launch.
        Dim registro = Environment.GetEnvironmentVariable("FILEINDEXER_EXPLORER_REGISTRO")
        Assert.That(registro, [Is].Not.Empty, "il comando di prova imposta il registro del sostituto di explorer.exe")
        File.Delete(registro)
        Dim f = Apri()
        Cerca(f, "", f.rbNomeFile)

        f.dgvRisultati.CurrentCell = f.dgvRisultati.Rows(0).Cells(1)
        f.btnApriCartella.PerformClick()
        Attendi(Function() File.Exists(registro))
        ' The containing folder is opened with the file preselected through the "/select,"
        ' argument.
        Assert.That(File.ReadAllText(registro), Does.Contain("/select," & presente))

        f.dgvRisultati.CurrentCell = f.dgvRisultati.Rows(1).Cells(1)
        ' The second row points to sparito.txt, which was never written, so opening it yields a
        ' single "File non trovato" message.
        Dim visti = ConDialoghi(Sub() f.btnApriFile.PerformClick(), Rispondi(DialogResult.OK))
        Assert.That(visti.Single(), Does.StartWith("File non trovato"))
    End Sub

    <Test>
    Public Sub VassoioNascondeRiapreEdEsce()
        Archivio.InserisciPath(NuovaCartella("vassoio"), True)
        Dim f = Apri()
        ' la X riduce nel vassoio
        f.Close()
        Attendi(Function() Not f.Visible)
        Assert.That(f.ShowInTaskbar, [Is].False)
        Assert.That(f.IsDisposed, [Is].False)

        ' Separators have empty text and are filtered out, leaving only the named menu items in
        ' order.
        Dim voci = f.menuVassoio.Items.Cast(Of ToolStripItem).Select(Function(v) v.Text).Where(Function(t) t <> "").ToList()
        Assert.That(voci, [Is].EqualTo({"Apri FileIndexer", "Avvia scansione ora", "Servizio: ...", "Avvia servizio", "Arresta servizio", "Licenza...", "Esci"}))
        ' Raises the menu's Opening logic through reflection, without showing the menu, so the
        ' service items refresh. With no service installed, Avvia is disabled.
        GetType(ToolStripDropDown).GetMethod("OnOpening", BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(f.menuVassoio, {New ComponentModel.CancelEventArgs()})
        Assert.That(f.mnuStatoServizio.Text, [Is].EqualTo("Servizio: non installato"))
        Assert.That(f.mnuAvviaServizio.Enabled, [Is].False)

        f.mnuApri.PerformClick()
        Attendi(Function() f.Visible)
        Assert.That(f.ShowInTaskbar, [Is].True)
        ' la finestra ricreata non ripete il Load: una sola voce Licenza...
        Dim fine = Date.UtcNow.AddSeconds(1)
        Attendi(Function() Date.UtcNow > fine)
        Assert.That(f.menuVassoio.Items.Cast(Of ToolStripItem).Count(Function(v) v.Text = "Licenza..."), [Is].EqualTo(1))

        ' mentre una scansione attende il blocco tenuto da un'altra, Esci chiede conferma
        Dim blocco As Mutex = Nothing
        ' Holds the scan lock from the test. The scan started from the tray therefore finds
        ' another scan running.
        Assert.That(Db.TentaAvviareScansione(0, blocco), [Is].True)
        Try
            ' Esci during the scan asks for confirmation, and No keeps the form. The scan then
            ' reports the other scan, answered with OK, and the wait ends once the worker has
            ' stopped.
            Dim visti = ConDialoghi(Sub()
                                        f.mnuScansionaOra.PerformClick()
                                        f.mnuEsci.PerformClick()
                                        Attendi(Function() Not f.bgwScansione.IsBusy)
                                    End Sub, Rispondi(DialogResult.No), Rispondi(DialogResult.OK))
            Assert.That(visti(0), Does.Contain("Scansione in corso. Uscire comunque?"))
            Assert.That(visti(1), Does.Contain("Un'altra scansione e' gia' in corso"))
            Assert.That(f.IsDisposed, [Is].False)
        Finally
            ' Released in Finally so that a failed assertion does not leave the lock held for
            ' later tests.
            Db.RilasciaScansione(blocco)
        End Try

        ' Esci chiude davvero
        f.mnuEsci.PerformClick()
        ' The real exit either disposes the form or at least hides the tray icon.
        Attendi(Function() f.IsDisposed OrElse Not f.iconaVassoio.Visible)
    End Sub

    <Test>
    Public Sub AttivazioneCodiceVuotoNonInviaCodiceRifiutatoMostraIlServizio()
        Dim f = Apri()
        Dim errori As New List(Of String)
        ConDialoghi(Sub() f.btnLicenza.PerformClick(),
                    Sub(d)
                        ' The dialog is searched by control type: its only TextBox holds the code,
                        ' and its last Label shows errors.
                        Dim codice = Aiuti.Controlli(d).OfType(Of TextBox)().Single()
                        Dim errore = Aiuti.Controlli(d).OfType(Of Label)().Last()
                        Dim attiva = Pulsante(d, "Attiva")
                        codice.Text = "  "
                        ' A blank code leaves the error label empty, which the assertion below
                        ' requires.
                        attiva.PerformClick()
                        errori.Add(errore.Text)
                        codice.Text = "ABCD-EFGH-JKLM"
                        attiva.PerformClick()
                        ' Attiva is disabled while the request is in flight, so the wait covers
                        ' both the reply text and the button coming back.
                        Attendi(Function() errore.Text <> "" AndAlso attiva.Enabled)
                        errori.Add(errore.Text)
                        d.DialogResult = DialogResult.Cancel
                    End Sub)
        Assert.That(errori(0), [Is].Empty)
        Assert.That(errori(1), Does.Contain("Servizio licenze di prova"))
        ' The substitute service refuses activation, so the licence stays in trial and the caption
        ' is unchanged.
        Assert.That(Licenza.Stato, [Is].EqualTo(StatoLicenza.Prova))
        Assert.That(f.Text, [Is].EqualTo("FileIndexer - versione dimostrativa, 30 giorni rimanenti"))
    End Sub

    <Test>
    Public Sub RegistrazioneControllaICampiEMostraLaRisposta()
        Dim f = Apri()
        Dim esiti As New List(Of String)
        ConDialoghi(Sub() f.btnLicenza.PerformClick(),
                    Sub(attivazione)
                        ' BeginInvoke defers the click until the activation dialog's own message
                        ' loop runs. This opens the registration dialog and then cancels
                        ' activation, so the second handler below answers the registration dialog.
                        attivazione.BeginInvoke(Sub()
                                                    Pulsante(attivazione, "Non hai il codice? Registrati...").PerformClick()
                                                    attivazione.DialogResult = DialogResult.Cancel
                                                End Sub)
                    End Sub,
                    Sub(d)
                        Dim caselle = Aiuti.Controlli(d).OfType(Of TextBox)().ToList()
                        Dim spunte = Aiuti.Controlli(d).OfType(Of CheckBox)().ToList()
                        Dim esito = Aiuti.Controlli(d).OfType(Of Label)().Last()
                        Dim registra = Pulsante(d, "Registrati")
                        ' The textboxes are filled as name, surname, email and company; the
                        ' surname is left empty for the first check.
                        caselle(0).Text = "Mario"
                        caselle(2).Text = "mario@example.com"
                        registra.PerformClick()
                        esiti.Add(esito.Text)
                        caselle(1).Text = "Rossi"
                        caselle(2).Text = "mario-at-example"
                        registra.PerformClick()
                        esiti.Add(esito.Text)
                        caselle(2).Text = "mario@example.com"
                        caselle(3).Text = "Rossi srl"
                        ' Only the first box is ticked, so the privacy error must still appear;
                        ' both boxes are required before the request is sent.
                        spunte(0).Checked = True
                        registra.PerformClick()
                        esiti.Add(esito.Text)
                        spunte(1).Checked = True
                        registra.PerformClick()
                        ' Registrati stays disabled while waiting for the service, and the
                        ' substitute's refusal is the last outcome.
                        Attendi(Function() esito.Text <> "" AndAlso registra.Enabled)
                        esiti.Add(esito.Text)
                        d.DialogResult = DialogResult.Cancel
                    End Sub)
        Assert.That(esiti, [Is].EqualTo({"Inserisci il cognome.", "Inserisci un indirizzo email valido.",
                                         "Per registrarti devi accettare l'informativa sulla privacy e il trattamento dei dati.",
                                         "Servizio licenze di prova: nessuna licenza viene rilasciata, nessuna registrazione viene accettata."}))
    End Sub

    <Test>
    Public Sub ControlloProva_VerificaRiuscitaFermaIControlli_FallitaRiprova()
        ' Controlla is private and is called directly, with a sender and EventArgs like a timer
        ' tick.
        Dim controlla = GetType(ControlloProva).GetMethod("Controlla", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim raggiunto = False
        Dim verificato As EsitoServizio = Nothing
        Dim chiuso = False
        ' The service result reads the captured raggiunto variable, so changing it later alters
        ' the next check.
        Using controllo As New ControlloProva("FileIndexer", Function() New EsitoServizio With {.Raggiunto = raggiunto},
                                              Sub(esito) verificato = esito, Sub() chiuso = True)
            controllo.Avvia()
            ' servizio non raggiunto entro il tempo tollerato: si riprova al prossimo giro
            controlla.Invoke(controllo, {Nothing, EventArgs.Empty})
            ' The sleep and DoEvents give any posted completion a chance to run before asserting
            ' that nothing was reported.
            Thread.Sleep(300)
            Application.DoEvents()
            Assert.That(controllo.InCorso, [Is].True)
            Assert.That(verificato, [Is].Null)

            raggiunto = True
            controlla.Invoke(controllo, {Nothing, EventArgs.Empty})
            ' Once the service is reached, the verify callback receives the outcome and checking
            ' stops. The close callback is not triggered.
            Attendi(Function() verificato IsNot Nothing)
            Assert.That(controllo.InCorso, [Is].False)
            Assert.That(chiuso, [Is].False)
        End Using
    End Sub

End Class
