Imports System.Reflection
Imports System.Text
Imports System.Threading

''' <summary>Aiuti delle prove: finestre, dialoghi, cartelle e documenti di prova.</summary>
Friend Module Aiuti

    ''' <summary>Attende che la condizione sia vera, elaborando intanto i messaggi delle finestre.</summary>
    Sub Attendi(condizione As Func(Of Boolean), Optional secondi As Integer = 30)
        Dim limite = Date.UtcNow.AddSeconds(secondi)
        While Not condizione()
            If Date.UtcNow > limite Then Assert.Fail("condizione non raggiunta in " & secondi & " s")
            Application.DoEvents()
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>
    ''' Esegue l'azione rispondendo ai dialoghi modali che apre: al primo dialogo il primo
    ''' gestore, al secondo il secondo, e cosi' via; senza gestore il dialogo si annulla.
    ''' Restituisce titolo e testo di ogni dialogo visto.
    ''' </summary>
    Function ConDialoghi(azione As Action, ParamArray gestori As Action(Of Form)()) As List(Of String)
        Dim visti As New List(Of String)
        Dim gestiti As New HashSet(Of Form)
        Dim occupato = False
        Dim orologio As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler orologio.Tick,
            Sub()
                If occupato Then Return
                occupato = True
                Try
                    For Each finestra In Application.OpenForms.Cast(Of Form)().ToList()
                        If finestra.Modal AndAlso finestra.Visible AndAlso gestiti.Add(finestra) Then
                            visti.Add(finestra.Text & ": " & TestoDialogo(finestra))
                            If visti.Count <= gestori.Length Then
                                gestori(visti.Count - 1)(finestra)
                            Else
                                finestra.DialogResult = DialogResult.Cancel
                            End If
                        End If
                    Next
                Finally
                    occupato = False
                End Try
            End Sub
        orologio.Start()
        Try
            azione()
        Finally
            orologio.Stop()
            orologio.Dispose()
        End Try
        Return visti
    End Function

    ''' <summary>Gestore che chiude il dialogo con il risultato dato.</summary>
    Function Rispondi(risultato As DialogResult) As Action(Of Form)
        Return Sub(finestra) finestra.DialogResult = risultato
    End Function

    ''' <summary>Il testo di un messaggio di Mono, o quello delle etichette di un dialogo.</summary>
    Function TestoDialogo(finestra As Form) As String
        Dim campo = finestra.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If campo IsNot Nothing Then Return CStr(campo.GetValue(finestra))
        Return String.Join(" | ", Controlli(finestra).OfType(Of Label)().Select(Function(l) l.Text))
    End Function

    ''' <summary>Tutti i controlli contenuti, a ogni livello.</summary>
    Function Controlli(radice As Control) As IEnumerable(Of Control)
        Dim tutti As New List(Of Control)
        For Each figlio As Control In radice.Controls
            tutti.Add(figlio)
            tutti.AddRange(Controlli(figlio))
        Next
        Return tutti
    End Function

    Function Pulsante(finestra As Control, testo As String) As Button
        Return Controlli(finestra).OfType(Of Button)().First(Function(b) b.Text = testo)
    End Function

    ''' <summary>Una cartella nuova sotto la cartella temporanea.</summary>
    Function NuovaCartella(nome As String) As String
        Dim cartella = Path.Combine(Path.GetTempPath(), "fileindexer-prove", nome & "-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(cartella)
        Return cartella
    End Function

    ''' <summary>Indice e elenco delle cartelle vuoti, come a una prima installazione.</summary>
    Sub DatabasePulito()
        Db.Inizializza()
        Archivio.SvuotaIndice()
        For Each voce In Archivio.CaricaPathList()
            Archivio.EliminaPath(voce.Id)
        Next
    End Sub

    ' ---- Documenti di prova con parole chiave -------------------------------

    ''' <summary>
    ''' Un flusso di proprieta' OLE con la tabella codici 1252 e la proprieta' Keywords
    ''' come VT_LPSTR, allungato fino a lunghezza byte.
    ''' </summary>
    Function InsiemeProprieta(parole As String, Optional lunghezza As Integer = 0) As Byte()
        Dim testo = Encoding.GetEncoding(1252).GetBytes(parole & ChrW(0))
        Dim testoAllineato = ((testo.Length + 3) \ 4) * 4
        Dim dimInsieme = 8 + 16 + 8 + 8 + testoAllineato
        Dim flusso As New MemoryStream()
        Dim w As New BinaryWriter(flusso)
        w.Write(CUShort(&HFFFE)) : w.Write(CUShort(0)) : w.Write(2) : w.Write(New Byte(15) {}) : w.Write(1)
        w.Write(New Guid("F29F85E0-4FF9-1068-AB91-08002B27B3D9").ToByteArray()) : w.Write(48)
        w.Write(dimInsieme) : w.Write(2)
        w.Write(1) : w.Write(24) : w.Write(5) : w.Write(32)
        w.Write(2) : w.Write(CShort(1252)) : w.Write(CShort(0))
        w.Write(&H1E) : w.Write(testo.Length) : w.Write(testo) : w.Write(New Byte(testoAllineato - testo.Length - 1) {})
        While flusso.Length < lunghezza
            w.Write(CByte(0))
        End While
        Return flusso.ToArray()
    End Function

    ''' <summary>
    ''' Un file OLE (compound file, settori di 512 byte o, con spostamento 12, di 4096
    ''' byte) con il solo flusso \x05SummaryInformation, di 4096 byte cosi' da stare
    ''' nella catena principale.
    ''' </summary>
    Sub ScriviOle(percorso As String, parole As String, Optional spostamento As UShort = 9)
        Dim dimSettore = 1 << spostamento
        Dim flussoDati = InsiemeProprieta(parole, 4096)
        Dim settoriFlusso = flussoDati.Length \ dimSettore
        Dim fine As UInteger = &HFFFFFFFEUI, libero As UInteger = &HFFFFFFFFUI
        Dim uscita As New MemoryStream()
        Dim w As New BinaryWriter(uscita)
        ' intestazione
        w.Write(New Byte() {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1}) : w.Write(New Byte(15) {})
        w.Write(CUShort(&H3E)) : w.Write(If(dimSettore = 512, CUShort(3), CUShort(4))) : w.Write(CUShort(&HFFFE)) : w.Write(spostamento) : w.Write(CUShort(6))
        w.Write(New Byte(5) {}) : w.Write(If(dimSettore = 512, 0, 1)) : w.Write(1) : w.Write(1) : w.Write(0) : w.Write(4096)
        w.Write(fine) : w.Write(0) : w.Write(fine) : w.Write(0) : w.Write(0)
        For i = 1 To 108 : w.Write(libero) : Next
        w.Write(New Byte(dimSettore - 513) {})
        ' settore 0: la FAT
        w.Write(CUInt(&HFFFFFFFDL)) : w.Write(fine)
        For s = 0 To settoriFlusso - 1
            w.Write(If(s = settoriFlusso - 1, fine, CUInt(s + 3)))
        Next
        For i = settoriFlusso + 2 To dimSettore \ 4 - 1 : w.Write(libero) : Next
        ' settore 1: la directory con la radice e il flusso
        VoceDirectory(w, "Root Entry", 5, 1, fine, 0)
        VoceDirectory(w, ChrW(5) & "SummaryInformation", 2, libero, 2, flussoDati.Length)
        w.Write(New Byte(dimSettore - 257) {})
        w.Write(flussoDati)
        File.WriteAllBytes(percorso, uscita.ToArray())
    End Sub

    Private Sub VoceDirectory(w As BinaryWriter, nome As String, tipo As Byte, figlio As UInteger, primo As UInteger, dimensione As Long)
        Dim byteNome = Encoding.Unicode.GetBytes(nome)
        w.Write(byteNome) : w.Write(New Byte(63 - byteNome.Length) {})
        w.Write(CUShort(byteNome.Length + 2)) : w.Write(tipo) : w.Write(CByte(1))
        w.Write(&HFFFFFFFF) : w.Write(&HFFFFFFFF) : w.Write(figlio)
        w.Write(New Byte(35) {})
        w.Write(primo) : w.Write(dimensione)
    End Sub

    ''' <summary>Un pacchetto Open XML ridotto a docProps/core.xml.</summary>
    Sub ScriviOpenXml(percorso As String, parole As String)
        Using pacchetto = New Compression.ZipArchive(File.Create(percorso), Compression.ZipArchiveMode.Create)
            Using scrittore As New StreamWriter(pacchetto.CreateEntry("docProps/core.xml").Open())
                scrittore.Write("<?xml version=""1.0""?><cp:coreProperties xmlns:cp=""http://schemas.openxmlformats.org/package/2006/metadata/core-properties"" " &
                                "xmlns:dc=""http://purl.org/dc/elements/1.1/""><dc:title>t</dc:title><cp:keywords>" &
                                Security.SecurityElement.Escape(parole) & "</cp:keywords></cp:coreProperties>")
            End Using
        End Using
    End Sub

    ''' <summary>Un PDF minimo con le parole chiave nel dizionario informativo.</summary>
    Sub ScriviPdf(percorso As String, voceParole As String)
        File.WriteAllText(percorso, "%PDF-1.4" & vbLf & "1 0 obj << /Type /Catalog >> endobj" & vbLf &
                          "2 0 obj << /Title (t) /Keywords " & voceParole & " >> endobj" & vbLf &
                          "trailer << /Root 1 0 R /Info 2 0 R >>" & vbLf & "%%EOF", Encoding.GetEncoding(28591))
    End Sub

    ''' <summary>Un file di testo con il riepilogo nel flusso alternativo.</summary>
    Sub ScriviTesto(percorso As String, parole As String)
        File.WriteAllText(percorso, "testo")
        File.WriteAllBytes(percorso & ":" & ChrW(5) & "SummaryInformation", InsiemeProprieta(parole))
    End Sub

End Module
