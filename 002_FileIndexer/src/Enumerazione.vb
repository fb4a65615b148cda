Imports System.IO
Imports System.Runtime.InteropServices

Public Module Enumerazione

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Function FindFirstFileExW(modello As String, livello As Integer, ByRef dati As DATI_RICERCA, operazione As Integer, filtro As IntPtr, opzioni As Integer) As IntPtr
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Function FindNextFileW(maniglia As IntPtr, ByRef dati As DATI_RICERCA) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Function FindClose(maniglia As IntPtr) As Boolean
    End Function

    Private ReadOnly MANIGLIA_NON_VALIDA As IntPtr = New IntPtr(-1)

    Private Const ATTRIBUTO_CARTELLA As UInteger = &H10UI
    Private Const ATTRIBUTO_COLLEGAMENTO As UInteger = &H400UI
    Private Const TAG_GIUNZIONE As UInteger = &HA0000003UI
    Private Const TAG_COLLEGAMENTO As UInteger = &HA000000CUI
    Private Const ERRORE_FILE_INESISTENTE As Integer = 2
    Private Const ERRORE_PERCORSO_INESISTENTE As Integer = 3
    Private Const ERRORE_NESSUN_FILE As Integer = 18
    Private Const LIVELLO_ESSENZIALE As Integer = 1
    Private Const RICERCA_PER_NOME As Integer = 0
    Private Const BLOCCO_GRANDE As Integer = 2

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure DATI_RICERCA
        ''' <summary>
        ''' Field order and sizes must follow the native WIN32_FIND_DATAW layout, including size
        ''' high before low and the 260- and 14-character buffers. Reordering breaks the
        ''' marshalling.
        ''' </summary>
        Public Attributi As UInteger
        Public CreazioneBassa As UInteger
        Public CreazioneAlta As UInteger
        Public AccessoBasso As UInteger
        Public AccessoAlto As UInteger
        Public ScritturaBassa As UInteger
        Public ScritturaAlta As UInteger
        Public DimensioneAlta As UInteger
        Public DimensioneBassa As UInteger
        Public Riservato0 As UInteger
        Public Riservato1 As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public Nome As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)>
        Public NomeCorto As String
    End Structure

    ' Elenca il contenuto diretto di una cartella tramite FindFirstFileExW.
    ' Restituisce i file con le date di creazione e modifica e le
    ' sottocartelle, escluse giunzioni e collegamenti simbolici; non entra
    ' per ricorsione nelle sottocartelle.
    Public Function Leggi(cartella As String) As ContenutoCartella
        Dim risultato As New ContenutoCartella()
        Dim dati As New DATI_RICERCA()

        Dim maniglia = FindFirstFileExW(Percorsi.Unisci(Percorsi.Esteso(cartella), "*"),
                                        LIVELLO_ESSENZIALE, dati, RICERCA_PER_NOME, IntPtr.Zero, BLOCCO_GRANDE)
        If maniglia = MANIGLIA_NON_VALIDA Then
            Dim errore = Marshal.GetLastWin32Error()
            ' Una cartella o un percorso inesistente non è un errore: il
            ' contenuto è semplicemente vuoto.
            risultato.Completa = (errore = ERRORE_FILE_INESISTENTE OrElse errore = ERRORE_PERCORSO_INESISTENTE)
            ' Errore is 0 whenever Completa is True, including for a missing folder.
            risultato.Errore = If(risultato.Completa, 0, errore)
            Return risultato
        End If

        Try
            Do
                Dim nomeVoce = dati.Nome
                ' Continue Do jumps to the Loop While test, so FindNextFileW still advances past
                ' "." and "..".
                If nomeVoce = "." OrElse nomeVoce = ".." Then Continue Do

                If (dati.Attributi And ATTRIBUTO_CARTELLA) <> 0 Then
                    ' Giunzioni e collegamenti simbolici non vengono seguiti.
                    If Not Collegamento(dati) Then risultato.Sottocartelle.Add(Percorsi.Unisci(cartella, nomeVoce))
                Else
                    risultato.FileTrovati.Add(New VoceFile With {
                        .Percorso = Percorsi.Unisci(cartella, nomeVoce),
                        .Creazione = DaFileTime(dati.CreazioneAlta, dati.CreazioneBassa),
                        .Modifica = DaFileTime(dati.ScritturaAlta, dati.ScritturaBassa)
                    })
                End If
            Loop While FindNextFileW(maniglia, dati)

            ' The last error is read before the FindClose in Finally can overwrite it. Only 18
            ' means the listing reached its end. Any other code leaves Completa False with that
            ' code in Errore, while the entries already collected stay in the result.
            Dim fine = Marshal.GetLastWin32Error()
            risultato.Completa = (fine = ERRORE_NESSUN_FILE)
            risultato.Errore = If(risultato.Completa, 0, fine)
        Finally
            FindClose(maniglia)
        End Try
        Return risultato
    End Function

    ' Il FILETIME arriva come parte alta e parte bassa. Un valore nullo o
    ' non convertibile dà la data minima.
    Private Function DaFileTime(alta As UInteger, bassa As UInteger) As Date
        ' For example, alta 1 and bassa 5 give 4294967301. A value with the top bit set becomes
        ' negative and, like 0, returns Nothing, which for Date is Date.MinValue.
        Dim completo As Long = (CLng(alta) << 32) Or bassa
        If completo <= 0 Then Return Nothing
        Try
            Return DateTime.FromFileTimeUtc(completo).ToLocalTime()
        Catch ex As ArgumentOutOfRangeException
            Return Nothing
        End Try
    End Function

    ' Restituisce True se la voce è un punto di reparse di tipo giunzione
    ' o collegamento simbolico.
    Private Function Collegamento(ByRef dati As DATI_RICERCA) As Boolean
        If (dati.Attributi And ATTRIBUTO_COLLEGAMENTO) = 0 Then Return False
        ' Riservato0 carries the reparse tag only when the reparse-point attribute is set.
        ' Directories with any other tag are still listed as subfolders.
        Return (dati.Riservato0 = TAG_GIUNZIONE OrElse dati.Riservato0 = TAG_COLLEGAMENTO)
    End Function

End Module

''' <summary>File trovato in una cartella, con le date lette dall'elenco.</summary>
Public NotInheritable Class VoceFile
    Public Property Percorso As String
    Public Property Creazione As Date
    Public Property Modifica As Date
End Class

''' <summary>
''' Contenuto diretto di una cartella. Completa e' False quando l'elenco si e'
''' interrotto per un errore, il cui codice sta in Errore.
''' </summary>
Public NotInheritable Class ContenutoCartella
    Public Property Completa As Boolean
    Public Property Errore As Integer
    Public ReadOnly Property FileTrovati As New List(Of VoceFile)()
    Public ReadOnly Property Sottocartelle As New List(Of String)()
End Class
