Imports System.Diagnostics
Imports System.Threading.Tasks
Imports System.Windows.Forms

''' <summary>
''' Verifica periodica del periodo di prova al server: ogni 30 secondi
''' rilegge lo stato. Se il server non risponde, lo stato non verificato
''' viene tollerato per cinque minuti; scaduto questo tempo viene tentata
''' un'ultima verifica e, se non riesce, il programma viene chiuso.
''' </summary>
Public NotInheritable Class ControlloProva
    Implements IDisposable

    ''' <summary>Messaggio mostrato quando non e' possibile verificare il periodo di prova.</summary>
    Public Const MESSAGGIO As String = "Si prega " &
"di connettersi a internet per poter verificare il periodo di prova in " &
  "corso. Grazie"

    Private ReadOnly _titolo As String
    Private ReadOnly _verifica As Func(Of EsitoServizio)
    Private ReadOnly _verificato As Action(Of EsitoServizio)
    Private ReadOnly _chiudi As Action
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, so the checks and message boxes below
    ''' run there. With a 30000 ms interval, five minutes is about ten ticks.
    ''' </summary>
    Private ReadOnly _timer As New Timer With {.Interval = 30000}
    Private ReadOnly _tempo As New Stopwatch()
    ''' <summary>
    ''' This flag is true while a check is awaited. A tick that arrives meanwhile is skipped, so
    ''' checks never overlap.
    ''' </summary>
    Private _occupato As Boolean

    ''' <summary>
    ''' Tempo tollerato senza poter verificare lo stato di prova.
    ''' Scaduto questo tempo il programma si chiude.
    ''' </summary>
    Public Shared ReadOnly TempoSenzaVerifica As TimeSpan = TimeSpan.FromMinutes(5)

    ''' <param name="titolo">titolo delle finestre di dialogo</param>
    ''' <param name="verifica">verifica sincrona dello stato di prova</param>
    ''' <param name="verificato">invocato alla prima verifica riuscita</param>
    ''' <param name="chiudi">chiude il programma</param>
    Public Sub New(
        titolo As String,
        verifica As Func(Of EsitoServizio),
        verificato As Action(Of EsitoServizio),
        chiudi As Action)
        _titolo = titolo
        _verifica = verifica
        _verificato = verificato
        _chiudi = chiudi
        AddHandler _timer.Tick, AddressOf Controlla
    End Sub

    ''' <summary>Avvia il controllo periodico.</summary>
    Public Sub Avvia()
        ' The tolerated time counts from Avvia, not from the first failed check. Calling Avvia
        ' again resets it.
        _tempo.Restart()
        _timer.Start()
    End Sub

    Public ReadOnly Property InCorso As Boolean
        Get
            ' This becomes false after the first successful check, or once the tolerated time has
            ' run out.
            Return _timer.Enabled
        End Get
    End Property

    ''' <summary>Rilascia il timer.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub

    Private Async Sub Controlla(sender As Object, e As EventArgs)
        If _occupato Then
            Return
        End If
        _occupato = True
        Try
            ' Task.Run keeps the synchronous check off the UI thread. The code after Await resumes
            ' on the UI thread.
            Dim esito = Await Task.Run(_verifica)
            If esito.Raggiunto Then
                ' verifica riuscita: il controllo periodico termina
                _timer.Stop()
                _verificato(esito)
            ElseIf _tempo.Elapsed < TempoSenzaVerifica Then
                ' entro il tempo tollerato: si riprova al prossimo intervallo
            Else
                ' tempo tollerato scaduto: tenta un'ultima verifica
                _timer.Stop()
                ' The message box is modal, so the final check only starts after the user presses
                ' OK.
                MessageBox.Show(
                    MESSAGGIO, _titolo,
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Dim esitoFinale = Await Task.Run(_verifica)
                If esitoFinale.Raggiunto Then
                    ' Whatever this check returns, the timer stays stopped and there are no
                    ' further periodic checks.
                    _verificato(esitoFinale)
                Else
                    MessageBox.Show(
                        "Non e' stato possibile verificare il periodo di prova: " &
  "il programma viene chiuso." &
  vbCrLf & vbCrLf &
  "Riaprilo quando il computer è collegato a Internet.",
                        _titolo, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    _chiudi()
                End If
            End If
        Finally
            ' This runs even if _verifica throws, so later ticks are not skipped forever.
            _occupato = False
        End Try
    End Sub
End Class
