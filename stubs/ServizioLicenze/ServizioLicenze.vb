' Sostituto del servizio licenze (stubs/): NON e' il servizio vero.
'
' Un piccolo server HTTP su 127.0.0.1 che risponde a ogni richiesta del client
' delle licenze (/api/installazioni/avvio, /api/attivazioni,
' /api/attivazioni/rilascio, /api/registrazioni) con un rifiuto: stato HTTP 403 e
' un corpo JSON con il testo "errore". Rifiuta sempre: non crea, non firma e non
' accetta alcuna licenza. Il programma va puntato qui con SOLLAZO_LICENZE_URL.
'
' Uso: mono ServizioLicenze.exe [prefisso]   (predefinito http://127.0.0.1:8479/)
Imports System.Net
Imports System.Text

Module ServizioLicenze

    Private Const RIFIUTO As String =
        "{""errore"":""Servizio licenze di prova: nessuna licenza viene rilasciata, nessuna registrazione viene accettata.""}"

    Sub Main(argomenti As String())
        Dim prefisso = If(argomenti.Length > 0, argomenti(0), "http://127.0.0.1:8479/")
        If Not prefisso.EndsWith("/") Then prefisso &= "/"
        Dim ascolto As New HttpListener()
        ascolto.Prefixes.Add(prefisso)
        ascolto.Start()
        Console.WriteLine("servizio licenze sostitutivo in ascolto su " & prefisso)
        Do
            Dim contesto = ascolto.GetContext()
            Try
                ' Il corpo della richiesta si legge per intero, poi si rifiuta.
                Using lettore As New IO.StreamReader(contesto.Request.InputStream, Encoding.UTF8)
                    lettore.ReadToEnd()
                End Using
                Console.WriteLine(contesto.Request.HttpMethod & " " & contesto.Request.Url.AbsolutePath & " -> 403")
                Dim corpo = Encoding.UTF8.GetBytes(RIFIUTO)
                contesto.Response.StatusCode = 403
                contesto.Response.ContentType = "application/json; charset=utf-8"
                contesto.Response.ContentLength64 = corpo.Length
                contesto.Response.OutputStream.Write(corpo, 0, corpo.Length)
                contesto.Response.Close()
            Catch ex As Exception
                Console.WriteLine("richiesta non servita: " & ex.Message)
            End Try
        Loop
    End Sub

End Module
