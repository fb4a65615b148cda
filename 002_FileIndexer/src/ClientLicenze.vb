Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' Dati inseriti nel modulo di registrazione.
''' </summary>
Public NotInheritable Class DatiRegistrazione
    Public Property Nome As String = ""
    Public Property Cognome As String = ""
    Public Property Email As String = ""
    Public Property Azienda As String = ""
    Public Property Cellulare As String = ""
    Public Property AccettaPrivacy As Boolean
    Public Property AccettaGdpr As Boolean
    Public Property ConsensoMarketing As Boolean
End Class

''' <summary>
''' Client del servizio licenze: avvia, attiva e rilascia l'installazione
''' su questa macchina e registra il cliente. Le risposte arrivano firmate
''' dal servizio e sono verificate con la chiave pubblica di questo
''' assembly; l'ultima fotografia valida viene salvata su file.
''' </summary>
Public NotInheritable Class ClientLicenze

    ''' <summary>
    ''' Chiave pubblica corrispondente alla chiave privata che firma le
    ''' fotografie dello stato.
    ''' </summary>
    Public Const CHIAVE_PUBBLICA As String =
        "UaAnUbLFIwjNGawZ03kV7k7A4muh5ZwQ6mwPVk0EONMGQUNew0D5oyfrTCSa947+zTZZWCkwODht9co2cqYhsA=="

    ''' <summary>Indirizzo predefinito del servizio di licenze.</summary>
    Public Const URL_PREDEFINITO As String = "https://licenze.sollazo.example:479"

    Private Const ATTESA_MS As Integer = 15000

    Private ReadOnly _prodotto As String
    Private ReadOnly _fileStato As String

    Private Shared ReadOnly Json As New JavaScriptSerializer

    Sub New(prodotto As String, fileStato As String)
        _prodotto = prodotto
        _fileStato = fileStato
    End Sub

    ''' <summary>
    ''' Indirizzo del servizio: la variabile d'ambiente
    ''' <c>SOLLAZO_LICENZE_URL</c>, quindi il valore <c>Url</c> nel
    ''' Registro, altrimenti <see cref="URL_PREDEFINITO"/>.
    ''' </summary>
    Public Shared ReadOnly Property UrlServizio As String
        Get
            Dim url As String = Environment.GetEnvironmentVariable("SOLLAZO_LICENZE_URL")
            If String.IsNullOrWhiteSpace(url) Then
                Try
                    ' The 64-bit registry view makes a 32-bit process read the same key as a
                    ' 64-bit one.
                    Using radice = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
                        Using chiave = radice.OpenSubKey("SOFTWARE\SollaZo\Licenze")
                            url = TryCast(chiave?.GetValue("Url"), String)
                        End Using
                    End Using
                Catch ex As Exception When TypeOf ex Is SecurityException OrElse
                                           TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is IOException
                    'registro non leggibile: resta l'indirizzo predefinito
                End Try
            End If
            If String.IsNullOrWhiteSpace(url) Then url = URL_PREDEFINITO
            Return url.Trim().TrimEnd("/"c)
        End Get
    End Property

    ''' <summary>
    ''' Identificativo stabile della macchina: i sedici byte iniziali della
    ''' SHA-256 del prefisso piu' il MachineGuid (o il nome del computer),
    ''' in esadecimale minuscolo.
    ''' </summary>
    Public Shared ReadOnly Property IdMacchina As String
        Get
            Dim guid As String = Nothing
            Try
                Using radice = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
                    Using chiave = radice.OpenSubKey("SOFTWARE\Microsoft\Cryptography")
                        guid = TryCast(chiave?.GetValue("MachineGuid"), String)
                    End Using
                End Using
            Catch ex As Exception When TypeOf ex Is SecurityException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is IOException
                'nessuna lettura possibile: resta la variante senza MachineGuid
            End Try
            If String.IsNullOrWhiteSpace(guid) Then guid = Environment.MachineName
            Using sah = SHA256.Create()
                ' Trimming and lowercasing keep the id the same whatever the case of
                ' MachineGuid. Sixteen bytes give 32 hex characters.
                Return BitConverter.ToString(sah.ComputeHash(Encoding.UTF8.GetBytes("SollaZo|" & guid.Trim().ToLowerInvariant())), 0, 16).Replace("-", "").ToLowerInvariant()
            End Using
        End Get
    End Property

    ''' <summary>Segnala al servizio l'avvio dell'installazione su questa macchina.</summary>
    Public Function Avvio(versione As String, codice As String) As EsitoServizio
        Return ChiamataFirmata("/api/installazioni/avvio", New Dictionary(Of String, Object) From {
            {"prodotto", _prodotto},
            {"idMacchina", IdMacchina},
            {"nomeComputer", Environment.MachineName},
            {"versione", versione},
            {"codice", If(String.IsNullOrWhiteSpace(codice), Nothing, codice.Trim())}})
    End Function

    ''' <summary>Lega il codice a questa macchina.</summary>
    Public Function Attiva(codice As String) As EsitoServizio
        Return ChiamataFirmata("/api/attivazioni", New Dictionary(Of String, Object) From {
            {"prodotto", _prodotto},
            {"codice", codice.Trim()},
            {"idMacchina", IdMacchina},
            {"nomeComputer", Environment.MachineName}})
    End Function

    ''' <summary>Sgancia il codice da questa macchina e, se riesce, ripete l'avvio.</summary>
    Public Function Rilascia(codice As String) As EsitoServizio
        Dim esito = Chiamata("/api/attivazioni/rilascio", New Dictionary(Of String, Object) From {
            {"prodotto", _prodotto},
            {"codice", codice.Trim()},
            {"idMacchina", IdMacchina}})
        ' The result of the follow-up start is discarded. The caller gets the release result,
        ' and the saved snapshot may have been refreshed by the start.
        If esito.Ok Then Avvio(Nothing, Nothing)
        Return esito
    End Function

    ''' <summary>
    ''' Registra il cliente presso il servizio. Questa chiamata non attiva
    ''' nulla: l'esito porta solo il messaggio.
    ''' </summary>
    Public Function Registra(dati As DatiRegistrazione) As EsitoServizio
        Return Chiamata("/api/registrazioni", New Dictionary(Of String, Object) From {
            {"prodotto", _prodotto},
            {"nome", dati.Nome.Trim()},
            {"cognome", dati.Cognome.Trim()},
            {"email", dati.Email.Trim()},
            {"azienda", dati.Azienda.Trim()},
            {"cellulare", If(String.IsNullOrWhiteSpace(dati.Cellulare), Nothing, dati.Cellulare.Trim())},
            {"accettaPrivacy", dati.AccettaPrivacy},
            {"accettaGdpr", dati.AccettaGdpr},
            {"consensoMarketing", dati.ConsensoMarketing},
            {"idMacchina", IdMacchina}})
    End Function

    ''' <summary>
    ''' Ultima fotografia firmata salvata da <see cref="Avvio"/> o
    ''' <see cref="Attiva"/>; Nothing se il file manca o non verifica.
    ''' </summary>
    Public Function StatoSalvato() As StatoServizio
        Try
            If Not File.Exists(_fileStato) Then Return Nothing
            ' The file is verified again on every read, so an edited file gives Nothing.
            Return LeggiFirmato(File.ReadAllText(_fileStato, Encoding.UTF8))
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Chiamata con risposta firmata: la risposta si accetta solo se
    ''' <see cref="LeggiFirmato"/> la verifica. La fotografia sostituisce
    ''' quella salvata solo se <c>oraServer</c> e' maggiore o uguale.
    ''' </summary>
    Private Function ChiamataFirmata(percorso As String, corpo As Dictionary(Of String, Object)) As EsitoServizio
        Dim testo As String = Nothing
        Dim esito = Chiamata(percorso, corpo, testo)
        If Not esito.Ok Then Return esito
        Dim nuovo = LeggiFirmato(testo)
        If nuovo Is Nothing Then
            ' The service was reached but the reply did not verify, so Ok stays False and
            ' nothing is saved.
            Return New EsitoServizio With {.Raggiunto = True, .Messaggio = "Risposta del servizio licenze non valida."}
        End If
        Dim salvato = StatoSalvato()
        ' Replace the saved snapshot only when this reply's server time is not earlier, so an
        ' older reply that arrives late cannot roll the state back. An equal time still
        ' rewrites the file. The raw signed text is stored, not the parsed state, so it can be
        ' verified again each time it is read.
        If salvato Is Nothing OrElse nuovo.OraServer >= salvato.OraServer Then Salva(testo)
        esito.Stato = nuovo
        Return esito
    End Function

    ''' <summary>Chiamata senza canale firmato: l'esito porta solo il messaggio.</summary>
    Private Function Chiamata(percorso As String, corpo As Dictionary(Of String, Object)) As EsitoServizio
        Dim testo As String = Nothing
        Return Chiamata(percorso, corpo, testo)
    End Function

    Private Function Chiamata(percorso As String, corpo As Dictionary(Of String, Object), ByRef testo As String) As EsitoServizio
        Try
            Dim richiesta = DirectCast(WebRequest.Create(UrlServizio & percorso), HttpWebRequest)
            richiesta.Method = "POST"
            richiesta.ContentType = "application/json; charset=utf-8"
            richiesta.Accept = "application/json"
            richiesta.Timeout = ATTESA_MS
            richiesta.ReadWriteTimeout = ATTESA_MS
            ' GetEntryAssembly can be Nothing, and then the agent ends in "/" with no version.
            richiesta.UserAgent = _prodotto & "/" & Assembly.GetEntryAssembly()?.GetName().Version?.ToString()
            Dim [byte] = Encoding.UTF8.GetBytes(Json.Serialize(corpo))
            Using flusso = richiesta.GetRequestStream()
                flusso.Write([byte], 0, [byte].Length)
            End Using
            Using risposta = DirectCast(richiesta.GetResponse(), HttpWebResponse)
                testo = LeggiTesto(risposta)
            End Using
            Return New EsitoServizio With {.Ok = True, .Raggiunto = True, .Messaggio = Messaggio(testo, "messaggio")}
        Catch ex As WebException When ex.Response IsNot Nothing
            Using risposta = DirectCast(ex.Response, HttpWebResponse)
                Dim descrizione = Messaggio(LeggiTesto(risposta), "errore")
                ' Messaggio returns "" when the field is missing and Nothing when it is not a
                ' string. This check covers both cases.
                If String.IsNullOrEmpty(descrizione) Then descrizione = "Il servizio licenze ha risposto con l'errore " & CInt(risposta.StatusCode) & "."
                Return New EsitoServizio With {.Raggiunto = True, .Messaggio = descrizione}
            End Using
        Catch ex As Exception When TypeOf ex Is WebException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is NotSupportedException
            Return New EsitoServizio With {.Messaggio = "Servizio licenze non raggiungibile: controlla la connessione a Internet."}
        End Try
    End Function

    Private Shared Function LeggiTesto(risposta As HttpWebResponse) As String
        Using lettore As New StreamReader(risposta.GetResponseStream(), Encoding.UTF8)
            Return lettore.ReadToEnd()
        End Using
    End Function

    Private Shared Function Messaggio(testo As String, campo As String) As String
        Try
            Dim dizionario = Json.Deserialize(Of Dictionary(Of String, Object))(testo)
            Dim valore As Object = Nothing
            If dizionario IsNot Nothing AndAlso dizionario.TryGetValue(campo, valore) Then
                Return TryCast(valore, String)
            End If
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException
            'un messaggio illeggibile cade nel messaggio generico del chiamante
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Apre e verifica una risposta firmata; Nothing se non e' autentica.
    ''' Due controlli: la firma sul testo originale e l'identita' (prodotto
    ''' e macchina) dentro il dato firmato.
    ''' </summary>
    Private Function LeggiFirmato(testo As String) As StatoServizio
        Try
            Dim busta = Json.Deserialize(Of Dictionary(Of String, Object))(testo)
            Dim datiTesto = TryCast(busta?("dati"), String)
            Dim firma = TryCast(busta?("firma"), String)
            If datiTesto Is Nothing OrElse firma Is Nothing Then Return Nothing
            Dim pubblica = Convert.FromBase64String(CHIAVE_PUBBLICA)
            ' The key must decode to 64 bytes on P-256: the first 32 are X and the next 32 are
            ' Y.
            Using verificatore = ECDsa.Create(New ECParameters With {
                .Curve = ECCurve.NamedCurves.nistP256,
                .Q = New ECPoint With {.X = pubblica.Take(32).ToArray(), .Y = pubblica.Skip(32).Take(32).ToArray()}})
                ' The signature covers the UTF-8 bytes of the "dati" string exactly as
                ' received. That is why "dati" travels as a string, not as a nested object,
                ' and why it is parsed only after the check passes.
                Dim firmaValida = verificatore.VerifyData(Encoding.UTF8.GetBytes(datiTesto),
                                                          Convert.FromBase64String(firma),
                                                          HashAlgorithmName.SHA256)
                If Not firmaValida Then Return Nothing
            End Using
            Dim dati = Json.Deserialize(Of Dictionary(Of String, Object))(datiTesto)
            ' Some fields are required. If oraServer, inizioProva or fineProva is missing,
            ' DataUtc gets Nothing and throws. A missing giorniRimasti key throws
            ' KeyNotFoundException. Both are caught below and the whole reply counts as
            ' invalid. A null giorniRimasti becomes 0.
            Dim stato As New StatoServizio With {
                .Prodotto = Campo(dati, "prodotto"),
                .IdMacchina = Campo(dati, "idMacchina"),
                .Stato = Campo(dati, "stato"),
                .OraServer = DataUtc(Campo(dati, "oraServer")),
                .InizioProva = DataUtc(Campo(dati, "inizioProva")),
                .FineProva = DataUtc(Campo(dati, "fineProva")),
                .GiorniRimasti = Convert.ToInt32(If(dati("giorniRimasti"), 0), CultureInfo.InvariantCulture),
                .Intestatario = Campo(dati, "intestatario"),
                .CodiceFinale = Campo(dati, "codiceFinale"),
                .UrlAssistente = Campo(dati, "urlAssistente"),
                .Avviso = Campo(dati, "avviso")}
            Dim scadenza = Campo(dati, "scadenzaLicenza")
            If Not String.IsNullOrEmpty(scadenza) Then
                ' Any other format throws FormatException and rejects the whole reply.
                stato.ScadenzaLicenza = Date.ParseExact(scadenza, "yyyy-MM-dd", CultureInfo.InvariantCulture)
            End If
            ' A reply with a valid signature for another product or another machine is still
            ' rejected. A state file copied from a different computer therefore never verifies
            ' here.
            If stato.Prodotto <> _prodotto OrElse stato.IdMacchina <> IdMacchina Then Return Nothing
            Return stato
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException OrElse
                                   TypeOf ex Is FormatException OrElse TypeOf ex Is KeyNotFoundException OrElse
                                   TypeOf ex Is CryptographicException OrElse
                                   TypeOf ex Is InvalidCastException
            Return Nothing
        End Try
    End Function

    Private Shared Function Campo(dati As Dictionary(Of String, Object), nome As String) As String
        Dim valore As Object = Nothing
        If dati.TryGetValue(nome, valore) AndAlso valore IsNot Nothing Then
            Return Convert.ToString(valore, CultureInfo.InvariantCulture)
        End If
        Return Nothing
    End Function

    Private Shared Function DataUtc(testo As String) As Date
        ' A value with an offset is converted to UTC, and one without an offset is taken as
        ' UTC. The result has Kind Utc.
        Return Date.Parse(testo, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal)
    End Function

    Private Sub Salva(testo As String)
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(_fileStato))
            ' No byte order mark, so the file holds exactly the reply text.
            File.WriteAllText(_fileStato, testo, New UTF8Encoding(False))
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            'salvataggio non riuscito: resta la fotografia precedente
        End Try
    End Sub
End Class

''' <summary>
''' Lettura dei flussi di un file OLE (formato CFB/compound file, usato
''' dai documenti Office binari) senza dipendere da Office.
''' </summary>
Friend Module ArchivioOle

    ' intestazione di 512 byte; in essa i primi 109 indirizzi del DIFAT
    Private Const INTESTAZIONE As Integer = 512
    Private Const DIFAT_NELL_INTESTAZIONE As Integer = 109
    Private Const VOCE_FLUSSO As Byte = 2   ' tipo oggetto di un flusso
    Private Const VOCE_RADICE As Byte = 5   ' tipo oggetto della voce radice
    Private ReadOnly FIRMA As Byte() = {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1}

    ''' <summary>
    ''' True se il buffer e' lungo almeno 1024 byte e i primi otto byte
    ''' sono la firma del formato OLE/CFB.
    ''' </summary>
    Friend Function SembraOle(dati As Byte()) As Boolean
        ' Header fields are read up to byte 512, so shorter buffers are rejected before any
        ' read.
        If dati Is Nothing OrElse dati.Length < 1024 Then Return False
        For i As Integer = 0 To FIRMA.Length - 1
            If dati(i) <> FIRMA(i) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Legge il primo flusso con uno dei nomi indicati. Nothing se il
    ''' formato non e' OLE, se l'intestazione non torna o se il flusso non
    ''' c'e'.
    ''' </summary>
    Friend Function LeggiFlusso(dati As Byte(), ParamArray nomi As String()) As Byte()
        If Not SembraOle(dati) Then Return Nothing

        ' grandezza dei settori e dei mini-settori
        Dim dimSettore As Integer = 1 << BitConverter.ToUInt16(dati, 30)
        Dim dimMini As Integer = 1 << BitConverter.ToUInt16(dati, 32)
        ' The header stores a power of two. A shift of 9 gives 512, and a shift of 12 gives
        ' 4096.
        If dimSettore < 128 OrElse dimSettore > 65536 Then Return Nothing
        If dimMini < 16 OrElse dimMini > dimSettore Then Return Nothing

        Dim primoDirectory As Integer = BitConverter.ToInt32(dati, 48)
        Dim sogliaMini As Integer = BitConverter.ToInt32(dati, 56)
        Dim primoMiniFat As Integer = BitConverter.ToInt32(dati, 60)
        Dim primoDifat As Integer = BitConverter.ToInt32(dati, 68)

        Dim fat As List(Of Integer) = LeggiFat(dati, dimSettore, primoDifat)
        If fat.Count = 0 Then Return Nothing

        ' The chain that starts at header offset 48 is read as the directory.
        Dim directory As Byte() = LeggiCatena(dati, CInt(OffsetSettore(0, dimSettore)), fat, primoDirectory, -1, dimSettore)
        If directory Is Nothing OrElse directory.Length < 128 Then Return Nothing

        Dim primoRadice As Integer = -1
        Dim dimRadice As Long = -1
        Dim primoFlusso As Integer = -1
        Dim dimFlusso As Long = 0

        For p As Integer = 0 To directory.Length - 128 Step 128
            ' Directory entries are 128 bytes each: type at 66, first sector at 116, size at
            ' 120. Only the first matching stream is kept. The root values come from the last
            ' root entry seen.
            Dim tipo As Byte = directory(p + 66)
            If tipo = VOCE_RADICE Then
                primoRadice = BitConverter.ToInt32(directory, p + 116)
                dimRadice = BitConverter.ToInt64(directory, p + 120)
            ElseIf tipo = VOCE_FLUSSO AndAlso primoFlusso < 0 Then
                Dim nome As String = NomeVoce(directory, p)
                For Each n As String In nomi
                    If String.Equals(nome, n, StringComparison.OrdinalIgnoreCase) Then
                        primoFlusso = BitConverter.ToInt32(directory, p + 116)
                        dimFlusso = BitConverter.ToInt64(directory, p + 120)
                        Exit For
                    End If
                Next
            End If
        Next
        ' A stream with size zero is treated as not found.
        If primoFlusso < 0 OrElse dimFlusso <= 0 Then Return Nothing

        ' A stream cannot be longer than the file. The cap also keeps the later CInt of the
        ' length in range.
        If dimFlusso > dati.Length Then dimFlusso = dati.Length

        ' The threshold comes from header offset 56. Streams at least that long are read from
        ' the main sector chain, and shorter ones from the mini stream.
        If dimFlusso >= sogliaMini Then
            ' flusso normale nella catena principale dei settori
            Return LeggiCatena(dati, CInt(OffsetSettore(0, dimSettore)), fat, primoFlusso, dimFlusso, dimSettore)
        End If

        If primoRadice < 0 Then Return Nothing

        ' flusso corto: il flusso della radice, la tabella dei mini-settori
        ' e il flusso stesso letto a mini-settori
        Dim minifat As List(Of Integer) = LeggiCatenaInteri(dati, fat, primoMiniFat, dimSettore)
        ' Root size 0 means the whole chain is read without trimming.
        Dim miniFlusso As Byte() = LeggiCatena(dati, CInt(OffsetSettore(0, dimSettore)), fat, primoRadice, If(dimRadice > 0, dimRadice, -1L), dimSettore)
        If miniFlusso Is Nothing OrElse minifat.Count = 0 Then Return Nothing

        ' Mini sectors are counted from the start of the mini stream, which has no header, so
        ' the base offset is 0.
        Return LeggiCatena(miniFlusso, 0, minifat, primoFlusso, dimFlusso, dimMini)
    End Function

    ''' <summary>
    ''' Ricostruisce la FAT: raccoglie gli indirizzi dei suoi settori
    ''' dall'intestazione e dalla catena DIFAT, quindi ne legge le voci.
    ''' </summary>
    Private Function LeggiFat(dati As Byte(), dimSettore As Integer, primoDifat As Integer) As List(Of Integer)
        Dim primi As New List(Of Integer)

        ' la FAT non puo' occupare piu' settori di quanti ne contenga il file
        Dim maxSettori As Integer = Math.Max(0, (dati.Length - INTESTAZIONE) \ dimSettore)

        ' indirizzi contenuti direttamente nell'intestazione
        For i As Integer = 0 To DIFAT_NELL_INTESTAZIONE - 1
            ' The 109 header entries start at byte 76 and end exactly at 512. Negative values
            ' are free or end markers and are skipped.
            Dim p As Integer = BitConverter.ToInt32(dati, 76 + i * 4)
            If p >= 0 AndAlso primi.Count < maxSettori Then primi.Add(p)
        Next

        Dim perSettore As Integer = dimSettore \ 4
        Dim difat As Integer = primoDifat
        Dim settoriDifat As Integer = 0
        Dim visitati As New HashSet(Of Integer)

        ' The visited set stops DIFAT chains that loop. The counters bound chains that never
        ' end.
        While difat >= 0 AndAlso settoriDifat < 100000 AndAlso settoriDifat < maxSettori AndAlso visitati.Add(difat)
            Dim inizio As Long = OffsetSettore(difat, dimSettore)
            If inizio < 0 OrElse inizio + dimSettore > dati.Length Then Exit While
            ' The last integer of each DIFAT sector links to the next one. A 512-byte sector
            ' therefore holds 127 addresses plus one link.
            For i As Integer = 0 To perSettore - 2
                Dim v As Integer = BitConverter.ToInt32(dati, CInt(inizio) + i * 4)
                If v >= 0 AndAlso primi.Count < maxSettori Then primi.Add(v)
            Next
            difat = BitConverter.ToInt32(dati, CInt(inizio) + (perSettore - 1) * 4)
            settoriDifat += 1
        End While

        Dim fat As New List(Of Integer)(primi.Count * perSettore)
        For Each settore As Integer In primi
            Dim inizio As Long = OffsetSettore(settore, dimSettore)
            ' Reading stops at the first sector outside the file, and the FAT entries after it
            ' are lost.
            If inizio < 0 Then Exit For
            If inizio + dimSettore > dati.Length Then Exit For
            For i As Integer = 0 To perSettore - 1
                fat.Add(BitConverter.ToInt32(dati, CInt(inizio) + i * 4))
            Next
        Next
        Return fat
    End Function

    ''' <summary>
    ''' Legge una catena di settori e la restituisce come elenco di interi
    ''' a 32 bit.
    ''' </summary>
    Private Function LeggiCatenaInteri(dati As Byte(), fat As List(Of Integer), primo As Integer, dimSettore As Integer) As List(Of Integer)
        Dim byteCatena As Byte() = LeggiCatena(dati, CInt(OffsetSettore(0, dimSettore)), fat, primo, -1, dimSettore)
        Dim valori As New List(Of Integer)
        If byteCatena Is Nothing Then Return valori
        ' Trailing bytes that do not fill a whole integer are ignored.
        For i As Integer = 0 To byteCatena.Length - 4 Step 4
            valori.Add(BitConverter.ToInt32(byteCatena, i))
        Next
        Return valori
    End Function

    ''' <summary>
    ''' Cammina su una catena di blocchi a partire dal primo: la tabella
    ''' dice dov'e' il successivo, gli offset vengono calcolati sulla
    ''' grandezza del blocco. Se la dimensione e' positiva il risultato
    ''' viene accorciato a quella lunghezza.
    ''' </summary>
    Private Function LeggiCatena(sorgente As Byte(), baseOffset As Integer, tabella As List(Of Integer), primo As Integer,
                                 dimensione As Long, dimBlocco As Integer) As Byte()
        If primo < 0 Then Return Nothing
        Using out As New IO.MemoryStream()
            Dim s As Integer = primo
            Dim blocchi As Integer = 0
            ' A negative entry ends the chain. The block counter stops chains that loop,
            ' because a valid chain visits no block more than once.
            While s >= 0 AndAlso s < tabella.Count AndAlso blocchi <= tabella.Count
                Dim inizio As Long = baseOffset + CLng(s) * dimBlocco
                If inizio < 0 OrElse inizio >= sorgente.Length Then Exit While
                ' The last block may be cut short by the end of the source.
                Dim n As Integer = CInt(Math.Min(CLng(dimBlocco), sorgente.Length - inizio))
                out.Write(sorgente, CInt(inizio), n)
                ' Stop once enough bytes have been read. The surplus of the last block is
                ' trimmed below.
                If dimensione > 0 AndAlso out.Length >= dimensione Then Exit While
                s = tabella(s)
                blocchi += 1
            End While
            Dim risultato As Byte() = out.ToArray()
            If dimensione > 0 AndAlso dimensione < risultato.Length Then
                Dim accorciato(0 To CInt(dimensione) - 1) As Byte
                Array.Copy(risultato, accorciato, CInt(dimensione))
                Return accorciato
            End If
            Return risultato
        End Using
    End Function

    Private Function OffsetSettore(settore As Integer, dimSettore As Integer) As Long
        If settore < 0 Then Return -1
        ' Sector 0 starts right after the header, which is padded to a whole sector: 512
        ' bytes with 512-byte sectors, 4096 with 4096-byte ones. With 512-byte sectors,
        ' sector 3 starts at 512 + 3 * 512 = 2048.
        Return Math.Max(INTESTAZIONE, dimSettore) + CLng(settore) * dimSettore
    End Function

    ''' <summary>
    ''' Nome di una voce della directory: stringa UTF-16 di al piu' 64
    ''' byte, con la lunghezza in byte (terminatore incluso) alla posizione 64.
    ''' </summary>
    Private Function NomeVoce(directory As Byte(), posizione As Integer) As String
        Dim lungBytes As Integer = BitConverter.ToUInt16(directory, posizione + 64)
        ' The length includes the two-byte terminator. "Root Entry" (10 characters) is stored
        ' as 22 bytes, of which 20 are read.
        If lungBytes <= 2 OrElse lungBytes > 64 Then Return String.Empty
        Return Encoding.Unicode.GetString(directory, posizione, lungBytes - 2)
    End Function

End Module
