' Runs the HTTP client against an HttpListener the test hosts on a free local port. A background
' thread accepts requests one at a time, records each one's method and path, headers and body in a
' queue, then answers by path: a fixed binary body, a UTF-8 text, an echo of the body size with
' status 201, or a long slow body meant to be cancelled. The synchronous test drives file and
' memory requests and failures and checks what the server recorded through Derniere; the
' asynchronous test follows progress and cancellation through the TransfertTerminer event.
Imports System.Net
Imports System.Threading
Imports Syvivex.Fonctions

''' <summary>
''' HTTP job against a server the test runs itself on 127.0.0.1 (HttpListener).
''' </summary>
Public Class HttpTests
    Implements IDisposable

    Private ReadOnly _Serveur As New HttpListener
    Private ReadOnly _Url As String
    ''' <summary>
    ''' Filled by the server thread and read by the test thread, hence a concurrent queue.
    ''' </summary>
    Private ReadOnly _Recues As New Concurrent.ConcurrentQueue(Of Tuple(Of String, NameValueCollection, Byte()))
    ''' <summary>
    ''' 5000 bytes from a repeating 0 to 240 pattern, used both as a download body and as an upload
    ''' body.
    ''' </summary>
    Private ReadOnly _Contenu As Byte() = Enumerable.Range(0, 5000).Select(Function(i) CByte(i Mod 241)).ToArray()
    ' Two-byte characters after one single byte: most reads end inside a character.
    Private ReadOnly _Texte As String = "a" & String.Concat(Enumerable.Repeat("éèà", 2000))

    Public Sub New()
        _Url = "http://127.0.0.1:" & PortLibre() & "/"
        _Serveur.Prefixes.Add(_Url)
        _Serveur.Start()
        ' Background, so a thread still blocked in GetContext cannot keep the test process alive.
        Dim Fil As New Thread(AddressOf Servir) With {.IsBackground = True}
        Fil.Start()
    End Sub

    Private Sub Servir()
        While _Serveur.IsListening
            Dim Contexte As HttpListenerContext
            Try
                ' GetContext throws once Dispose closes the listener, which ends the thread.
                Contexte = _Serveur.GetContext()
            Catch
                Return
            End Try
            Dim Corps As New MemoryStream
            ' The body is read in full before recording, so the third item holds the whole upload.
            Contexte.Request.InputStream.CopyTo(Corps)
            ' Recorded before answering, so once the client has its response the request is
            ' already in the queue for Derniere.
            _Recues.Enqueue(Tuple.Create(Contexte.Request.HttpMethod & " " & Contexte.Request.Url.AbsolutePath, Contexte.Request.Headers, Corps.ToArray()))
            Try
                Select Case Contexte.Request.Url.AbsolutePath
                    Case "/fichier"
                        Contexte.Response.ContentLength64 = _Contenu.Length
                        Contexte.Response.OutputStream.Write(_Contenu, 0, _Contenu.Length)
                    Case "/texte"
                        ' No Content-Length is set, so the text arrives without a declared length.
                        Dim Reponse As Byte() = Text.Encoding.UTF8.GetBytes(_Texte)
                        Contexte.Response.OutputStream.Write(Reponse, 0, Reponse.Length)
                    Case "/echo"
                        Contexte.Response.StatusCode = 201
                        Dim Reponse As Byte() = Text.Encoding.UTF8.GetBytes("reçu " & Corps.Length)
                        Contexte.Response.OutputStream.Write(Reponse, 0, Reponse.Length)
                    Case "/long"
                        ' 10 MB announced, sent slowly: only a cancellation ends it early.
                        Contexte.Response.ContentLength64 = 10000000
                        For i = 1 To 1000
                            ' 1000 blocks of 10000 bytes with 5 ms pauses take at least 5 seconds,
                            ' longer than the 4 seconds the cancellation test allows.
                            Contexte.Response.OutputStream.Write(New Byte(9999) {}, 0, 10000)
                            Thread.Sleep(5)
                        Next
                End Select
                ' Paths not listed get an empty response with the default status.
                Contexte.Response.Close()
            Catch
                ' The client cancelled.
            End Try
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Serveur.Close()
    End Sub

    Private Function Derniere() As Tuple(Of String, NameValueCollection, Byte())
        ' Requests are served one at a time, so the last queued entry is the latest request.
        Return _Recues.Last()
    End Function

    <Fact>
    Public Sub GetAndPostSynchronously()
        ' The three header properties are checked below on what the server received.
        Dim Client As New HTTP With {.EnteteAccept = "text/plain", .EnteteContentType = "application/octet-stream", .EnteteAutorisation = "Basic c3l2aXZleDpzZWNyZXQ="}
        Dim Resultat As HTTP.ResultatEventArgs = Nothing
        AddHandler Client.TransfertTerminer, Sub(s, e) Resultat = e
        Dim Dossier As String = DossierTemporaire()

        Dim Fichier As String = Path.Combine(Dossier, "reponse.bin")
        ' With a file path the body goes to the file and Reponse stays empty.
        Client.Requete("GET", _Url & "fichier", Fichier)
        Assert.Equal(HttpStatusCode.OK, Resultat.Code)
        Assert.Equal("", Resultat.Reponse)
        Assert.Equal(_Contenu, File.ReadAllBytes(Fichier))
        ' A synchronous request has finished by the time Requete returns.
        Assert.False(Client.TransfertEnCours)

        Client.Requete("GET", _Url & "texte")
        ' The text must come back whole even though reads split its two-byte characters.
        Assert.Equal(_Texte, Resultat.Reponse)

        Dim Donnees As Byte() = Enumerable.Range(0, 2500).Select(Function(i) CByte(i Mod 7)).ToArray()
        Client.Requete("POST", _Url & "echo", Donnees)
        Assert.Equal(HttpStatusCode.Created, Resultat.Code)
        Assert.Equal("reçu 2500", Resultat.Reponse)
        Assert.Equal("POST /echo", Derniere().Item1)
        Assert.Equal(Donnees, Derniere().Item3)
        Assert.Equal("text/plain", Derniere().Item2("Accept"))
        Assert.Equal("application/octet-stream", Derniere().Item2("Content-Type"))
        Assert.Equal("Basic c3l2aXZleDpzZWNyZXQ=", Derniere().Item2("Authorization"))

        Dim Envoye As String = Path.Combine(Dossier, "corps.bin")
        File.WriteAllBytes(Envoye, _Contenu)
        ' The upload comes from Envoye and the response is written to Fichier, replacing the
        ' earlier download.
        Client.Requete("POST", _Url & "echo", Fichier, Envoye)
        Assert.Equal(_Contenu, Derniere().Item3)
        Assert.Equal("reçu 5000", File.ReadAllText(Fichier))

        ' A refused connection, or a response that cannot be written, ends without a code.
        Client.Requete("GET", "http://127.0.0.1:1/")
        Assert.Null(Resultat.Code)
        ' /dev/full rejects every write, so saving the body fails and Code is Nothing.
        Client.Requete("GET", _Url & "fichier", "/dev/full")
        Assert.Null(Resultat.Code)
    End Sub

    <Fact>
    Public Sub AsynchronousProgressAndCancellation()
        ' True makes Requete return at once, with completion reported through TransfertTerminer.
        Dim Client As New HTTP(True)
        ' An AutoResetEvent clears itself after each wait, so each WaitOne below sees only its own
        ' request's completion.
        Dim Fin As New AutoResetEvent(False)
        Dim Resultat As HTTP.ResultatEventArgs = Nothing
        Dim Progressions As New List(Of Integer)
        Dim Annuler As Boolean = False
        AddHandler Client.TransfertTerminer, Sub(s, e)
                                                 Resultat = e
                                                 Fin.Set()
                                             End Sub
        AddHandler Client.ProgressionTransfert, Sub(s, e)
                                                    Progressions.Add(e.Pourcentage)
                                                    ' AnnulerTransfert is called from inside the
                                                    ' progress handler.
                                                    If Annuler Then Client.AnnulerTransfert()
                                                End Sub

        Client.Requete("GET", _Url & "fichier")
        Assert.True(Client.TransfertEnCours)
        Assert.True(Fin.WaitOne(10000))
        Assert.Equal(HttpStatusCode.OK, Resultat.Code)
        ' Without a file the bytes come back decoded as UTF-8, invalid sequences included,
        ' matching GetString on the same bytes.
        Assert.Equal(Text.Encoding.UTF8.GetString(_Contenu), Resultat.Reponse)
        Assert.Equal(100, Progressions.Last())
        ' Progress is reported in steps of ten and ends at 100.
        Assert.All(Progressions, Sub(p) Assert.Equal(0, p Mod 10))

        Annuler = True
        Dim Debut As Date = Date.Now
        Client.Requete("GET", _Url & "long")
        Assert.True(Fin.WaitOne(10000))
        Assert.True(Resultat.TransfertAnnule)
        Assert.Equal("", Resultat.Reponse)
        ' Ending well under the 5 seconds the long body needs shows the transfer stopped early.
        Assert.True((Date.Now - Debut).TotalSeconds < 4)

        ' The next request is not cancelled by the previous one.
        Annuler = False
        Client.Requete("GET", _Url & "fichier")
        Assert.True(Fin.WaitOne(10000))
        ' TransfertAnnule is set afresh for each request.
        Assert.False(Resultat.TransfertAnnule)
        Assert.Equal(HttpStatusCode.OK, Resultat.Code)
    End Sub

End Class
