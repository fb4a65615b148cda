Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text

''' <summary>
''' Parole chiave dei documenti: il contenuto che l'indice rende ricercabile.
'''
''' Si leggono dalle proprieta' del file, senza Office ne' altre API di Windows:
''' il riepilogo OLE dei documenti binari (.doc, .xls) e dei file di testo, le
''' proprieta' del pacchetto dei documenti Open XML (.docx, .xlsx), il dizionario
''' informativo dei PDF.
'''
''' Le funzioni sono chiamate da molti thread insieme e non tengono stato.
''' </summary>
Public Module Contenuto

    ''' <summary>Nome del flusso OLE che custodisce il riepilogo delle proprieta'.</summary>
    Private ReadOnly FLUSSO_RIEPILOGO As String = ChrW(5) & "SummaryInformation"

    ''' <summary>Identificativo della proprieta' Keywords nel riepilogo.</summary>
    Private Const PROPRIETA_PAROLE_CHIAVE As Integer = 5

    ''' <summary>Identificativo della proprieta' con la tabella codici delle stringhe.</summary>
    Private Const PROPRIETA_CODICI As Integer = 1

    Private Const TIPO_I2 As Integer = 2
    Private Const TIPO_LPSTR As Integer = &H1E
    Private Const TIPO_LPWSTR As Integer = &H1F

    Private Const SPAZIO_CORE As String = "http://schemas.openxmlformats.org/package/2006/metadata/core-properties"

    Private ReadOnly ESTENSIONI As String() = {".doc", ".docx", ".pdf", ".txt", ".xls", ".xlsx"}

    ''' <summary>
    ''' Se le parole chiave si leggono: la chiave EstrazioneContenuti della
    ''' configurazione la spegne con "false"; senza un valore valido resta attiva.
    ''' </summary>
    Public ReadOnly Property EstrazioneAttiva As Boolean
        Get
            Dim valore = ConfigurationManager.AppSettings("EstrazioneContenuti")
            Dim attiva As Boolean
            If Not String.IsNullOrWhiteSpace(valore) AndAlso Boolean.TryParse(valore.Trim(), attiva) Then Return attiva
            Return True
        End Get
    End Property

    ''' <summary>Se il formato del file e' fra quelli di cui si leggono le parole chiave.</summary>
    Public Function EstensioneSupportata(percorso As String) As Boolean
        If String.IsNullOrEmpty(percorso) Then Return False
        Dim estensione = percorso.Substring(Math.Max(0, percorso.LastIndexOf("."c)))
        Return ESTENSIONI.Contains(estensione, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Le parole chiave del documento, oppure Nothing quando il file non ne ha o non
    ''' si puo' leggere.
    ''' </summary>
    Public Function EstraiParoleChiave(percorso As String) As String
        If Not EstensioneSupportata(percorso) Then Return Nothing
        Dim esteso = Percorsi.Esteso(percorso)
        Dim testo As String
        Try
            Select Case percorso.Substring(percorso.LastIndexOf("."c)).ToLowerInvariant()
                Case ".doc", ".xls"
                    testo = DaRiepilogo(ArchivioOle.LeggiFlusso(File.ReadAllBytes(esteso), FLUSSO_RIEPILOGO))
                Case ".docx", ".xlsx"
                    testo = DaPacchetto(esteso)
                Case ".pdf"
                    testo = DaPdf(File.ReadAllBytes(esteso))
                Case Else
                    ' Un file di testo non ha proprieta' al suo interno: su NTFS il
                    ' riepilogo sta nel flusso alternativo del file, nello stesso formato.
                    Dim flusso = esteso & ":" & FLUSSO_RIEPILOGO
                    If Not File.Exists(flusso) Then Return Nothing
                    testo = DaRiepilogo(File.ReadAllBytes(flusso))
            End Select
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse
                                   TypeOf ex Is InvalidDataException OrElse TypeOf ex Is Xml.XmlException OrElse
                                   TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
            Return Nothing
        End Try
        If testo Is Nothing Then Return Nothing
        testo = testo.Trim(ChrW(0), " "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf)
        Return If(testo.Length = 0, Nothing, testo)
    End Function

    ''' <summary>
    ''' Legge la proprieta' Keywords da un flusso di proprieta' OLE: intestazione di 28
    ''' byte, quindi identificativo e posizione del primo insieme; nell'insieme, la
    ''' dimensione, il numero di proprieta' e le coppie identificativo-posizione.
    ''' </summary>
    Private Function DaRiepilogo(dati As Byte()) As String
        If dati Is Nothing OrElse dati.Length < 48 Then Return Nothing
        ' L'ordine dei byte e' sempre FFFE: i numeri sono little-endian.
        If BitConverter.ToUInt16(dati, 0) <> &HFFFE Then Return Nothing
        Dim inizio = BitConverter.ToInt32(dati, 44)
        If inizio < 0 OrElse inizio + 8 > dati.Length Then Return Nothing
        Dim quante = BitConverter.ToInt32(dati, inizio + 4)

        Dim codici = 1252
        Dim posParole = -1
        For i = 0 To quante - 1
            Dim voce = inizio + 8 + i * 8
            If voce + 8 > dati.Length Then Exit For
            Dim id = BitConverter.ToInt32(dati, voce)
            Dim pos = inizio + BitConverter.ToInt32(dati, voce + 4)
            If pos < inizio OrElse pos + 8 > dati.Length Then Continue For
            If id = PROPRIETA_CODICI AndAlso BitConverter.ToUInt16(dati, pos) = TIPO_I2 Then
                ' La tabella codici e' un intero a 16 bit senza segno: 1200 e' UTF-16.
                codici = BitConverter.ToUInt16(dati, pos + 4)
            ElseIf id = PROPRIETA_PAROLE_CHIAVE Then
                posParole = pos
            End If
        Next
        If posParole < 0 Then Return Nothing

        Dim tipo = BitConverter.ToUInt16(dati, posParole)
        Dim lunghezza = BitConverter.ToInt32(dati, posParole + 4)
        If tipo = TIPO_LPWSTR Then
            ' La lunghezza e' in caratteri, terminatore compreso.
            lunghezza = Math.Min(lunghezza * 2, dati.Length - posParole - 8)
            Return Encoding.Unicode.GetString(dati, posParole + 8, Math.Max(0, lunghezza))
        ElseIf tipo = TIPO_LPSTR Then
            ' La lunghezza e' in byte, terminatore compreso, nella tabella codici dell'insieme.
            lunghezza = Math.Min(lunghezza, dati.Length - posParole - 8)
            Dim codifica As Encoding
            Try
                codifica = If(codici = 1200, Encoding.Unicode, Encoding.GetEncoding(codici))
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
                codifica = Encoding.Default
            End Try
            Return codifica.GetString(dati, posParole + 8, Math.Max(0, lunghezza))
        End If
        Return Nothing
    End Function

    ''' <summary>L'elemento cp:keywords di docProps/core.xml nel pacchetto Open XML.</summary>
    Private Function DaPacchetto(percorso As String) As String
        Using flusso = File.OpenRead(percorso),
              pacchetto As New ZipArchive(flusso, ZipArchiveMode.Read)
            Dim voce = pacchetto.GetEntry("docProps/core.xml")
            If voce Is Nothing Then Return Nothing
            Using lettura = voce.Open()
                Dim documento = XDocument.Load(lettura)
                Dim parole = documento.Root?.Element(XName.Get("keywords", SPAZIO_CORE))
                Return parole?.Value
            End Using
        End Using
    End Function

    ''' <summary>
    ''' La voce /Keywords del dizionario informativo di un PDF, come stringa letterale
    ''' fra parentesi o esadecimale fra parentesi angolari. Conta l'ultima: gli
    ''' aggiornamenti di un PDF si accodano al file.
    ''' </summary>
    Private Function DaPdf(dati As Byte()) As String
        ' Latin-1 fa corrispondere ogni byte a un carattere, cosi' le posizioni restano quelle.
        Dim testo = Encoding.GetEncoding(28591).GetString(dati)
        If Not testo.StartsWith("%PDF", StringComparison.Ordinal) Then Return Nothing
        Dim pos = testo.LastIndexOf("/Keywords", StringComparison.Ordinal)
        If pos < 0 Then Return Nothing
        pos += "/Keywords".Length
        While pos < testo.Length AndAlso Char.IsWhiteSpace(testo(pos))
            pos += 1
        End While
        If pos >= testo.Length Then Return Nothing

        Dim byteStringa As New List(Of Byte)
        If testo(pos) = "("c Then
            Dim profondita = 0
            Dim i = pos + 1
            While i < testo.Length
                Dim c = testo(i)
                If c = "\"c AndAlso i + 1 < testo.Length Then
                    i += 1
                    Dim s = testo(i)
                    Select Case s
                        Case "n"c : byteStringa.Add(10)
                        Case "r"c : byteStringa.Add(13)
                        Case "t"c : byteStringa.Add(9)
                        Case "b"c : byteStringa.Add(8)
                        Case "f"c : byteStringa.Add(12)
                        Case ControlChars.Cr, ControlChars.Lf
                            ' a capo dopo la barra: la stringa prosegue sulla riga seguente
                            If s = ControlChars.Cr AndAlso i + 1 < testo.Length AndAlso testo(i + 1) = ControlChars.Lf Then i += 1
                        Case "0"c To "7"c
                            ' fino a tre cifre ottali
                            Dim valore = 0
                            Dim cifre = 0
                            While cifre < 3 AndAlso i < testo.Length AndAlso testo(i) >= "0"c AndAlso testo(i) <= "7"c
                                valore = valore * 8 + AscW(testo(i)) - AscW("0"c)
                                i += 1
                                cifre += 1
                            End While
                            i -= 1
                            byteStringa.Add(CByte(valore And &HFF))
                        Case Else
                            byteStringa.Add(CByte(AscW(s)))
                    End Select
                ElseIf c = "("c Then
                    profondita += 1
                    byteStringa.Add(CByte(AscW(c)))
                ElseIf c = ")"c Then
                    If profondita = 0 Then Exit While
                    profondita -= 1
                    byteStringa.Add(CByte(AscW(c)))
                Else
                    byteStringa.Add(CByte(AscW(c)))
                End If
                i += 1
            End While
        ElseIf testo(pos) = "<"c Then
            Dim fine = testo.IndexOf(">"c, pos)
            If fine < 0 Then Return Nothing
            Dim cifre = New String(testo.Substring(pos + 1, fine - pos - 1).Where(Function(c) Uri.IsHexDigit(c)).ToArray())
            ' Una cifra finale sola vale come seguita da zero.
            If cifre.Length Mod 2 = 1 Then cifre &= "0"
            For i = 0 To cifre.Length - 2 Step 2
                byteStringa.Add(Byte.Parse(cifre.Substring(i, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture))
            Next
        Else
            ' Un riferimento a un altro oggetto o un valore non di testo non si legge.
            Return Nothing
        End If

        Dim grezzi = byteStringa.ToArray()
        ' Una stringa con il segno FEFF e' UTF-16 big-endian; le altre sono PDFDocEncoding,
        ' che nei caratteri comuni coincide con Latin-1.
        If grezzi.Length >= 2 AndAlso grezzi(0) = &HFE AndAlso grezzi(1) = &HFF Then
            Return Encoding.BigEndianUnicode.GetString(grezzi, 2, grezzi.Length - 2)
        End If
        Return Encoding.GetEncoding(28591).GetString(grezzi)
    End Function

End Module
