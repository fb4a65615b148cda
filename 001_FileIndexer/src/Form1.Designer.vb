<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Sovrascrive la distruzione dell'istanza per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.grpScansione = New System.Windows.Forms.GroupBox()
        Me.lblCartelle = New System.Windows.Forms.Label()
        Me.clbPercorsi = New System.Windows.Forms.CheckedListBox()
        Me.btnAggiungiPath = New System.Windows.Forms.Button()
        Me.btnModificaPath = New System.Windows.Forms.Button()
        Me.btnRimuoviPath = New System.Windows.Forms.Button()
        Me.chkTutteLeUnita = New System.Windows.Forms.CheckBox()
        Me.chkSvuotaPrima = New System.Windows.Forms.CheckBox()
        Me.btnScansiona = New System.Windows.Forms.Button()
        Me.btnAnnulla = New System.Windows.Forms.Button()
        Me.prgAvanzamento = New System.Windows.Forms.ProgressBar()
        Me.lblStato = New System.Windows.Forms.Label()
        Me.grpRicerca = New System.Windows.Forms.GroupBox()
        Me.lblCerca = New System.Windows.Forms.Label()
        Me.txtRicerca = New System.Windows.Forms.TextBox()
        Me.rbNomeFile = New System.Windows.Forms.RadioButton()
        Me.rbNote = New System.Windows.Forms.RadioButton()
        Me.rbContenuto = New System.Windows.Forms.RadioButton()
        Me.rbTutti = New System.Windows.Forms.RadioButton()
        Me.lblCartellaRicerca = New System.Windows.Forms.Label()
        Me.txtCartellaRicerca = New System.Windows.Forms.TextBox()
        Me.btnSfogliaCartellaRicerca = New System.Windows.Forms.Button()
        Me.btnCerca = New System.Windows.Forms.Button()
        Me.btnMostraTutti = New System.Windows.Forms.Button()
        Me.dgvRisultati = New System.Windows.Forms.DataGridView()
        Me.colId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNomeFile = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPath = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNote = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colContenuto = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDataCreazione = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colDataModifica = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnApriFile = New System.Windows.Forms.Button()
        Me.btnApriCartella = New System.Windows.Forms.Button()
        Me.btnSalvaNote = New System.Windows.Forms.Button()
        Me.btnLicenza = New System.Windows.Forms.Button()
        Me.lblConteggio = New System.Windows.Forms.Label()
        Me.bgwScansione = New System.ComponentModel.BackgroundWorker()
        Me.fbdCartella = New System.Windows.Forms.FolderBrowserDialog()
        Me.fbdCartellaRicerca = New System.Windows.Forms.FolderBrowserDialog()
        Me.menuVassoio = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuApri = New System.Windows.Forms.ToolStripMenuItem()
        Me.sepVassoio1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuScansionaOra = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStatoServizio = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAvviaServizio = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArrestaServizio = New System.Windows.Forms.ToolStripMenuItem()
        Me.sepVassoio2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEsci = New System.Windows.Forms.ToolStripMenuItem()
        Me.iconaVassoio = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.grpScansione.SuspendLayout()
        Me.grpRicerca.SuspendLayout()
        CType(Me.dgvRisultati, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.menuVassoio.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpScansione
        '
        Me.grpScansione.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.grpScansione.Controls.Add(Me.lblCartelle)
        Me.grpScansione.Controls.Add(Me.clbPercorsi)
        Me.grpScansione.Controls.Add(Me.btnAggiungiPath)
        Me.grpScansione.Controls.Add(Me.btnModificaPath)
        Me.grpScansione.Controls.Add(Me.btnRimuoviPath)
        Me.grpScansione.Controls.Add(Me.chkTutteLeUnita)
        Me.grpScansione.Controls.Add(Me.chkSvuotaPrima)
        Me.grpScansione.Controls.Add(Me.btnScansiona)
        Me.grpScansione.Controls.Add(Me.btnAnnulla)
        Me.grpScansione.Controls.Add(Me.prgAvanzamento)
        Me.grpScansione.Controls.Add(Me.lblStato)
        Me.grpScansione.Location = New System.Drawing.Point(18, 18)
        Me.grpScansione.Margin = New System.Windows.Forms.Padding(4)
        Me.grpScansione.Name = "grpScansione"
        Me.grpScansione.Padding = New System.Windows.Forms.Padding(4)
        Me.grpScansione.Size = New System.Drawing.Size(1500, 375)
        Me.grpScansione.TabIndex = 0
        Me.grpScansione.TabStop = False
        Me.grpScansione.Text = "1. Scansione del disco"
        '
        'lblCartelle
        '
        Me.lblCartelle.AutoSize = True
        Me.lblCartelle.Location = New System.Drawing.Point(21, 39)
        Me.lblCartelle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCartelle.Name = "lblCartelle"
        Me.lblCartelle.Size = New System.Drawing.Size(418, 25)
        Me.lblCartelle.TabIndex = 0
        Me.lblCartelle.Text = "Cartelle da scansionare (spunta quelle da includere):"
        '
        'clbPercorsi
        '
        Me.clbPercorsi.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.clbPercorsi.CheckOnClick = True
        Me.clbPercorsi.FormattingEnabled = True
        Me.clbPercorsi.HorizontalScrollbar = True
        Me.clbPercorsi.IntegralHeight = False
        Me.clbPercorsi.Location = New System.Drawing.Point(21, 72)
        Me.clbPercorsi.Margin = New System.Windows.Forms.Padding(4)
        Me.clbPercorsi.Name = "clbPercorsi"
        Me.clbPercorsi.Size = New System.Drawing.Size(1240, 181)
        Me.clbPercorsi.TabIndex = 1
        '
        'btnAggiungiPath
        '
        Me.btnAggiungiPath.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        Me.btnAggiungiPath.Location = New System.Drawing.Point(1275, 72)
        Me.btnAggiungiPath.Margin = New System.Windows.Forms.Padding(4)
        Me.btnAggiungiPath.Name = "btnAggiungiPath"
        Me.btnAggiungiPath.Size = New System.Drawing.Size(204, 51)
        Me.btnAggiungiPath.TabIndex = 2
        Me.btnAggiungiPath.Text = "Aggiungi..."
        Me.btnAggiungiPath.UseVisualStyleBackColor = True
        '
        'btnModificaPath
        '
        Me.btnModificaPath.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        Me.btnModificaPath.Location = New System.Drawing.Point(1275, 138)
        Me.btnModificaPath.Margin = New System.Windows.Forms.Padding(4)
        Me.btnModificaPath.Name = "btnModificaPath"
        Me.btnModificaPath.Size = New System.Drawing.Size(204, 51)
        Me.btnModificaPath.TabIndex = 3
        Me.btnModificaPath.Text = "Modifica..."
        Me.btnModificaPath.UseVisualStyleBackColor = True
        '
        'btnRimuoviPath
        '
        Me.btnRimuoviPath.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        Me.btnRimuoviPath.Location = New System.Drawing.Point(1275, 204)
        Me.btnRimuoviPath.Margin = New System.Windows.Forms.Padding(4)
        Me.btnRimuoviPath.Name = "btnRimuoviPath"
        Me.btnRimuoviPath.Size = New System.Drawing.Size(204, 51)
        Me.btnRimuoviPath.TabIndex = 4
        Me.btnRimuoviPath.Text = "Rimuovi"
        Me.btnRimuoviPath.UseVisualStyleBackColor = True
        '
        'chkTutteLeUnita
        '
        Me.chkTutteLeUnita.AutoSize = True
        Me.chkTutteLeUnita.Location = New System.Drawing.Point(21, 270)
        Me.chkTutteLeUnita.Margin = New System.Windows.Forms.Padding(4)
        Me.chkTutteLeUnita.Name = "chkTutteLeUnita"
        Me.chkTutteLeUnita.Size = New System.Drawing.Size(395, 29)
        Me.chkTutteLeUnita.TabIndex = 5
        Me.chkTutteLeUnita.Text = "Scansiona tutte le unita' fisse (ignora l'elenco)"
        Me.chkTutteLeUnita.UseVisualStyleBackColor = True
        '
        'chkSvuotaPrima
        '
        Me.chkSvuotaPrima.AutoSize = True
        Me.chkSvuotaPrima.Location = New System.Drawing.Point(600, 270)
        Me.chkSvuotaPrima.Margin = New System.Windows.Forms.Padding(4)
        Me.chkSvuotaPrima.Name = "chkSvuotaPrima"
        Me.chkSvuotaPrima.Size = New System.Drawing.Size(343, 29)
        Me.chkSvuotaPrima.TabIndex = 6
        Me.chkSvuotaPrima.Text = "Svuota la tabella prima della scansione"
        Me.chkSvuotaPrima.UseVisualStyleBackColor = True
        '
        'btnScansiona
        '
        Me.btnScansiona.Location = New System.Drawing.Point(21, 309)
        Me.btnScansiona.Margin = New System.Windows.Forms.Padding(4)
        Me.btnScansiona.Name = "btnScansiona"
        Me.btnScansiona.Size = New System.Drawing.Size(240, 48)
        Me.btnScansiona.TabIndex = 7
        Me.btnScansiona.Text = "Avvia scansione"
        Me.btnScansiona.UseVisualStyleBackColor = True
        '
        'btnAnnulla
        '
        Me.btnAnnulla.Enabled = False
        Me.btnAnnulla.Location = New System.Drawing.Point(273, 309)
        Me.btnAnnulla.Margin = New System.Windows.Forms.Padding(4)
        Me.btnAnnulla.Name = "btnAnnulla"
        Me.btnAnnulla.Size = New System.Drawing.Size(180, 48)
        Me.btnAnnulla.TabIndex = 8
        Me.btnAnnulla.Text = "Annulla"
        Me.btnAnnulla.UseVisualStyleBackColor = True
        '
        'prgAvanzamento
        '
        Me.prgAvanzamento.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.prgAvanzamento.Location = New System.Drawing.Point(468, 318)
        Me.prgAvanzamento.Margin = New System.Windows.Forms.Padding(4)
        Me.prgAvanzamento.MarqueeAnimationSpeed = 30
        Me.prgAvanzamento.Name = "prgAvanzamento"
        Me.prgAvanzamento.Size = New System.Drawing.Size(600, 30)
        Me.prgAvanzamento.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.prgAvanzamento.TabIndex = 9
        '
        'lblStato
        '
        Me.lblStato.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        Me.lblStato.AutoEllipsis = True
        Me.lblStato.Location = New System.Drawing.Point(1083, 321)
        Me.lblStato.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblStato.Name = "lblStato"
        Me.lblStato.Size = New System.Drawing.Size(396, 27)
        Me.lblStato.TabIndex = 10
        Me.lblStato.Text = "Pronto."
        '
        'grpRicerca
        '
        Me.grpRicerca.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.grpRicerca.Controls.Add(Me.lblCerca)
        Me.grpRicerca.Controls.Add(Me.txtRicerca)
        Me.grpRicerca.Controls.Add(Me.rbNomeFile)
        Me.grpRicerca.Controls.Add(Me.rbNote)
        Me.grpRicerca.Controls.Add(Me.rbContenuto)
        Me.grpRicerca.Controls.Add(Me.rbTutti)
        Me.grpRicerca.Controls.Add(Me.lblCartellaRicerca)
        Me.grpRicerca.Controls.Add(Me.txtCartellaRicerca)
        Me.grpRicerca.Controls.Add(Me.btnSfogliaCartellaRicerca)
        Me.grpRicerca.Controls.Add(Me.btnCerca)
        Me.grpRicerca.Controls.Add(Me.btnMostraTutti)
        Me.grpRicerca.Location = New System.Drawing.Point(18, 408)
        Me.grpRicerca.Margin = New System.Windows.Forms.Padding(4)
        Me.grpRicerca.Name = "grpRicerca"
        Me.grpRicerca.Padding = New System.Windows.Forms.Padding(4)
        Me.grpRicerca.Size = New System.Drawing.Size(1500, 138)
        Me.grpRicerca.TabIndex = 1
        Me.grpRicerca.TabStop = False
        Me.grpRicerca.Text = "2. Ricerca nel database"
        '
        'lblCerca
        '
        Me.lblCerca.AutoSize = True
        Me.lblCerca.Location = New System.Drawing.Point(21, 57)
        Me.lblCerca.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCerca.Name = "lblCerca"
        Me.lblCerca.Size = New System.Drawing.Size(142, 25)
        Me.lblCerca.TabIndex = 0
        Me.lblCerca.Text = "Testo da cercare:"
        '
        'txtRicerca
        '
        Me.txtRicerca.Location = New System.Drawing.Point(210, 52)
        Me.txtRicerca.Margin = New System.Windows.Forms.Padding(4)
        Me.txtRicerca.Name = "txtRicerca"
        Me.txtRicerca.Size = New System.Drawing.Size(508, 31)
        Me.txtRicerca.TabIndex = 1
        '
        'rbNomeFile
        '
        Me.rbNomeFile.AutoSize = True
        Me.rbNomeFile.Checked = True
        Me.rbNomeFile.Location = New System.Drawing.Point(750, 33)
        Me.rbNomeFile.Margin = New System.Windows.Forms.Padding(4)
        Me.rbNomeFile.Name = "rbNomeFile"
        Me.rbNomeFile.Size = New System.Drawing.Size(114, 29)
        Me.rbNomeFile.TabIndex = 2
        Me.rbNomeFile.TabStop = True
        Me.rbNomeFile.Text = "Nome file"
        Me.rbNomeFile.UseVisualStyleBackColor = True
        '
        'rbNote
        '
        Me.rbNote.AutoSize = True
        Me.rbNote.Location = New System.Drawing.Point(750, 78)
        Me.rbNote.Margin = New System.Windows.Forms.Padding(4)
        Me.rbNote.Name = "rbNote"
        Me.rbNote.Size = New System.Drawing.Size(76, 29)
        Me.rbNote.TabIndex = 3
        Me.rbNote.Text = "Note"
        Me.rbNote.UseVisualStyleBackColor = True
        '
        'rbContenuto
        '
        Me.rbContenuto.AutoSize = True
        Me.rbContenuto.Location = New System.Drawing.Point(915, 33)
        Me.rbContenuto.Margin = New System.Windows.Forms.Padding(4)
        Me.rbContenuto.Name = "rbContenuto"
        Me.rbContenuto.Size = New System.Drawing.Size(121, 29)
        Me.rbContenuto.TabIndex = 4
        Me.rbContenuto.Text = "Contenuto"
        Me.rbContenuto.UseVisualStyleBackColor = True
        '
        'rbTutti
        '
        Me.rbTutti.AutoSize = True
        Me.rbTutti.Location = New System.Drawing.Point(915, 78)
        Me.rbTutti.Margin = New System.Windows.Forms.Padding(4)
        Me.rbTutti.Name = "rbTutti"
        Me.rbTutti.Size = New System.Drawing.Size(72, 29)
        Me.rbTutti.TabIndex = 5
        Me.rbTutti.Text = "Tutti"
        Me.rbTutti.UseVisualStyleBackColor = True
        '
        'lblCartellaRicerca
        '
        Me.lblCartellaRicerca.AutoSize = True
        Me.lblCartellaRicerca.Location = New System.Drawing.Point(21, 100)
        Me.lblCartellaRicerca.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCartellaRicerca.Name = "lblCartellaRicerca"
        Me.lblCartellaRicerca.Size = New System.Drawing.Size(153, 25)
        Me.lblCartellaRicerca.TabIndex = 8
        Me.lblCartellaRicerca.Text = "Solo nella cartella:"
        '
        'txtCartellaRicerca
        '
        Me.txtCartellaRicerca.Location = New System.Drawing.Point(210, 95)
        Me.txtCartellaRicerca.Margin = New System.Windows.Forms.Padding(4)
        Me.txtCartellaRicerca.Name = "txtCartellaRicerca"
        Me.txtCartellaRicerca.Size = New System.Drawing.Size(450, 31)
        Me.txtCartellaRicerca.TabIndex = 9
        '
        'btnSfogliaCartellaRicerca
        '
        Me.btnSfogliaCartellaRicerca.Location = New System.Drawing.Point(668, 93)
        Me.btnSfogliaCartellaRicerca.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSfogliaCartellaRicerca.Name = "btnSfogliaCartellaRicerca"
        Me.btnSfogliaCartellaRicerca.Size = New System.Drawing.Size(50, 35)
        Me.btnSfogliaCartellaRicerca.TabIndex = 10
        Me.btnSfogliaCartellaRicerca.Text = "..."
        Me.btnSfogliaCartellaRicerca.UseVisualStyleBackColor = True
        '
        'btnCerca
        '
        Me.btnCerca.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        Me.btnCerca.Location = New System.Drawing.Point(1179, 48)
        Me.btnCerca.Margin = New System.Windows.Forms.Padding(4)
        Me.btnCerca.Name = "btnCerca"
        Me.btnCerca.Size = New System.Drawing.Size(142, 45)
        Me.btnCerca.TabIndex = 6
        Me.btnCerca.Text = "Cerca"
        Me.btnCerca.UseVisualStyleBackColor = True
        '
        'btnMostraTutti
        '
        Me.btnMostraTutti.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        Me.btnMostraTutti.Location = New System.Drawing.Point(1336, 48)
        Me.btnMostraTutti.Margin = New System.Windows.Forms.Padding(4)
        Me.btnMostraTutti.Name = "btnMostraTutti"
        Me.btnMostraTutti.Size = New System.Drawing.Size(142, 45)
        Me.btnMostraTutti.TabIndex = 7
        Me.btnMostraTutti.Text = "Mostra tutti"
        Me.btnMostraTutti.UseVisualStyleBackColor = True
        Me.btnMostraTutti.Visible = False
        '
        'dgvRisultati
        '
        Me.dgvRisultati.AllowUserToAddRows = False
        Me.dgvRisultati.AllowUserToDeleteRows = False
        Me.dgvRisultati.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.dgvRisultati.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvRisultati.ColumnHeadersHeight = 34
        Me.dgvRisultati.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvRisultati.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colId, Me.colNomeFile, Me.colPath, Me.colNote, Me.colContenuto, Me.colDataCreazione, Me.colDataModifica})
        Me.dgvRisultati.Location = New System.Drawing.Point(18, 554)
        Me.dgvRisultati.Margin = New System.Windows.Forms.Padding(4)
        Me.dgvRisultati.MultiSelect = False
        Me.dgvRisultati.Name = "dgvRisultati"
        Me.dgvRisultati.RowHeadersWidth = 62
        Me.dgvRisultati.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgvRisultati.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvRisultati.Size = New System.Drawing.Size(1500, 442)
        Me.dgvRisultati.TabIndex = 2
        '
        'colId
        '
        Me.colId.DataPropertyName = "ID"
        Me.colId.HeaderText = "ID"
        Me.colId.MinimumWidth = 8
        Me.colId.Name = "colId"
        Me.colId.ReadOnly = True
        Me.colId.Visible = False
        '
        'colNomeFile
        '
        Me.colNomeFile.DataPropertyName = "NomeFile"
        Me.colNomeFile.FillWeight = 26.0!
        Me.colNomeFile.HeaderText = "Nome file"
        Me.colNomeFile.MinimumWidth = 8
        Me.colNomeFile.Name = "colNomeFile"
        Me.colNomeFile.ReadOnly = True
        '
        'colPath
        '
        Me.colPath.DataPropertyName = "Path"
        Me.colPath.FillWeight = 48.0!
        Me.colPath.HeaderText = "Percorso"
        Me.colPath.MinimumWidth = 8
        Me.colPath.Name = "colPath"
        Me.colPath.ReadOnly = True
        '
        'colNote
        '
        Me.colNote.DataPropertyName = "Note"
        Me.colNote.FillWeight = 26.0!
        Me.colNote.HeaderText = "Note"
        Me.colNote.MinimumWidth = 8
        Me.colNote.Name = "colNote"
        '
        'colContenuto
        '
        Me.colContenuto.DataPropertyName = "Contenuto"
        Me.colContenuto.FillWeight = 30.0!
        Me.colContenuto.HeaderText = "Contenuto"
        Me.colContenuto.MinimumWidth = 8
        Me.colContenuto.Name = "colContenuto"
        Me.colContenuto.ReadOnly = True
        Me.colContenuto.ToolTipText = "Parole chiave del documento"
        '
        'colDataCreazione
        '
        Me.colDataCreazione.DataPropertyName = "DataCreazione"
        Me.colDataCreazione.FillWeight = 16.0!
        Me.colDataCreazione.HeaderText = "Data creazione"
        Me.colDataCreazione.MinimumWidth = 8
        Me.colDataCreazione.Name = "colDataCreazione"
        Me.colDataCreazione.ReadOnly = True
        Me.colDataCreazione.ToolTipText = "Data di creazione del file"
        '
        'colDataModifica
        '
        Me.colDataModifica.DataPropertyName = "DataModifica"
        Me.colDataModifica.FillWeight = 16.0!
        Me.colDataModifica.HeaderText = "Data modifica"
        Me.colDataModifica.MinimumWidth = 8
        Me.colDataModifica.Name = "colDataModifica"
        Me.colDataModifica.ReadOnly = True
        Me.colDataModifica.ToolTipText = "Data dell'ultima modifica del file"
        '
        'btnApriFile
        '
        Me.btnApriFile.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnApriFile.Location = New System.Drawing.Point(18, 1014)
        Me.btnApriFile.Margin = New System.Windows.Forms.Padding(4)
        Me.btnApriFile.Name = "btnApriFile"
        Me.btnApriFile.Size = New System.Drawing.Size(195, 51)
        Me.btnApriFile.TabIndex = 3
        Me.btnApriFile.Text = "Apri file"
        Me.btnApriFile.UseVisualStyleBackColor = True
        '
        'btnApriCartella
        '
        Me.btnApriCartella.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnApriCartella.Location = New System.Drawing.Point(225, 1014)
        Me.btnApriCartella.Margin = New System.Windows.Forms.Padding(4)
        Me.btnApriCartella.Name = "btnApriCartella"
        Me.btnApriCartella.Size = New System.Drawing.Size(285, 51)
        Me.btnApriCartella.TabIndex = 4
        Me.btnApriCartella.Text = "Apri cartella contenitore"
        Me.btnApriCartella.UseVisualStyleBackColor = True
        '
        'btnSalvaNote
        '
        Me.btnSalvaNote.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.btnSalvaNote.Location = New System.Drawing.Point(522, 1014)
        Me.btnSalvaNote.Margin = New System.Windows.Forms.Padding(4)
        Me.btnSalvaNote.Name = "btnSalvaNote"
        Me.btnSalvaNote.Size = New System.Drawing.Size(210, 51)
        Me.btnSalvaNote.TabIndex = 5
        Me.btnSalvaNote.Text = "Salva note"
        Me.btnSalvaNote.UseVisualStyleBackColor = True
        '
        'btnLicenza
        '
        Me.btnLicenza.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        Me.btnLicenza.Location = New System.Drawing.Point(1278, 1014)
        Me.btnLicenza.Margin = New System.Windows.Forms.Padding(4)
        Me.btnLicenza.Name = "btnLicenza"
        Me.btnLicenza.Size = New System.Drawing.Size(240, 51)
        Me.btnLicenza.TabIndex = 7
        Me.btnLicenza.Text = "Attiva licenza..."
        Me.btnLicenza.UseVisualStyleBackColor = True
        '
        'lblConteggio
        '
        Me.lblConteggio.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
        Me.lblConteggio.AutoSize = True
        Me.lblConteggio.Location = New System.Drawing.Point(750, 1028)
        Me.lblConteggio.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblConteggio.Name = "lblConteggio"
        Me.lblConteggio.Size = New System.Drawing.Size(0, 25)
        Me.lblConteggio.TabIndex = 6
        '
        'bgwScansione
        '
        Me.bgwScansione.WorkerReportsProgress = True
        Me.bgwScansione.WorkerSupportsCancellation = True
        '
        'fbdCartella
        '
        Me.fbdCartella.Description = "Seleziona la cartella o l'unita' da indicizzare"
        Me.fbdCartella.ShowNewFolderButton = False
        '
        'fbdCartellaRicerca
        '
        Me.fbdCartellaRicerca.Description = "Seleziona la cartella in cui cercare (sottocartelle incluse)"
        Me.fbdCartellaRicerca.ShowNewFolderButton = False
        '
        'menuVassoio
        '
        Me.menuVassoio.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.menuVassoio.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuApri, Me.sepVassoio1, Me.mnuScansionaOra, Me.mnuStatoServizio, Me.mnuAvviaServizio, Me.mnuArrestaServizio, Me.sepVassoio2, Me.mnuEsci})
        Me.menuVassoio.Name = "menuVassoio"
        Me.menuVassoio.Size = New System.Drawing.Size(241, 208)
        '
        'mnuApri
        '
        Me.mnuApri.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.mnuApri.Name = "mnuApri"
        Me.mnuApri.Size = New System.Drawing.Size(240, 32)
        Me.mnuApri.Text = "Apri FileIndexer"
        '
        'sepVassoio1
        '
        Me.sepVassoio1.Name = "sepVassoio1"
        Me.sepVassoio1.Size = New System.Drawing.Size(237, 6)
        '
        'mnuScansionaOra
        '
        Me.mnuScansionaOra.Name = "mnuScansionaOra"
        Me.mnuScansionaOra.Size = New System.Drawing.Size(240, 32)
        Me.mnuScansionaOra.Text = "Avvia scansione ora"
        '
        'mnuStatoServizio
        '
        Me.mnuStatoServizio.Enabled = False
        Me.mnuStatoServizio.Name = "mnuStatoServizio"
        Me.mnuStatoServizio.Size = New System.Drawing.Size(240, 32)
        Me.mnuStatoServizio.Text = "Servizio: ..."
        '
        'mnuAvviaServizio
        '
        Me.mnuAvviaServizio.Name = "mnuAvviaServizio"
        Me.mnuAvviaServizio.Size = New System.Drawing.Size(240, 32)
        Me.mnuAvviaServizio.Text = "Avvia servizio"
        '
        'mnuArrestaServizio
        '
        Me.mnuArrestaServizio.Name = "mnuArrestaServizio"
        Me.mnuArrestaServizio.Size = New System.Drawing.Size(240, 32)
        Me.mnuArrestaServizio.Text = "Arresta servizio"
        '
        'sepVassoio2
        '
        Me.sepVassoio2.Name = "sepVassoio2"
        Me.sepVassoio2.Size = New System.Drawing.Size(237, 6)
        '
        'mnuEsci
        '
        Me.mnuEsci.Name = "mnuEsci"
        Me.mnuEsci.Size = New System.Drawing.Size(240, 32)
        Me.mnuEsci.Text = "Esci"
        '
        'iconaVassoio
        '
        Me.iconaVassoio.ContextMenuStrip = Me.menuVassoio
        Me.iconaVassoio.Text = "FileIndexer"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(144.0!, 144.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(1536, 1083)
        Me.Controls.Add(Me.grpScansione)
        Me.Controls.Add(Me.grpRicerca)
        Me.Controls.Add(Me.dgvRisultati)
        Me.Controls.Add(Me.btnApriFile)
        Me.Controls.Add(Me.btnApriCartella)
        Me.Controls.Add(Me.btnSalvaNote)
        Me.Controls.Add(Me.btnLicenza)
        Me.Controls.Add(Me.lblConteggio)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MinimumSize = New System.Drawing.Size(1429, 962)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FileIndexer "
        Me.grpScansione.ResumeLayout(False)
        Me.grpScansione.PerformLayout()
        Me.grpRicerca.ResumeLayout(False)
        Me.grpRicerca.PerformLayout()
        CType(Me.dgvRisultati, System.ComponentModel.ISupportInitialize).EndInit()
        Me.menuVassoio.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents grpScansione As GroupBox
    Friend WithEvents lblCartelle As Label
    Friend WithEvents clbPercorsi As CheckedListBox
    Friend WithEvents btnAggiungiPath As Button
    Friend WithEvents btnModificaPath As Button
    Friend WithEvents btnRimuoviPath As Button
    Friend WithEvents chkTutteLeUnita As CheckBox
    Friend WithEvents chkSvuotaPrima As CheckBox
    Friend WithEvents btnScansiona As Button
    Friend WithEvents btnAnnulla As Button
    Friend WithEvents prgAvanzamento As ProgressBar
    Friend WithEvents lblStato As Label
    Friend WithEvents grpRicerca As GroupBox
    Friend WithEvents lblCerca As Label
    Friend WithEvents txtRicerca As TextBox
    Friend WithEvents rbNomeFile As RadioButton
    Friend WithEvents rbNote As RadioButton
    Friend WithEvents rbContenuto As RadioButton
    Friend WithEvents rbTutti As RadioButton
    Friend WithEvents lblCartellaRicerca As Label
    Friend WithEvents txtCartellaRicerca As TextBox
    Friend WithEvents btnSfogliaCartellaRicerca As Button
    Friend WithEvents btnCerca As Button
    Friend WithEvents btnMostraTutti As Button
    Friend WithEvents dgvRisultati As DataGridView
    Friend WithEvents colId As DataGridViewTextBoxColumn
    Friend WithEvents colNomeFile As DataGridViewTextBoxColumn
    Friend WithEvents colPath As DataGridViewTextBoxColumn
    Friend WithEvents colNote As DataGridViewTextBoxColumn
    Friend WithEvents colContenuto As DataGridViewTextBoxColumn
    Friend WithEvents colDataCreazione As DataGridViewTextBoxColumn
    Friend WithEvents colDataModifica As DataGridViewTextBoxColumn
    Friend WithEvents btnApriFile As Button
    Friend WithEvents btnApriCartella As Button
    Friend WithEvents btnSalvaNote As Button
    Friend WithEvents btnLicenza As Button
    Friend WithEvents lblConteggio As Label
    Friend WithEvents bgwScansione As System.ComponentModel.BackgroundWorker
    Friend WithEvents fbdCartella As FolderBrowserDialog
    Friend WithEvents fbdCartellaRicerca As FolderBrowserDialog
    Friend WithEvents iconaVassoio As NotifyIcon
    Friend WithEvents menuVassoio As ContextMenuStrip
    Friend WithEvents mnuApri As ToolStripMenuItem
    Friend WithEvents sepVassoio1 As ToolStripSeparator
    Friend WithEvents mnuScansionaOra As ToolStripMenuItem
    Friend WithEvents mnuStatoServizio As ToolStripMenuItem
    Friend WithEvents mnuAvviaServizio As ToolStripMenuItem
    Friend WithEvents mnuArrestaServizio As ToolStripMenuItem
    Friend WithEvents sepVassoio2 As ToolStripSeparator
    Friend WithEvents mnuEsci As ToolStripMenuItem
End Class
