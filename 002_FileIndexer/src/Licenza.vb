Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Imports Microsoft.Win32

''' <summary>
''' Licenza d'uso: controllo del periodo di prova e attivazione della versione
''' completa.
'''
''' Lo stato della prova e della versione completa viene dal servizio licenze ed è
''' ricordato accanto al database. Il codice delle versioni precedenti, legato
''' all'identificativo del computer, resta valido anche senza servizio.
'''
''' Il codice attivato si conserva nel registro di Windows e in un file accanto al
''' database.
''' </summary>
Public Module Licenza

    ''' <summary>Durata del periodo di prova, in giorni.</summary>
    Public Const GIORNI_PROVA As Integer = 30

    ''' <summary>Prodotto della licenza, usato dal servizio che le rilascia.</summary>
    Public Const PRODOTTO As String = "fileindexer"

    Private Const CHIAVE_REGISTRO As String = "Software\SollaZo\FileIndexer"
    Private Const VALORE_CODICE As String = "codiceAttivazione"

    ' Alfabeto senza le cifre zero e uno e senza I e O: nessun carattere
    ' ambiguo nella trascrizione a mano.
    Private Const ALFABETO As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"

    ''' <summary>
    ''' HMAC key for the previous-version codes. Changing it invalidates every such code already
    ''' issued.
    ''' </summary>
    Private ReadOnly SEGRETO As Byte() = Encoding.UTF8.GetBytes("<segreto-di-attivazione>")
    Private ReadOnly _lucchetto As New Object()
    ''' <summary>
    ''' This field and the cached state below are read and written only under _lucchetto.
    ''' </summary>
    Private _client As ClientLicenze
    Private _statoCalcolato As Boolean
    Private _stato As StatoLicenza
    Private _giorniRimanenti As Integer
    Private _verificataOnline As Boolean
    Private _servizio As StatoServizio

    ''' <summary>Il client che interroga il servizio licenze, legato alla cartella del database.</summary>
    Public ReadOnly Property Client As ClientLicenze
        Get
            SyncLock _lucchetto
                If _client Is Nothing Then
                    Dim percorsoServizio = Path.Combine(Path.GetDirectoryName(Db.PercorsoDb),
                                                        "licenza-servizio.json")
                    _client = New ClientLicenze(PRODOTTO, percorsoServizio)
                End If
                Return _client
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Contatta il servizio licenze e ricalcola lo stato con quanto ha risposto.
    ''' Se il servizio non si raggiunge, resta lo stato conosciuto e il programma
    ''' continua.
    ''' </summary>
    Public Function ContattaServizio(versione As String) As EsitoServizio

        ' The service is called outside the lock, so a slow or unreachable service never blocks
        ' Verifica on other threads.
        Dim esito = Client.Avvio(versione, LeggiCodice())

        SyncLock _lucchetto

            ' Set only when the service answered, and never reset to False during the run.
            If esito.Raggiunto Then _verificataOnline = True

            ' Lo stato si ricalcola subito.
            _statoCalcolato = False
            Calcola()
        End SyncLock

        If esito.Raggiunto Then
            Registro.Scrivi("servizio licenze: " & Descrizione)
        Else
            Registro.Scrivi("servizio licenze non raggiungibile: " & esito.Messaggio)
        End If

        Return esito
    End Function

    ''' <summary>
    ''' Se nel corso di questa esecuzione il servizio ha davvero risposto.
    ''' </summary>
    Public ReadOnly Property VerificataOnline As Boolean
        Get
            SyncLock _lucchetto
                Return _verificataOnline
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Avviso del servizio da mostrare nella finestra principale, se uno è giunto.
    ''' </summary>
    Public ReadOnly Property Avviso As String
        Get
            ' Verifica runs first so that _servizio has been loaded before it is read.
            Verifica()
            SyncLock _lucchetto
                Return If(_servizio Is Nothing, Nothing, _servizio.Avviso)
            End SyncLock
        End Get
    End Property

    ''' <summary>Stato della licenza, determinato una sola volta.</summary>
    Public Function Verifica() As StatoLicenza

        SyncLock _lucchetto

            ' Calcola is always called with the lock held and is the only writer of the cached
            ' state.
            If Not _statoCalcolato Then Calcola()
            Return _stato
        End SyncLock
    End Function

    ''' <summary>
    ''' Ricalcola lo stato della licenza, per esempio dopo un'attivazione.
    ''' </summary>
    Public Function Riverifica() As StatoLicenza

        SyncLock _lucchetto

            _statoCalcolato = False
            Calcola()
            Return _stato
        End SyncLock
    End Function

    ''' <summary>Stato della licenza: è il modo in cui il resto del programma interroga.</summary>
    Public ReadOnly Property Stato As StatoLicenza
        Get
            Return Verifica()
        End Get
    End Property

    ''' <summary>Se il programma può essere utilizzato.</summary>
    Public ReadOnly Property Utilizzabile As Boolean
        Get
            ' Only an expired trial blocks use. Both Prova and Completa are usable.
            Return Verifica() <> StatoLicenza.ProvaScaduta
        End Get
    End Property

    ''' <summary>Giorni che restano della prova: zero fuori dalla prova.</summary>
    Public ReadOnly Property GiorniRimanenti As Integer
        Get
            Verifica()
            SyncLock _lucchetto
                Return _giorniRimanenti
            End SyncLock
        End Get
    End Property

    ''' <summary>Descrizione dello stato della licenza, da mostrare nel titolo e nell'informazione.</summary>
    Public ReadOnly Property Descrizione As String
        Get
            Select Case Verifica()

                Case StatoLicenza.Completa
                    Return "versione completa"

                Case StatoLicenza.ProvaScaduta
                    Return "versione dimostrativa scaduta"

                Case Else
                    ' In the trial Calcola guarantees at least 1 day, so zero is never shown here.
                    Dim giorni = GiorniRimanenti
                    If giorni = 1 Then
                        Return "versione dimostrativa, ultimo giorno"
                    End If
                    Return "versione dimostrativa, " & giorni.ToString(CultureInfo.InvariantCulture) & " giorni rimanenti"
            End Select
        End Get
    End Property

    Private Sub Calcola()

        ' The flag is set first so that every early Return leaves the state marked as computed.
        ' Days are reset so they read zero outside the trial.
        _statoCalcolato = True
        _giorniRimanenti = 0

        ' Il codice della versione precedente, legato a questo computer, basta da solo
        ' alla versione completa, anche senza servizio.
        If CodicePrecedenteValido(LeggiCodice()) Then
            _stato = StatoLicenza.Completa
            Return
        End If

        ' La prova si misura sull'orologio del computer.
        Dim oraUtc = DateTime.UtcNow

        ' Versione completa se il servizio la dichiara attiva e non scaduta.
        _servizio = Client.StatoSalvato()

        If _servizio IsNot Nothing AndAlso _servizio.Attiva Then
            ' No expiry date means no limit. An expiry equal to today still counts as active.
            If Not _servizio.ScadenzaLicenza.HasValue OrElse _servizio.ScadenzaLicenza.Value >= Date.Today Then
                _stato = StatoLicenza.Completa
                Return
            End If
        End If

        ' Nessuno stato salvato dal servizio: la prova ha ancora tutti i suoi giorni.
        If _servizio Is Nothing Then
            _giorniRimanenti = GIORNI_PROVA
            _stato = StatoLicenza.Prova
            Return
        End If

        If _servizio.ProvaInCorso(oraUtc) Then
            ' Clamped to 1..GIORNI_PROVA. A service figure of 45 gives 30, and 0 or less while the
            ' trial is in progress gives 1.
            _giorniRimanenti = Math.Max(1, Math.Min(GIORNI_PROVA, _servizio.GiorniRimastiA(oraUtc)))
            _stato = StatoLicenza.Prova
        Else
            ' Prova conclusa: il programma non parte.
            _stato = StatoLicenza.ProvaScaduta
        End If
    End Sub

    ''' <summary>
    ''' Attiva la versione completa: accetta anche il codice previsto dalle versioni
    ''' precedenti, così che chi l'ha possa continuare a usarlo. Ogni altro codice
    ''' passa per il servizio licenze.
    ''' </summary>
    ''' <returns>Il messaggio d'errore, oppure Nothing quando l'attivazione riesce.</returns>
    Public Function Attiva(codice As String) As String

        If String.IsNullOrWhiteSpace(codice) Then
            Return "Inserisci il codice di attivazione."
        End If

        ' Un codice che proviene da una versione precedente non passa per il servizio,
        ' che non lo conosce.
        If CodicePrecedenteValido(codice) Then

            ' Stored normalised, without dashes, spaces or characters outside ALFABETO.
            ScriviCodice(Normalizza(codice))

            Registro.Scrivi("licenza attivata su questo computer (codice della versione precedente)")

            ' Lo stato viene ricalcolato.
            Riverifica()

            Return Nothing
        End If

        ' The service's message becomes the error text unchanged.
        Dim esito = Client.Attiva(codice)

        If Not esito.Ok Then
            Return esito.Messaggio
        End If

        ' Stored only after the service has accepted the code, trimmed and uppercased.
        ScriviCodice(codice.Trim().ToUpperInvariant())

        ' Il servizio ha appena risposto: la verifica online è avvenuta.
        SyncLock _lucchetto
            _verificataOnline = True
        End SyncLock

        Registro.Scrivi("licenza attivata su questo computer")

        Riverifica()
        Return Nothing
    End Function

    ''' <summary>Il codice della versione precedente previsto per questo computer.</summary>
    Public Function CodiceAtteso() As String
        ' 20 characters in 5 groups of 4, such as ABCD-EFGH-JKLM-NPQR-STUV. The code depends on
        ' the machine identifier, so a code from another computer does not match.
        Return Gruppi(Impronta("attivazione:" & IdentificativoMacchina()), 5, 4)
    End Function

    ''' <summary>Se il codice immesso è quello previsto per il computer della versione precedente.</summary>
    Public Function CodicePrecedenteValido(codice As String) As Boolean

        If String.IsNullOrWhiteSpace(codice) Then Return False

        ' Both sides are normalised, so case, dashes and spaces do not affect the comparison.
        Return String.Equals(Normalizza(codice), Normalizza(CodiceAtteso()), StringComparison.Ordinal)
    End Function

    Private Function Normalizza(codice As String) As String

        Dim testo As New StringBuilder(32)
        Dim maiuscolo = codice.ToUpperInvariant()
        For Each carattere As Char In maiuscolo
            If ALFABETO.IndexOf(carattere) >= 0 Then testo.Append(carattere)
        Next

        Return testo.ToString()
    End Function

    Private Function IdentificativoMacchina() As String

        Try
            ' The 64-bit view lets a 32-bit process read the same MachineGuid as a 64-bit one.
            Using radice = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                Using chiave = radice.OpenSubKey("SOFTWARE\Microsoft\Cryptography", False)

                    If chiave IsNot Nothing Then
                        Dim guid = TryCast(chiave.GetValue("MachineGuid"), String)
                        If Not String.IsNullOrWhiteSpace(guid) Then Return guid.Trim()
                    End If
                End Using
            End Using
        Catch ex As Exception

        End Try

        ' With the machine name as fallback, renaming the computer changes the expected code.
        Return Environment.MachineName
    End Function

    Private Function Impronta(testo As String) As String

        Using firma = New HMACSHA256(SEGRETO)

            Dim digest = firma.ComputeHash(Encoding.UTF8.GetBytes(testo))

            Dim risultato As New StringBuilder(20)
            For i As Integer = 0 To 19
                ' 256 is a multiple of 32, so each digest byte maps evenly onto the 32 alphabet
                ' characters.
                risultato.Append(ALFABETO(digest(i) Mod ALFABETO.Length))
            Next

            Return risultato.ToString()
        End Using
    End Function

    Private Function Gruppi(testo As String, quanti As Integer, lunghezza As Integer) As String

        Dim parti(quanti - 1) As String
        For i = 0 To quanti - 1
            ' testo must hold at least quanti * lunghezza characters: 20 = 5 * 4 here.
            parti(i) = testo.Substring(i * lunghezza, lunghezza)
        Next

        Return String.Join("-", parti)
    End Function

    ''' <summary>Il codice attivato: dal registro di Windows, altrimenti dal file accanto al database.</summary>
    Private Function LeggiCodice() As String

        Try
            Using chiave = Registry.CurrentUser.OpenSubKey(CHIAVE_REGISTRO, False)

                If chiave IsNot Nothing Then
                    Dim testo = TryCast(chiave.GetValue(VALORE_CODICE), String)
                    ' The registry value wins. The file is read only when the value is missing,
                    ' blank or unreadable.
                    If Not String.IsNullOrWhiteSpace(testo) Then Return testo
                End If
            End Using
        Catch ex As Exception

        End Try

        Try
            Dim percorso = PercorsoFileLicenza()
            If File.Exists(percorso) Then Return File.ReadAllText(percorso).Trim()
        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    Private Sub ScriviCodice(codice As String)

        Try
            Using chiave = Registry.CurrentUser.CreateSubKey(CHIAVE_REGISTRO)

                ' CreateSubKey creates the key if needed. A registry failure is ignored and the
                ' file is still written.
                If chiave IsNot Nothing Then chiave.SetValue(VALORE_CODICE, codice, RegistryValueKind.String)
            End Using
        Catch ex As Exception

        End Try

        Try
            File.WriteAllText(PercorsoFileLicenza(), codice)
        Catch ex As Exception

            Registro.ScriviErrore("codice di attivazione non scritto accanto al database", ex)
        End Try
    End Sub

    Private Function PercorsoFileLicenza() As String
        Return Path.Combine(Path.GetDirectoryName(Db.PercorsoDb), "licenza.dat")
    End Function

End Module

''' <summary>Stato della licenza d'uso, come lo calcola <see cref="Licenza.Verifica"/>.</summary>
Public Enum StatoLicenza
    ''' <summary>Periodo di prova in corso.</summary>
    Prova
    ''' <summary>Versione completa attivata.</summary>
    Completa
    ''' <summary>Periodo di prova concluso: il programma non si usa.</summary>
    ProvaScaduta
End Enum
