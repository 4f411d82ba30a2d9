' Runs the FTP client against a real server process started for each test. The constructor takes a
' free port, starts the server with write access over a scratch root holding a depot folder, and
' waits until it accepts TCP connections; Dispose kills it. Results arrive through the
' ResultatCommande event, so the Resultat helper subscribes, starts the operation, blocks until
' the event fires and unsubscribes. One test covers testing, uploading, downloading, refused
' logins and listing-line parsing; the other cancels a two-file batch during each kind of
' transfer.
Imports System.Net
Imports System.Threading
Imports Syvivex.Fonctions

''' <summary>
''' FTP job against Debian's pyftpdlib server, started on 127.0.0.1 over a scratch folder.
''' </summary>
Public Class FtpTests
    Implements IDisposable

    Private ReadOnly _Serveur As Process
    Private ReadOnly _Racine As String = DossierTemporaire()
    Private ReadOnly _Port As Integer

    Public Sub New()
        _Port = PortLibre()
        Directory.CreateDirectory(Path.Combine(_Racine, "depot"))
        ' -w grants write permission and -u/-P set the one account the tests log in with; the
        ' scratch folder is the server root.
        _Serveur = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & _Port & " -d " & _Racine & " -w -u syvivex -P secret") With {.UseShellExecute = False, .RedirectStandardError = True})
        ' The server needs a moment to bind, so the constructor blocks until a TCP connect
        ' succeeds and no test races the startup.
        Assert.True(Attendre(Function()
                                 Try
                                     Using Essai As New Sockets.TcpClient("127.0.0.1", _Port)
                                         Return True
                                     End Using
                                 Catch
                                     Return False
                                 End Try
                             End Function))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' WaitForExit after Kill makes sure the process is gone before the next test starts its
        ' own.
        _Serveur.Kill()
        _Serveur.WaitForExit()
    End Sub

    ''' <summary>Starts an operation and waits for its ResultatCommande.</summary>
    Private Shared Function Resultat(Client As FTP, Operation As Action) As Tuple(Of Integer, String)
        ' Set by the handler; the caller waits on it for up to 30 seconds.
        Dim Fin As New ManualResetEvent(False)
        Dim Obtenu As Tuple(Of Integer, String) = Nothing
        Dim Gestionnaire As FTP.ResultatCommandeEventHandler = Sub(Code, Reponse)
                                                                   Obtenu = Tuple.Create(Code, Reponse)
                                                                   Fin.Set()
                                                               End Sub
        ' Subscribing before Operation runs means a result raised at once, even on the calling
        ' thread, is not missed.
        AddHandler Client.ResultatCommande, Gestionnaire
        Operation()
        Assert.True(Fin.WaitOne(30000))
        ' Removing the handler keeps later operations on the same client from writing into this
        ' call's result.
        RemoveHandler Client.ResultatCommande, Gestionnaire
        Return Obtenu
    End Function

    <Fact>
    Public Sub SendTestAndDownloadFiles()
        Dim Client As New FTP("127.0.0.1", _Port, "syvivex", "secret", 10, True) With {.AfficherProgression = True}
        Dim Progressions As New List(Of Integer)
        AddHandler Client.Progression, Sub(p) Progressions.Add(p)

        Dim Test = Resultat(Client, Sub() Client.TesterConnexion("/depot/"))
        ' Success is a positive code with an empty message; failure further down is -1 with a
        ' message.
        Assert.True(Test.Item1 > 0)
        Assert.Equal("", Test.Item2)
        ' The operation closes its connection when it ends.
        Assert.False(Client.ConnexionEnCours)

        Dim Local As String = DossierTemporaire()
        Dim Sources As String() = {Path.Combine(Local, "un.bin"), Path.Combine(Local, "deux fichier.txt")}
        ' 300000 bytes so the upload runs long enough to report progress.
        File.WriteAllBytes(Sources(0), Enumerable.Range(0, 300000).Select(Function(i) CByte(i Mod 253)).ToArray())
        File.WriteAllText(Sources(1), "deuxième fichier")
        ' A file already there, its name with a space, is replaced.
        File.WriteAllText(Path.Combine(_Racine, "depot", "deux fichier.txt"), "ancien")
        Dim Envoi = Resultat(Client, Sub() Client.EnvoyerFichiers(Sources, {"/depot/un.bin", "/depot/deux fichier.txt"}))
        Assert.Equal(250, Envoi.Item1)
        ' Uploads go to a .tmp name first, and the returned log lists each step as operation >
        ' path.
        Assert.Contains("UploadFile > /depot/un.bin.tmp", Envoi.Item2)
        ' The existing target is deleted before the temporary file takes its name.
        Assert.Contains("DeleteFile > /depot/deux fichier.txt", Envoi.Item2)
        For Each Source In Sources
            Assert.Equal(File.ReadAllBytes(Source), File.ReadAllBytes(Path.Combine(_Racine, "depot", Path.GetFileName(Source))))
        Next
        ' No temporary file is left once the rename is done.
        Assert.False(File.Exists(Path.Combine(_Racine, "depot", "un.bin.tmp")))
        Assert.NotEmpty(Progressions)

        Progressions.Clear()
        Dim Retour As String() = {Path.Combine(Local, "un.retour"), Path.Combine(Local, "deux.retour")}
        ' Local targets are matched by position to the remote paths.
        Dim Telechargement = Resultat(Client, Sub() Client.TelechargerFichiers({"/depot/un.bin", "/depot/deux fichier.txt"}, Retour))
        Assert.True(Telechargement.Item1 > 0)
        Assert.Contains("DownloadFile > /depot/deux fichier.txt", Telechargement.Item2)
        Assert.Equal(File.ReadAllBytes(Sources(0)), File.ReadAllBytes(Retour(0)))
        Assert.Equal(File.ReadAllBytes(Sources(1)), File.ReadAllBytes(Retour(1)))
        Assert.NotEmpty(Progressions)
        Assert.False(Client.ConnexionEnCours)

        Dim Refus As New FTP("127.0.0.1", _Port, "syvivex", "faux", 10, True)
        Dim Echec = Resultat(Refus, Sub() Refus.TesterConnexion("/depot/fichier.txt"))
        ' The wrong password fails the login: code -1 and a non-empty message.
        Assert.Equal(-1, Echec.Item1)
        Assert.NotEmpty(Echec.Item2)
        Dim EchecEnvoi = Resultat(Refus, Sub() Refus.EnvoyerFichiers(Sources(1), "/depot/trois.txt"))
        Assert.Equal(-1, EchecEnvoi.Item1)
        ' A failed upload creates nothing on the server.
        Assert.False(File.Exists(Path.Combine(_Racine, "depot", "trois.txt")))

        ' A long listing line gives the whole name, spaces included, and the size.
        Dim Info As New FtpInfoFichier("/depot", "-rw-r--r--   1 syvivex syvivex   16 Mar 10 10:00 deux fichier.txt")
        ' Folder and name are joined with a slash, and the name is everything after the time
        ' field.
        Assert.Equal("/depot/deux fichier.txt", Info.FichierComplet)
        Assert.Equal(16, Info.Taille)
    End Sub

    <Fact>
    Public Sub CancelEndsTheWholeBatch()
        Dim Client As New FTP("127.0.0.1", _Port, "syvivex", "secret", 10, True) With {.AfficherProgression = True}
        Dim Debut As New ManualResetEvent(False)
        ' The first progress holds the transfer long enough for the cancellation to arrive.
        AddHandler Client.Progression, Sub(p) If Not Debut.WaitOne(0) Then Debut.Set() : Thread.Sleep(300)
        Dim Local As String = DossierTemporaire()
        Dim Grand As String = Path.Combine(Local, "grand.bin"), Petit As String = Path.Combine(Local, "petit.txt")
        ' 2 MB of zeros, so the first upload is still running when FermerConnexion is called.
        File.WriteAllBytes(Grand, New Byte(1999999) {})
        File.WriteAllText(Petit, "local")

        ' Cancelled during the first upload, the second file is not sent.
        Client.EnvoyerFichiers({Grand, Petit}, {"/depot/grand.bin", "/depot/petit.txt"})
        Assert.True(Debut.WaitOne(30000))
        ' FermerConnexion cancels the batch mid-transfer.
        Client.FermerConnexion()
        ' The second file's temporary name never appears, since the batch stops before it.
        Assert.False(File.Exists(Path.Combine(_Racine, "depot", "petit.txt.tmp")))
        Assert.False(Client.ConnexionEnCours)

        ' Cancelled during the first download, the local copy of the second stays.
        File.Copy(Grand, Path.Combine(_Racine, "depot", "grand.bin"))
        File.WriteAllText(Path.Combine(_Racine, "depot", "petit.txt"), "serveur")
        Debut.Reset()
        Client.TelechargerFichiers({"/depot/grand.bin", "/depot/petit.txt"}, {Path.Combine(Local, "grand.retour"), Petit})
        Assert.True(Debut.WaitOne(30000))
        Client.FermerConnexion()
        ' Petit is also the second local target, so still reading local shows it was not
        ' overwritten.
        Assert.Equal("local", File.ReadAllText(Petit))
    End Sub

End Class
