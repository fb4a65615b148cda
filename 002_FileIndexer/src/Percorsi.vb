''' <summary>
''' Costruzione dei percorsi Windows, compreso il supporto ai percorsi lunghi.
''' </summary>
Public Module Percorsi

    Private Const PREFISSO As String = "\\?\"
    Private Const PREFISSO_RETE As String = "\\?\UNC\"

    ''' <summary>
    ''' Rende esteso il percorso con il prefisso che supera la soglia classica di
    ''' 260 caratteri del sistema. Un percorso già esteso o relativo resta com'è.
    ''' </summary>
    Public Function Esteso(percorso As String) As String

        ' Nothing and empty strings come back unchanged. Paths already prefixed are never prefixed
        ' twice.
        If String.IsNullOrEmpty(percorso) OrElse percorso.StartsWith(PREFISSO, StringComparison.Ordinal) Then
            Return percorso
        End If

        If percorso.Length > 2 AndAlso percorso(0) = "\"c AndAlso percorso(1) = "\"c Then
            ' \\server\share\x becomes \\?\UNC\server\share\x, replacing the two leading
            ' backslashes.
            Return PREFISSO_RETE & percorso.Substring(2)
        End If

        ' C:\x becomes \\?\C:\x. Drive-relative forms such as C:x are left as they are.
        If percorso.Length > 2 AndAlso percorso(1) = ":"c AndAlso percorso(2) = "\"c Then
            Return PREFISSO & percorso
        End If

        Return percorso
    End Function

    ''' <summary>Unisce cartella e nome, senza raddoppiare il separatore finale della cartella.</summary>
    Public Function Unisci(cartella As String, nome As String) As String

        ' cartella must not be Nothing. An empty folder gives a leading separator: "" and "a.txt"
        ' yield "\a.txt" on Windows.
        If cartella.Length > 0 AndAlso cartella(cartella.Length - 1) = IO.Path.DirectorySeparatorChar Then
            Return cartella & nome
        End If

        Return cartella & IO.Path.DirectorySeparatorChar & nome
    End Function

End Module
