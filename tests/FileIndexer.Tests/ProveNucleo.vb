Imports System.Threading

''' <summary>Le regole del nucleo su cui poggiano i lavori.</summary>
<TestFixture, NonParallelizable>
Public Class ProveNucleo

    <SetUp>
    Public Sub Prepara()
        DatabasePulito()
    End Sub

    ''' <summary>
    ''' Inserts rows straight through SQL so that Note and Contenuto can be preset, which
    ''' Archivio.InserisciFile does not allow.
    ''' </summary>
    Private Shared Sub Riga(nome As String, percorso As String, Optional note As String = Nothing, Optional contenuto As String = Nothing)
        Using cn = Db.Apri(), cmd = cn.CreateCommand()
            cmd.CommandText = "INSERT INTO FilePosition (NomeFile, Path, Note, Contenuto) VALUES (@n, @p, @o, @c)"
            cmd.Parameters.AddWithValue("@n", nome)
            cmd.Parameters.AddWithValue("@p", percorso)
            cmd.Parameters.AddWithValue("@o", note)
            cmd.Parameters.AddWithValue("@c", contenuto)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Sorted so that assertions do not depend on the order rows come back from the query.
    ''' </summary>
    Private Shared Function Percorsi(tabella As DataTable) As String()
        Return tabella.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Path"))).OrderBy(Function(p) p).ToArray()
    End Function

    <Test>
    Public Sub Archivio_RadiceDiUnitaESottoalbero()
        ' An empty string and a bare drive count as drive roots; a normal folder does not.
        Assert.That(Archivio.RadiceDiUnita(""), [Is].True)
        Assert.That(Archivio.RadiceDiUnita("C:"), [Is].True)
        Dim docs = Path.Combine(Path.GetTempPath(), "Docs")
        Assert.That(Archivio.RadiceDiUnita(docs), [Is].False)

        Riga("a.txt", Path.Combine(docs, "a.txt"))
        Riga("b.txt", Path.Combine(docs, "sotto", "b.txt"))
        Riga("c.txt", Path.Combine(docs & "2", "c.txt"))
        Riga("Docs", docs)
        ' The filter with a trailing separator matches a.txt and sotto/b.txt. It excludes
        ' Docs2/c.txt, which only shares the prefix, and the row whose path is docs itself.
        Assert.That(Percorsi(Archivio.Cerca("", "Tutti", 0, docs & Path.DirectorySeparatorChar)),
                    [Is].EqualTo({Path.Combine(docs, "a.txt"), Path.Combine(docs, "sotto", "b.txt")}))
        ' A drive root removes nothing. Removing docs deletes its 2 descendants, leaving c.txt and
        ' the Docs row: 2 records.
        Assert.That(Archivio.RimuoviSottoalbero("C:"), [Is].EqualTo(0))
        Assert.That(Archivio.RimuoviSottoalbero(docs), [Is].EqualTo(2))
        Assert.That(Archivio.ContaRecord(), [Is].EqualTo(2))
    End Sub

    <Test>
    Public Sub Archivio_CercaPerCampoAsteriscoELimite()
        Riga("preventivo.doc", "C:\A\preventivo.doc", note:="cliente rossi")
        Riga("fattura.pdf", "C:\A\fattura.pdf", contenuto:="rossi; marzo")
        Riga("rossi.txt", "C:\A\rossi.txt")
        ' "rossi" appears once in each field: the name of rossi.txt, the note of preventivo.doc
        ' and the content of fattura.pdf. The all-fields search finds 3.
        Assert.That(Archivio.Cerca("rossi", "NomeFile", 0).Rows.Count, [Is].EqualTo(1))
        Assert.That(Archivio.Cerca("rossi", "Note", 0).Rows.Count, [Is].EqualTo(1))
        Assert.That(Archivio.Cerca("rossi", "Contenuto", 0).Rows.Count, [Is].EqualTo(1))
        Assert.That(Archivio.Cerca("rossi", "Tutti", 0).Rows.Count, [Is].EqualTo(3))
        Assert.That(Archivio.Cerca("pre*doc", "NomeFile", 0).Rows.Count, [Is].EqualTo(1))
        ' With empty text all 3 rows match, and the limit 2 cuts the result to 2.
        Assert.That(Archivio.Cerca("", "NomeFile", 2).Rows.Count, [Is].EqualTo(2))
    End Sub

    <Test>
    Public Sub Percorsi_EstesoEUnisci()
        ' Local paths gain the \\?\ prefix and UNC paths become \\?\UNC\. Already-extended paths
        ' and relative paths come back unchanged.
        Assert.That(FileIndexer.Percorsi.Esteso("C:\Dati\a.txt"), [Is].EqualTo("\\?\C:\Dati\a.txt"))
        Assert.That(FileIndexer.Percorsi.Esteso("\\server\quota\a.txt"), [Is].EqualTo("\\?\UNC\server\quota\a.txt"))
        Assert.That(FileIndexer.Percorsi.Esteso("\\?\C:\a"), [Is].EqualTo("\\?\C:\a"))
        Assert.That(FileIndexer.Percorsi.Esteso("relativo\a"), [Is].EqualTo("relativo\a"))
        Dim dati = Path.Combine(Path.GetTempPath(), "Dati")
        ' Joining gives the same result whether or not the folder ends with a separator.
        Assert.That(FileIndexer.Percorsi.Unisci(dati & Path.DirectorySeparatorChar, "a.txt"), [Is].EqualTo(Path.Combine(dati, "a.txt")))
        Assert.That(FileIndexer.Percorsi.Unisci(dati, "a.txt"), [Is].EqualTo(Path.Combine(dati, "a.txt")))
    End Sub

    <Test>
    Public Sub Db_InizializzaAggiornaUnaTabellaVecchiaETieneLaGenerazione()
        Using cn = Db.Apri(), cmd = cn.CreateCommand()
            ' Rebuilds the table in an older layout without Contenuto and DataModifica, with one
            ' row, and sets the stored generation to 41.
            cmd.CommandText = "DROP TABLE FilePosition;" &
                "CREATE TABLE FilePosition (ID INTEGER PRIMARY KEY AUTOINCREMENT, NomeFile TEXT NOT NULL, Path TEXT NOT NULL, Note TEXT, Generazione INTEGER NOT NULL DEFAULT 0);" &
                "INSERT INTO FilePosition (NomeFile, Path, Note) VALUES ('a.txt', 'C:\a.txt', 'vecchia');" &
                "UPDATE Stato SET Valore = 41 WHERE Chiave = 'generazione';"
            cmd.ExecuteNonQuery()
        End Using
        Db.Inizializza()
        Dim riga = Archivio.Cerca("vecchia", "Note", 0).Rows(0)
        Assert.That(riga.Table.Columns.Contains("Contenuto") AndAlso riga.Table.Columns.Contains("DataModifica"), [Is].True)
        ' After initialisation the old row survives with the new columns, and the next generation
        ' continues from 41 to 42.
        Assert.That(Db.ProssimaGenerazione(), [Is].EqualTo(42))
    End Sub

    <Test>
    Public Sub Licenza_ProvaNuovaCodiceVuotoECodiceRifiutato()
        Assert.That(Licenza.Riverifica(), [Is].EqualTo(StatoLicenza.Prova))
        Assert.That(Licenza.GiorniRimanenti, [Is].EqualTo(30))
        Assert.That(Licenza.Utilizzabile, [Is].True)
        ' A blank code is rejected with a prompt, while a well-formed code reaches the substitute
        ' service and is refused.
        Assert.That(Licenza.Attiva("   "), [Is].EqualTo("Inserisci il codice di attivazione."))
        Assert.That(Licenza.Attiva("AAAA-BBBB-CCCC-DDDD-EEEE"), Does.StartWith("Servizio licenze di prova"))
        Assert.That(Licenza.Stato, [Is].EqualTo(StatoLicenza.Prova))
    End Sub

    <Test>
    Public Sub StatoServizio_ProvaInCorsoGiorniArrotondatiFineEOrologioIndietro()
        Dim adesso = Date.UtcNow
        ' The trial ends 1.25 days from now. Remaining days are rounded up to 2; two days later
        ' the trial is over, with 0 days.
        Dim stato As New StatoServizio With {.Stato = "prova", .OraServer = adesso, .FineProva = adesso.AddDays(1.25)}
        Assert.That(stato.ProvaInCorso(adesso), [Is].True)
        Assert.That(stato.GiorniRimastiA(adesso), [Is].EqualTo(2))
        Assert.That(stato.ProvaInCorso(adesso.AddDays(2)), [Is].False)
        Assert.That(stato.GiorniRimastiA(adesso.AddDays(2)), [Is].EqualTo(0))
        ' l'orologio del computer portato indietro non allunga la prova
        stato.OraServer = adesso.AddDays(3)
        Assert.That(stato.ProvaInCorso(adesso), [Is].False)
        Assert.That(New StatoServizio With {.Stato = "attiva"}.ProvaInCorso(adesso), [Is].False)
    End Sub

    <Test>
    Public Sub ClientLicenze_RifiutoDelServizioEServizioAssente()
        ' The client keeps its saved state in a fresh temporary folder, so no earlier state is
        ' read.
        Dim client As New ClientLicenze(Licenza.PRODOTTO, Path.Combine(NuovaCartella("client"), "stato.json"))
        Dim rifiuto = client.Registra(New DatiRegistrazione With {.Nome = "a", .Cognome = "b", .Email = "a@b.c", .Azienda = "d"})
        Assert.That(rifiuto.Ok, [Is].False)
        Assert.That(rifiuto.Raggiunto, [Is].True)
        Assert.That(rifiuto.Messaggio, Does.StartWith("Servizio licenze di prova"))

        Dim indirizzo = Environment.GetEnvironmentVariable("SOLLAZO_LICENZE_URL")
        Try
            ' Points the client at a local port where the service cannot be reached. The original
            ' value is restored in Finally, even if an assertion fails.
            Environment.SetEnvironmentVariable("SOLLAZO_LICENZE_URL", "http://127.0.0.1:9")
            Dim assente = client.Avvio("1.0", Nothing)
            Assert.That(assente.Raggiunto, [Is].False)
            Assert.That(assente.Messaggio, [Is].EqualTo("Servizio licenze non raggiungibile: controlla la connessione a Internet."))
            ' A failed contact saves no state.
            Assert.That(client.StatoSalvato(), [Is].Null)
        Finally
            Environment.SetEnvironmentVariable("SOLLAZO_LICENZE_URL", indirizzo)
        End Try
    End Sub

    <Test>
    Public Sub Registro_RuotaOltreDueMiB()
        Registro.Scrivi("prima riga")
        ' Fills the log with exactly 2 MiB, 2097152 bytes, so the next write triggers rotation.
        File.WriteAllText(Registro.Percorso, New String("x"c, 2 * 1024 * 1024))
        Registro.Scrivi("dopo la rotazione")
        ' The full file moves to ".1" intact, and the new log holds only the new line.
        Assert.That(New FileInfo(Registro.Percorso & ".1").Length, [Is].EqualTo(2 * 1024 * 1024))
        Assert.That(File.ReadAllText(Registro.Percorso), Does.Contain("dopo la rotazione").And.Length.LessThan(200))
    End Sub

    <Test>
    Public Sub EstrazioneContenuti_TettoDaMaxDocumentiPerScansione()
        ' La configurazione delle prove fissa MaxDocumentiPerScansione a 8.
        Dim cartella = NuovaCartella("tetto")
        ' Ten readable text files are indexed under a cap of 8 per scan.
        For i = 1 To 10
            Dim percorso = FileIndexer.Percorsi.Unisci(cartella, "nota" & i & ".txt")
            ScriviTesto(percorso, "parola" & i)
            Archivio.InserisciFile(percorso)
        Next
        Assert.That(EstrazioneContenuti.Esegui({cartella}, CancellationToken.None), [Is].EqualTo(8))
        ' The second run reads only the 2 files not read the first time.
        Assert.That(EstrazioneContenuti.Esegui({cartella}, CancellationToken.None), [Is].EqualTo(2))
    End Sub

    <Test>
    Public Sub Contenuto_ParoleChiaveDiOgniFormato()
        Dim cartella = NuovaCartella("formati")
        Dim percorso = Function(nome As String) Path.Combine(cartella, nome)
        ScriviOle(percorso("lettera.doc"), "contratto affitto")
        ScriviOle(percorso("conti.XLS"), "bilancio 2026")
        ScriviOle(percorso("settori4096.doc"), "versione quattro", 12)
        ScriviOpenXml(percorso("relazione.docx"), "riunione & verbale")
        ScriviOpenXml(percorso("tabella.xlsx"), "magazzino")
        ScriviPdf(percorso("manuale.pdf"), "(guida \(rapida\) utente)")
        ScriviPdf(percorso("esadecimale.pdf"), "<FEFF00630061006600E8>")
        ScriviTesto(percorso("appunti.txt"), "promemoria")
        ' Written with plain File.WriteAllText, unlike appunti.txt, this file yields Nothing;
        ' rotto.docx is not a zip and also yields Nothing.
        File.WriteAllText(percorso("senza.txt"), "niente")
        File.WriteAllText(percorso("rotto.docx"), "non e' uno zip")

        Assert.That(Contenuto.EstraiParoleChiave(percorso("lettera.doc")), [Is].EqualTo("contratto affitto"))
        Assert.That(Contenuto.EstraiParoleChiave(percorso("conti.XLS")), [Is].EqualTo("bilancio 2026"))
        Assert.That(Contenuto.EstraiParoleChiave(percorso("settori4096.doc")), [Is].EqualTo("versione quattro"))
        Assert.That(Contenuto.EstraiParoleChiave(percorso("relazione.docx")), [Is].EqualTo("riunione & verbale"))
        Assert.That(Contenuto.EstraiParoleChiave(percorso("tabella.xlsx")), [Is].EqualTo("magazzino"))
        ' Escaped parentheses in the PDF literal string are unescaped.
        Assert.That(Contenuto.EstraiParoleChiave(percorso("manuale.pdf")), [Is].EqualTo("guida (rapida) utente"))
        ' The hex-string form must decode to the text shown in the assertion.
        Assert.That(Contenuto.EstraiParoleChiave(percorso("esadecimale.pdf")), [Is].EqualTo("caf" & ChrW(&HE8)))
        Assert.That(Contenuto.EstraiParoleChiave(percorso("appunti.txt")), [Is].EqualTo("promemoria"))
        Assert.That(Contenuto.EstraiParoleChiave(percorso("senza.txt")), [Is].Null)
        Assert.That(Contenuto.EstraiParoleChiave(percorso("rotto.docx")), [Is].Null)
        ' Extension checks ignore case; .log is not supported.
        Assert.That(Contenuto.EstensioneSupportata("a.PDF") AndAlso Not Contenuto.EstensioneSupportata("a.log"), [Is].True)
    End Sub

    <Test>
    Public Sub Enumerazione_CartellaMancanteECartellaIlleggibile()
        ' A missing folder counts as complete, with no error and no files.
        Dim mancante = Enumerazione.Leggi(Path.Combine(NuovaCartella("leggi"), "manca"))
        Assert.That(mancante.Completa, [Is].True)
        Assert.That(mancante.Errore, [Is].EqualTo(0))
        Assert.That(mancante.FileTrovati, [Is].Empty)

        ' un collegamento che punta a se' stesso non si puo' aprire, nemmeno da amministratore
        Dim anello = Path.Combine(NuovaCartella("leggi"), "anello")
        ' Creates a symbolic link pointing at itself with ln, so reading it must report an
        ' incomplete listing with a non-zero error.
        Process.Start("ln", "-s """ & anello & """ """ & anello & """").WaitForExit()
        Dim illeggibile = Enumerazione.Leggi(anello)
        Assert.That(illeggibile.Completa, [Is].False)
        Assert.That(illeggibile.Errore, [Is].Not.EqualTo(0))
    End Sub

End Class
