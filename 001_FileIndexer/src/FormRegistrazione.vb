' Collects contact details and privacy consents, checks them locally, and sends them through
' ClientLicenze.Registra on a worker thread. The layout is a two-column table whose rows are
' handed out in order by the riga counter. A failed check or a refused registration leaves the
' dialog open with the message in lblEsito. On success it shows the service message with a
' reminder to paste the code, then closes with OK, which FormAttivazione uses to move focus back
' to its code box.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Drawing
Imports System.Threading.Tasks
Imports System.Windows.Forms

''' <summary>Finestra di registrazione per la ricezione del codice di attivazione.</summary>
Partial Public Class FormRegistrazione
    Inherits Form

    ''' <summary>
    ''' Used only by Registra.
    ''' </summary>
    Private ReadOnly _client As ClientLicenze

    Public Sub New(client As ClientLicenze, nomeProgramma As String)
        InitializeComponent()
        _client = client

        Text = nomeProgramma & " - registrazione"
        Font = New Font("Segoe UI", 9.0F)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ' With ShowDialog(Me) from the activation form, the dialog opens centred on that form.
        StartPosition = FormStartPosition.CenterParent
        AutoScaleMode = AutoScaleMode.Font
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        Padding = New Padding(16)

        Dim griglia As New TableLayoutPanel With {
            .ColumnCount = 2,
            .AutoSize = True,
            .Dock = DockStyle.Fill
        }
        ' The first column grows to the widest label; the second has a fixed width of 300 pixels
        ' for the text boxes.
        griglia.ColumnStyles.Add(
            New ColumnStyle(SizeType.AutoSize))
        griglia.ColumnStyles.Add(
            New ColumnStyle(SizeType.Absolute, 300))

        Dim introduzione As New Label With {
            .Text = "Registrati per ricevere per email il codice di attivazione di " & nomeProgramma & ".",
            .AutoSize = True,
            .MaximumSize = New Size(420, 0),
            .Margin = New Padding(0, 0, 0, 10)
        }
        griglia.Controls.Add(introduzione, 0, 0)
        ' Spanning both columns keeps the wrapped introduction from widening the label column.
        griglia.SetColumnSpan(introduzione, 2)
        ' riga is the next free row and goes up after each addition: the fields take rows 1–5, the
        ' link and the three check boxes rows 6–9, lblEsito row 10 and the buttons row 11.
        Dim riga = 1

        ' Each tuple holds the label text, the text box and its MaxLength, so Email accepts at
        ' most 254 characters.
        Dim campi As Tuple(Of String, TextBox, Integer)() = {
            Tuple.Create("Nome", txtNome, 100),
            Tuple.Create("Cognome", txtCognome, 100),
            Tuple.Create("Email", txtEmail, 254),
            Tuple.Create("Azienda", txtAzienda, 200),
            Tuple.Create("Cellulare (facoltativo)", txtCellulare, 25)
        }

        For Each campo In campi
            griglia.Controls.Add(New Label With {
                .Text = campo.Item1, .AutoSize = True,
                .Anchor = AnchorStyles.Left,
                .Margin = New Padding(0, 6, 10, 0)
            }, 0, riga)
            ' Dock Fill stretches each text box across the 300-pixel column.
            campo.Item2.Dock = DockStyle.Fill
            campo.Item2.MaxLength = campo.Item3
            griglia.Controls.Add(campo.Item2, 1, riga)
            riga += 1
        Next

        Dim lnkInformativa As New LinkLabel With {
            .Text = "Leggi l'informativa sulla privacy", .AutoSize = True,
            .Margin = New Padding(0, 12, 0, 2)
        }
        AddHandler lnkInformativa.LinkClicked,
            Sub() ApriInformativa()
        chkPrivacy.Text = "Ho letto l'informativa sulla privacy."
        chkGdpr.Text =
"Acconsento al trattamento dei miei dati personali per la gestione" &
  vbCrLf &
"della licenza, ai sensi del Regolamento UE 2016/679 (GDPR)."
        chkMarketing.Text = "Acconsento a ricevere comunicazioni su novita' e offerte (facoltativo)."

        For Each ctl As Control In
            New Control() {lnkInformativa, chkPrivacy, chkGdpr, chkMarketing}
            ' Only the check boxes get AutoSize and the top margin; the link keeps the margin set
            ' when it was created.
            If TypeOf ctl Is CheckBox Then
                ctl.AutoSize = True
                ctl.Margin = New Padding(0, 4, 0, 0)
            End If
            griglia.Controls.Add(ctl, 0, riga)
            griglia.SetColumnSpan(ctl, 2)
            riga += 1
        Next

        lblEsito.AutoSize = True
        lblEsito.MaximumSize = New Size(420, 0)
        lblEsito.ForeColor = Color.Firebrick
        lblEsito.Margin = New Padding(0, 8, 0, 0)
        griglia.Controls.Add(lblEsito, 0, riga)
        griglia.SetColumnSpan(lblEsito, 2)
        riga += 1

        ' RightToLeft puts the first-added Annulla at the right edge, with Registrati to its left.
        Dim bottoni As New FlowLayoutPanel With {
            .FlowDirection = FlowDirection.RightToLeft,
            .AutoSize = True,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 12, 0, 0)
        }
        btnAnnulla.Text = "Annulla"
        btnAnnulla.Size = New Size(100, 30)
        btnAnnulla.DialogResult = DialogResult.Cancel
        btnRegistra.Text = "Registrati"
        btnRegistra.Size = New Size(120, 30)
        btnRegistra.Font = New Font(Font, FontStyle.Bold)
        AddHandler btnRegistra.Click, AddressOf Registra
        bottoni.Controls.Add(btnAnnulla)
        bottoni.Controls.Add(btnRegistra)
        griglia.Controls.Add(bottoni, 0, riga)
        griglia.SetColumnSpan(bottoni, 2)

        Controls.Add(griglia)
        AcceptButton = btnRegistra
        CancelButton = btnAnnulla
    End Sub

    Private Sub ApriInformativa()
        Try
            ' If starting it fails with Win32Exception, the address is shown in a message box
            ' instead.
            Process.Start(ClientLicenze.UrlServizio & "/privacy.html")
        Catch ex As Win32Exception
            MessageBox.Show(Me, ClientLicenze.UrlServizio & "/privacy.html",
                "Informativa sulla privacy", MessageBoxButtons.OK,
                MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub FormRegistrazione_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub

    Private Async Sub Registra(sender As Object, e As EventArgs)
        Dim errore As String = Nothing
        ' The checks run in order and the first that fails sets the message; with an empty name
        ' and a bad email, only the name message appears.
        If txtNome.Text.Trim() = "" Then
            errore = "Inserisci il nome."
        ElseIf txtCognome.Text.Trim() = "" Then
            errore = "Inserisci il cognome."
        ElseIf Not txtEmail.Text.Contains("@") OrElse
                Not txtEmail.Text.Contains(".") Then
            errore = "Inserisci un indirizzo email valido."
        ElseIf txtAzienda.Text.Trim() = "" Then
            errore = "Inserisci il nome dell'azienda."
        ElseIf Not chkPrivacy.Checked OrElse Not chkGdpr.Checked Then
            errore = "Per registrarti devi accettare l'informativa sulla privacy e il trattamento dei dati."
        End If
        lblEsito.ForeColor = Color.Firebrick
        ' When every check passes, the label is cleared, which removes an earlier message.
        lblEsito.Text = If(errore, "")
        If errore IsNot Nothing Then
            Return
        End If
        ' Values are sent as typed; trimming above only decides whether a field counts as empty.
        Dim dati As New DatiRegistrazione With {
            .Nome = txtNome.Text,
            .Cognome = txtCognome.Text,
            .Email = txtEmail.Text,
            .Azienda = txtAzienda.Text,
            .Cellulare = txtCellulare.Text,
            .AccettaPrivacy = chkPrivacy.Checked,
            .AccettaGdpr = chkGdpr.Checked,
            .ConsensoMarketing = chkMarketing.Checked
        }
        ' The button stays disabled while the request is pending, so Enter or a second click can't
        ' send another registration.
        btnRegistra.Enabled = False
        UseWaitCursor = True
        Dim esito = Await Task.Run(Function() _client.Registra(dati))
        UseWaitCursor = False
        btnRegistra.Enabled = True
        ' On refusal the service message replaces the text in lblEsito and the entered data stays
        ' for correction.
        If Not esito.Ok Then
            lblEsito.Text = esito.Messaggio
        Else
            MessageBox.Show(Me, esito.Messaggio &
                vbCrLf & vbCrLf &
                "Poi incolla il codice ricevuto nella finestra di attivazione.",
                "Registrazione inviata", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' OK tells the activation form to move focus back to its code box.
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub
End Class
