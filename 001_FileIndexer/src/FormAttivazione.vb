' Builds a fixed-size dialog, entirely in code, where the user types an activation code. The
' caller supplies the activation logic as a function that returns Nothing on success or an error
' message. AttivaClic runs that function on a worker thread and closes the dialog with
' DialogResult.OK only when it succeeds; on failure the message stays visible and the dialog stays
' open. The registration button opens FormRegistrazione modally with the same client and, when
' that returns OK, moves focus back to the code box.
Imports System
Imports System.Drawing
Imports System.Threading.Tasks
Imports System.Windows.Forms

''' <summary>Finestra di attivazione/estensione: inserimento del codice.</summary>
Partial Public Class FormAttivazione
    Inherits Form

    ''' <summary>
    ''' Only handed on to FormRegistrazione; this form never calls it directly.
    ''' </summary>
    Private ReadOnly _client As ClientLicenze
    Private ReadOnly _nomeProgramma As String
    ''' <summary>
    ''' Receives the trimmed code on a worker thread; any non-Nothing result is shown in lblErrore
    ''' as it is.
    ''' </summary>
    Private ReadOnly _attiva As Func(Of String, String)

    ''' <param name="attiva">esegue l'attivazione e ritorna Nothing oppure il messaggio di errore</param>
    Public Sub New(client As ClientLicenze, nomeProgramma As String,
                   messaggio As String,
                   attiva As Func(Of String, String),
                   testoChiudi As String)
        _client = client
        _nomeProgramma = nomeProgramma
        _attiva = attiva

        Text = nomeProgramma & " - attivazione"
        Font = New Font("Segoe UI", 9.0F)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        AutoScaleMode = AutoScaleMode.Font
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        Padding = New Padding(16)
        ' ExtractAssociatedIcon raises ArgumentException when the executable path gives no icon;
        ' only that exception is caught.
        Try
            Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch exIcon As ArgumentException
            ' icona non disponibile: finestra senza icona
        End Try

        Dim cont As New FlowLayoutPanel With {
            .FlowDirection = FlowDirection.TopDown,
            .AutoSize = True,
            .WrapContents = False,
            .Dock = DockStyle.Fill}

        ' Width 460 with height 0 lets the message wrap to as many lines as it needs at the same
        ' width as the code box.
        cont.Controls.Add(New Label With {
            .Text = messaggio,
            .AutoSize = True,
            .MaximumSize = New Size(460, 0),
            .Margin = New Padding(0, 0, 0, 12)})

        cont.Controls.Add(New Label With {
            .Text = "Codice di attivazione ricevuto per email:",
            .AutoSize = True})

        txtCodice.Width = 460
        txtCodice.Font = New Font("Consolas", 11.0F)
        ' Upper-casing is applied to the text box itself, so the code passed to _attiva is
        ' upper-case however it was typed.
        txtCodice.CharacterCasing = CharacterCasing.Upper
        cont.Controls.Add(txtCodice)

        lblErrore.AutoSize = True
        lblErrore.MaximumSize = New Size(460, 0)
        lblErrore.ForeColor = Color.Firebrick
        cont.Controls.Add(lblErrore)

        Dim bottoni As New FlowLayoutPanel With {
            .AutoSize = True,
            .WrapContents = False,
            .Margin = New Padding(0, 10, 0, 0)}
        btnAttiva.Text = "Attiva"
        btnAttiva.Size = New Size(110, 30)
        ' Derives from the form font set above, so it must come after that assignment.
        btnAttiva.Font = New Font(Font, FontStyle.Bold)
        AddHandler btnAttiva.Click, AddressOf AttivaClic

        Dim btnRegistra As New Button With {.Text = "Non hai il codice? Registrati...", .Size = New Size(220, 30)}
        AddHandler btnRegistra.Click,
            Sub()
                ' Using disposes the registration form once ShowDialog returns; OK means a code
                ' was requested, so focus goes back to the code box for pasting.
                Using form As New FormRegistrazione(_client, _nomeProgramma)
                    If form.ShowDialog(Me) = DialogResult.OK Then
                        txtCodice.Focus()
                    End If
                End Using
            End Sub

        ' DialogResult Cancel closes the modal dialog without a handler, and CancelButton below
        ' maps Escape to it.
        Dim btnChiudi As New Button With {
            .Text = testoChiudi,
            .Size = New Size(110, 30),
            .DialogResult = DialogResult.Cancel
        }
        bottoni.Controls.AddRange(New Control() {btnAttiva, btnRegistra, btnChiudi})
        cont.Controls.Add(bottoni)
        Controls.Add(cont)
        AcceptButton = btnAttiva
        CancelButton = btnChiudi
    End Sub

    Private Async Sub AttivaClic(sender As Object, e As EventArgs)
        Dim codice = txtCodice.Text.Trim()
        ' An empty or blank code makes no call and shows no error.
        If codice = "" Then
            txtCodice.Focus()
            Return
        End If
        ' The button stays disabled while the await is pending, so a second click can't start
        ' another activation.
        btnAttiva.Enabled = False
        UseWaitCursor = True
        lblErrore.Text = ""
        Dim errore = Await Task.Run(Function() _attiva(codice))
        UseWaitCursor = False
        btnAttiva.Enabled = True
        If errore IsNot Nothing Then
            lblErrore.Text = errore
        Else
            MessageBox.Show(Me,
                "Grazie! " & _nomeProgramma & " è attivato su questo computer.",
                "Licenza attivata", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' DialogResult is set before Close so the caller of ShowDialog reads OK.
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub
End Class
