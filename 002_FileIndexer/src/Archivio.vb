' Stores the indexer's data in SQLite: a list of root folders with an enabled flag (PathList) and
' one row per indexed file (FilePosition) holding name, full path, generation, dates, notes and
' extracted content. Every method opens its own connection through Db.Apri and disposes of it
' before returning, so calls share no connection or transaction. RimuoviSottoalbero,
' RimuoviNonVisti, ElencaDaEsaminare and the folder filter of Cerca all limit Path with the string
' range built by AggiungiIntervalloSottoalbero. InserisciFile stamps new rows with the
' 'generazione' value held in Stato, and RimuoviNonVisti deletes rows in a subtree whose
' generation is below a given one. Small data classes for a folder entry and for a service status
' reply follow the module.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO

Public Module Archivio
    ''' <summary>
    ''' TestoData pairs this layout with the invariant culture, so the stored text does not depend
    ''' on regional settings; because the layout is fixed-width, the stored strings also sort in
    ''' time order. Fractions of a second are dropped.
    ''' </summary>
    Public Const FORMATO_DATA As String = "yyyy-MM-dd HH:mm:ss"

    ''' <summary>
    ''' Returns every row, disabled ones included, sorted by path; any non-zero Attivo counts as
    ''' enabled.
    ''' </summary>
    Public Function CaricaPathList() As List(Of VocePercorso)
        Dim lista As New List(Of VocePercorso)()
        Using cn As SQLiteConnection = Db.Apri()
            Using cmd As SQLiteCommand = cn.CreateCommand()
                cmd.CommandText = "SELECT ID, Path, Attivo FROM PathList ORDER BY Path"
                Using lettore As SQLiteDataReader = cmd.ExecuteReader()
                    While lettore.Read()
                        lista.Add(New VocePercorso() With {
                                  .Id = lettore.GetInt64(0),
                                  .Percorso = lettore.GetString(1),
                                  .Attivo = lettore.GetInt64(2) <> 0})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Returns only enabled folders, as bare strings in path order, using the same non-zero rule as
    ''' CaricaPathList.
    ''' </summary>
    Public Function CaricaPercorsiAttivi() As List(Of String)
        Dim lista As New List(Of String)()
        Using cn As SQLiteConnection = Db.Apri()
            Using cmd As SQLiteCommand = cn.CreateCommand()
                cmd.CommandText = "SELECT Path FROM PathList WHERE Attivo <> 0 ORDER BY Path"
                Using lettore As SQLiteDataReader = cmd.ExecuteReader()
                    While lettore.Read()
                        lista.Add(lettore.GetString(0))
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' The insert and last_insert_rowid run as one batch on the same connection, which that
    ''' function needs because it reports the last insert of its own connection. The flag is stored
    ''' as 1 or 0.
    ''' </summary>
    Public Function InserisciPath(ByVal percorso As String, ByVal attivo As Boolean) As Long
        Using cn As SQLiteConnection = Db.Apri()
            Using cmd As SQLiteCommand = cn.CreateCommand()
                cmd.CommandText =
                    "INSERT INTO PathList (Path, Attivo) VALUES (@p, @a); SELECT last_insert_rowid();"
                cmd.Parameters.AddWithValue("@p", percorso)
                cmd.Parameters.AddWithValue("@a", If(attivo, 1, 0))
                Return Convert.ToInt64(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' An id that matches no row changes nothing and raises no error.
    ''' </summary>
    Public Sub AggiornaPath(ByVal id As Long, ByVal percorso As String, ByVal attivo As Boolean)
        Using cn As SQLiteConnection = Db.Apri()
            Using cmd As SQLiteCommand = cn.CreateCommand()
                cmd.CommandText = "UPDATE PathList SET Path = @p, Attivo = @a WHERE ID = @id"
                cmd.Parameters.AddWithValue("@p", percorso)
                cmd.Parameters.AddWithValue("@a", If(attivo, 1, 0))
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Only the folder entry goes; FilePosition rows under that folder are left in place.
    ''' </summary>
    Public Sub EliminaPath(ByVal id As Long)
        Using cn As SQLiteConnection = Db.Apri()
            Using cmd As SQLiteCommand = cn.CreateCommand()
                cmd.CommandText = "DELETE FROM PathList WHERE ID = @id"
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' DateTime.MinValue is the marker for an unknown date and is stored as NULL; any other value
    ''' becomes text in FORMATO_DATA.
    ''' </summary>
    Public Function TestoData(ByVal valore As DateTime) As Object
        If valore = DateTime.MinValue Then
            Return DBNull.Value
        End If
        Return valore.ToString(FORMATO_DATA, CultureInfo.InvariantCulture)
    End Function

    Public Function ContaRecord() As Long
        Using cn As SQLiteConnection = Db.Apri()
            Using cmd As SQLiteCommand = cn.CreateCommand()
                cmd.CommandText = "SELECT COUNT(*) FROM FilePosition"
                Return Convert.ToInt64(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Empties FilePosition only; PathList and Stato are not touched.
    ''' </summary>
    Public Sub SvuotaIndice()
        Using cn As SQLiteConnection = Db.Apri()
            Using cmd As SQLiteCommand = cn.CreateCommand()
                cmd.CommandText = "DELETE FROM FilePosition"
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns True only when a row was really added; INSERT OR IGNORE turns a constraint conflict
    ''' into a no-op that affects 0 rows. Generazione is read from Stato at insert time, and if the
    ''' 'generazione' key is missing the subquery yields NULL.
    ''' </summary>
    Public Function InserisciFile(ByVal percorso As String) As Boolean
        Using cn As SQLiteConnection = Db.Apri()
            Using cmd As SQLiteCommand = cn.CreateCommand()
                cmd.CommandText =
                    "INSERT OR IGNORE INTO FilePosition (NomeFile, Path, Generazione, DataCreazione, DataModifica) VALUES (@n, @p, (SELECT Valore FROM Stato WHERE Chiave = 'generazione'), @dc, @dm)"
                cmd.Parameters.AddWithValue("@n", Path.GetFileName(percorso))
                cmd.Parameters.AddWithValue("@p", percorso)
                Dim dataCreazione As DateTime = DateTime.MinValue
                Dim dataModifica As DateTime = DateTime.MinValue
                ' Reading the dates is best effort: any exception, or a file that does not exist,
                ' leaves both at MinValue, which are stored as NULL, and the row is still
                ' inserted.
                Try
                    ' The dates are read through Percorsi.Esteso(percorso), while Path stores the
                    ' string exactly as it was passed in.
                    Dim proprietà As New FileInfo(Percorsi.Esteso(percorso))
                    If proprietà.Exists Then
                        dataCreazione = proprietà.CreationTime
                        dataModifica = proprietà.LastWriteTime
                    End If
                Catch ex As Exception
                End Try
                cmd.Parameters.AddWithValue("@dc", TestoData(dataCreazione))
                cmd.Parameters.AddWithValue("@dm", TestoData(dataModifica))
                Return cmd.ExecuteNonQuery() > 0
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Matches the full path exactly and returns how many rows were deleted, 0 if none.
    ''' </summary>
    Public Function RimuoviFile(ByVal percorso As String) As Integer
        Using cn As SQLiteConnection = Db.Apri()
            Using cmd As SQLiteCommand = cn.CreateCommand()
                cmd.CommandText = "DELETE FROM FilePosition WHERE Path = @p"
                cmd.Parameters.AddWithValue("@p", percorso)
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Keeps only absolute paths. '_' matches one character, so '_:\%' keeps drive paths such as
    ''' "C:\x", and '\\%' keeps paths that start with two backslashes. Every other row is deleted.
    ''' </summary>
    Public Function RimuoviPercorsiRelativi() As Integer
        Using cn As SQLiteConnection = Db.Apri()
            Using cmd As SQLiteCommand = cn.CreateCommand()
                cmd.CommandText =
                    "DELETE FROM FilePosition WHERE Path NOT LIKE '_:\%' AND Path NOT LIKE '\\%'"
                ' The NOT LIKE tests run on every row of the table, with no range to narrow them,
                ' so the timeout is raised to 600 seconds.
                cmd.CommandTimeout = 600
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Roots are refused. A blank value, a bare drive or a share root is reported through
    ''' Registro.ScriviErrore and counted as 0 deletions, so one call cannot empty a whole drive's
    ''' entries. The guard also keeps Nothing away from AggiungiIntervalloSottoalbero.
    ''' </summary>
    Public Function RimuoviSottoalbero(ByVal cartella As String) As Integer
        If RadiceDiUnita(cartella) Then
            Registro.ScriviErrore("rifiutata la rimozione dell'intero ramo " & If(cartella, "<vuoto>") & " dall'indice", Nothing)
            Return 0
        End If
        Using cn As SQLiteConnection = Db.Apri()
            Using cmd As SQLiteCommand = cn.CreateCommand()
                cmd.CommandText = "DELETE FROM FilePosition WHERE Path >= @da AND Path < @a"
                AggiungiIntervalloSottoalbero(cmd, cartella)
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Deletes rows under cartella whose Generazione is below generazione. Rows with that
    ''' generation or later are kept, and so are rows whose Generazione is NULL, because comparing
    ''' NULL is never true. There is no root check here, and cartella must not be Nothing.
    ''' </summary>
    Public Function RimuoviNonVisti(ByVal cartella As String, ByVal generazione As Long) As Integer
        Using cn As SQLiteConnection = Db.Apri()
            Using cmd As SQLiteCommand = cn.CreateCommand()
                cmd.CommandText =
                    "DELETE FROM FilePosition WHERE Path >= @da AND Path < @a AND Generazione < @g"
                AggiungiIntervalloSottoalbero(cmd, cartella)
                cmd.Parameters.AddWithValue("@g", generazione)
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Counts as a root: a blank value; anything of two characters or fewer once trailing
    ''' separators are removed ("C:\" becomes "C:"); and a double-backslash path with at most two
    ''' non-empty segments. For example, "\\srv\share" has 2 segments and is a root, while
    ''' "\\srv\share\dir" has 3 and is not. Everything else returns False, including relative names
    ''' longer than two characters.
    ''' </summary>
    Public Function RadiceDiUnita(ByVal percorso As String) As Boolean
        If String.IsNullOrWhiteSpace(percorso) Then
            Return True
        End If
        Dim pulito As String = percorso.Trim().TrimEnd(Path.DirectorySeparatorChar)
        If pulito.Length <= 2 Then
            Return True
        End If
        If pulito.StartsWith("\\", StringComparison.Ordinal) Then
            Dim parti() As String = pulito.Substring(2).Split(Path.DirectorySeparatorChar)
            ' Empty segments from doubled or trailing separators are not counted.
            Dim conteggio As Integer = 0
            For Each parte As String In parti
                If parte.Length > 0 Then
                    conteggio = conteggio + 1
                End If
            Next
            Return conteggio <= 2
        End If
        Return False
    End Function

    ''' <summary>
    ''' Selects every path strictly below cartella by string range, from the separator to the
    ''' character right after it (on Windows '\' and ']'), so "C:\Docs" gives "&gt;= C:\Docs\"
    ''' and "&lt; C:\Docs]", which takes "C:\Docs\a.txt" but not "C:\Docs" itself or
    ''' "C:\Docs2\a.txt". This assumes a bytewise, case-sensitive comparison of Path. cartella
    ''' must not be Nothing.
    ''' </summary>
    Private Sub AggiungiIntervalloSottoalbero(ByVal cmd As SQLiteCommand, ByVal cartella As String)
        ' Removing trailing separators first makes "C:\Docs\" and "C:\Docs" give the same range.
        Dim base As String = cartella.TrimEnd(Path.DirectorySeparatorChar)
        cmd.Parameters.AddWithValue("@da", base & Path.DirectorySeparatorChar)
        cmd.Parameters.AddWithValue("@a", base & ChrW(AscW(Path.DirectorySeparatorChar) + 1))
    End Sub

    ''' <summary>
    ''' Builds the WHERE clause from up to two optional filters joined with AND: text in the chosen
    ''' field, and a folder subtree. Only fixed SQL fragments and the integer limit are concatenated
    ''' into the text; the search text and the folder go in as parameters.
    ''' </summary>
    Public Function Cerca(ByVal testo As String, ByVal campo As String, ByVal maxRighe As Integer,
                          Optional ByVal cartella As String = Nothing) As DataTable
        Dim comando As String = "SELECT ID, NomeFile, Path, Note, Contenuto, DataCreazione, DataModifica FROM FilePosition"
        Dim condizioni As New List(Of String)()
        Dim conTesto As Boolean = Not String.IsNullOrWhiteSpace(testo)
        If conTesto Then
            ' Any campo other than the three column names, Nothing included, searches all three
            ' columns with the same pattern.
            Select Case campo
                Case "NomeFile"
                    condizioni.Add("NomeFile LIKE @t")
                Case "Note"
                    condizioni.Add("Note LIKE @t")
                Case "Contenuto"
                    condizioni.Add("Contenuto LIKE @t")
                Case Else
                    condizioni.Add("(NomeFile LIKE @t OR Note LIKE @t OR Contenuto LIKE @t)")
            End Select
        End If
        Dim conCartella As Boolean = Not String.IsNullOrWhiteSpace(cartella)
        If conCartella Then
            condizioni.Add("Path >= @da AND Path < @a")
        End If
        If condizioni.Count > 0 Then
            comando = comando & " WHERE " & String.Join(" AND ", condizioni.ToArray())
        End If
        comando = comando & " ORDER BY NomeFile"
        ' A maxRighe of 0 or less means no LIMIT. A positive value caps the rows after sorting by
        ' NomeFile.
        If maxRighe > 0 Then
            comando = comando & " LIMIT " & maxRighe.ToString()
        End If
        Dim tabella As New DataTable("FilePosition")
        Using cn As SQLiteConnection = Db.Apri()
            Using cmd As SQLiteCommand = cn.CreateCommand()
                cmd.CommandText = comando
                If conTesto Then
                    ' The trimmed text is wrapped in % and each * becomes %, so "rep*fin" turns
                    ' into "%rep%fin%". A % or _ typed by the user also acts as a wildcard, and
                    ' SQLite's LIKE ignores case only for ASCII letters.
                    cmd.Parameters.AddWithValue("@t", "%" & testo.Trim().Replace("*", "%") & "%")
                End If
                If conCartella Then
                    AggiungiIntervalloSottoalbero(cmd, cartella.Trim())
                End If
                Using adattatore As SQLiteDataAdapter = New SQLiteDataAdapter(cmd)
                    adattatore.Fill(tabella)
                End Using
            End Using
        End Using
        Return tabella
    End Function

    ''' <summary>
    ''' Nothing stores NULL, which puts the file back on ElencaDaEsaminare's list; any string, even
    ''' an empty one, keeps it off. Returns True if a row with exactly that path existed.
    ''' </summary>
    Public Function AggiornaContenuto(ByVal percorso As String, ByVal parole As String) As Boolean
        Using cn As SQLiteConnection = Db.Apri()
            Using cmd As SQLiteCommand = cn.CreateCommand()
                cmd.CommandText = "UPDATE FilePosition SET Contenuto = @c WHERE Path = @p"
                cmd.Parameters.AddWithValue("@c", If(CObj(parole), DBNull.Value))
                cmd.Parameters.AddWithValue("@p", percorso)
                Return cmd.ExecuteNonQuery() > 0
            End Using
        End Using
    End Function

    Public Function ElencaDaEsaminare(ByVal cartella As String, ByVal estensioni As IEnumerable(Of String), ByVal maxRighe As Integer) As List(Of String)
        Dim risultato As New List(Of String)()
        Dim condizioni As New List(Of String)()
        Dim conta As Integer = 0
        For Each estensione As String In estensioni
            condizioni.Add("Path LIKE @e" & conta.ToString())
            conta = conta + 1
        Next
        If condizioni.Count = 0 Then
            Return risultato
        End If
        Using cn As SQLiteConnection = Db.Apri()
            Using cmd As SQLiteCommand = cn.CreateCommand()
                cmd.CommandText =
                    "SELECT Path FROM FilePosition WHERE Path >= @da AND Path < @a AND Contenuto IS NULL AND (" &
                    String.Join(" OR ", condizioni.ToArray()) & ") LIMIT " & Math.Max(1, maxRighe).ToString()
                AggiungiIntervalloSottoalbero(cmd, cartella)
                conta = 0
                For Each estensione As String In estensioni
                    cmd.Parameters.AddWithValue("@e" & conta.ToString(), "%" & estensione)
                    conta = conta + 1
                Next
                Using lettore As SQLiteDataReader = cmd.ExecuteReader()
                    While lettore.Read()
                        risultato.Add(lettore.GetString(0))
                    End While
                End Using
            End Using
        End Using
        Return risultato
    End Function

    ''' <summary>
    ''' Nothing clears the note to NULL; an id with no row changes nothing.
    ''' </summary>
    Public Sub AggiornaNota(ByVal id As Long, ByVal nota As String)
        Using cn As SQLiteConnection = Db.Apri()
            Using cmd As SQLiteCommand = cn.CreateCommand()
                cmd.CommandText = "UPDATE FilePosition SET Note = @n WHERE ID = @id"
                cmd.Parameters.AddWithValue("@n", If(CObj(nota), DBNull.Value))
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Module

''' <summary>Cartella dell'elenco PathList: la spunta dice se la scansione la comprende.</summary>
Public NotInheritable Class VocePercorso
    Public Property Id As Long
    ''' <summary>
    ''' The empty default makes a new entry display as empty text rather than Nothing.
    ''' </summary>
    Public Property Percorso As String = ""
    Public Property Attivo As Boolean

    ' L'elenco delle cartelle nella finestra mostra il percorso.
    Public Overrides Function ToString() As String
        Return Percorso
    End Function
End Class

''' <summary>
''' Holds a service status reply. Attiva, ProvaInCorso and GiorniRimastiA compare Stato with the
''' exact lowercase strings "attiva" and "prova".
''' </summary>
Public NotInheritable Class StatoServizio
    Public Property Prodotto As String = ""
    Public Property IdMacchina As String = ""
    Public Property Stato As String = ""
    Public Property OraServer As DateTime
    Public Property InizioProva As DateTime
    Public Property FineProva As DateTime
    Public Property GiorniRimasti As Integer
    ''' <summary>
    ''' These strings and ScadenzaLicenza have no initializer, so they stay Nothing until set,
    ''' unlike the first three strings, which start empty.
    ''' </summary>
    Public Property Intestatario As String
    Public Property ScadenzaLicenza As DateTime?
    Public Property CodiceFinale As String
    Public Property UrlAssistente As String
    Public Property Avviso As String

    Public ReadOnly Property Attiva() As Boolean
        Get
            Return Stato = "attiva"
        End Get
    End Property

    Public Function ProvaInCorso(ByVal adessoUtc As DateTime) As Boolean
        ' Uses the later of the caller's time and OraServer, so a clock running behind the server
        ' time does not lengthen the trial; the comparison ignores DateTime.Kind.
        Dim adessoServer As DateTime = If(adessoUtc > OraServer, adessoUtc, OraServer)
        Return Stato = "prova" AndAlso adessoServer < FineProva
    End Function

    Public Function GiorniRimastiA(ByVal adessoUtc As DateTime) As Integer
        Dim adessoServer As DateTime = If(adessoUtc > OraServer, adessoUtc, OraServer)
        ' Partial days round up: 2.1 days left gives 3, 0.2 gives 1, and any time past FineProva
        ' gives a negative value that Math.Max turns into 0.
        Return Math.Max(0, CInt(Math.Ceiling((FineProva - adessoServer).TotalDays)))
    End Function
End Class

''' <summary>
''' Stato has no initializer and may be Nothing, while Messaggio starts as an empty string.
''' </summary>
Public NotInheritable Class EsitoServizio
    Public Property Ok As Boolean
    Public Property Raggiunto As Boolean
    Public Property Messaggio As String = ""
    Public Property Stato As StatoServizio
End Class
