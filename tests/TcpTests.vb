' Runs the TCP listener and client over loopback. The first test connects one client, sends data
' each way, trims both buffers and closes. It also checks that the server knows the client by the
' same remote endpoint from connection to disconnection. The second test points a client at a port
' with nothing listening and reads the trace output to count connection attempts.
Imports System.Net
Imports System.Threading

Public Class TcpTests

    <Fact>
    Public Sub ListenerAndClientExchangeDataAndClose()
        Dim Serveur As New Connexion.TcpListener
        Dim Connectes As New List(Of IPEndPoint)
        Dim Deconnectes As New List(Of IPEndPoint)
        Dim RecuServeur As Integer = 0
        AddHandler Serveur.ClientConnecte, Sub(s, e) Connectes.Add(e.IpDistanteEndPoint)
        AddHandler Serveur.ClientDeconnecte, Sub(s, e) Deconnectes.Add(e.IpDistanteEndPoint)
        AddHandler Serveur.DonneesRecues, Sub(s, e) Interlocked.Increment(RecuServeur)
        ' Port 0 lets the system choose a free port, which is read back through PortLocal.
        Serveur.Demarrer(0, "127.0.0.1")
        Assert.True(Serveur.Demarre)

        Dim Client As New Connexion.TcpClient
        Dim RecuClient As IPEndPoint = Nothing
        AddHandler Client.DonneesRecues, Sub(s, e) RecuClient = e.IpDistanteEndPoint
        ' The third argument is the number of connection attempts.
        Client.OuvrirConnexion("127.0.0.1", Serveur.PortLocal, 1)
        Assert.True(Attendre(Function() Client.Connexion = Connexion.TcpClient.EnumConnexion.Connecte AndAlso Connectes.Count = 1))
        Dim Distant As IPEndPoint = Connectes(0)
        ' The server's view of the client carries the client's local port, so Distant identifies
        ' this connection.
        Assert.Equal(Client.IpLocaleEndPoint.Port, Distant.Port)

        Client.EnvoyerDonnees("bonjour")
        ' bonjour is 7 UTF-8 bytes, and SupprimerBufferClient below drops the first 3, leaving
        ' jour.
        Assert.True(Attendre(Function() RecuServeur >= 1 AndAlso Serveur.ObtenirBufferClient(Distant).Length = 7))
        Assert.Equal("bonjour", Text.Encoding.UTF8.GetString(Serveur.ObtenirBufferClient(Distant)))
        Serveur.SupprimerBufferClient(Distant, 3)
        Assert.Equal("jour", Text.Encoding.UTF8.GetString(Serveur.ObtenirBufferClient(Distant)))

        Serveur.EnvoyerDonnees(New Byte() {1, 2, 3}, Distant)
        Assert.True(Attendre(Function() RecuClient IsNot Nothing AndAlso Client.ObtenirBuffer().Length = 3))
        ' The endpoint in the client's event is the server's, so its port is the listener's.
        Assert.Equal(Serveur.PortLocal, RecuClient.Port)
        Client.SupprimerBuffer(1)
        Assert.Equal(New Byte() {2, 3}, Client.ObtenirBuffer())

        Client.FermerConnexion()
        ' The client is Deconnecte as soon as FermerConnexion returns, while the server only
        ' notices later, hence the wait.
        Assert.Equal(Connexion.TcpClient.EnumConnexion.Deconnecte, Client.Connexion)
        Assert.True(Attendre(Function() Deconnectes.Count = 1))
        Assert.Equal(Distant, Deconnectes(0))
        Assert.Empty(Serveur.ObtenirClientsConnectes())

        Serveur.Arreter()
        Assert.False(Serveur.Demarre)
    End Sub

    <Fact>
    Public Sub ClientMakesTheAttemptsAskedThenDisconnects()
        Dim Port As Integer = PortLibre()
        Dim Lignes As New StringWriter
        Dim Ecouteur As New TextWriterTraceListener(Lignes)
        Dim Client As New Connexion.TcpClient
        Dim Changements As Integer = 0
        AddHandler Client.ConnexionChange, Sub(s, e) Interlocked.Increment(Changements)
        Trace.Listeners.Add(Ecouteur)
        Try
            Client.OuvrirConnexion("127.0.0.1", Port, 1)
            ' With one attempt and nothing accepting on the port, the client goes through two
            ' state changes and ends Deconnecte.
            Assert.True(Attendre(Function() Changements = 2))
            Assert.Equal(Connexion.TcpClient.EnumConnexion.Deconnecte, Client.Connexion)
            ' The trace line is written once per attempt, so a single match shows that exactly one
            ' attempt was made.
            Assert.Equal(1, Text.RegularExpressions.Regex.Matches(Lignes.ToString(), "Connexion serveur : 127\.0\.0\.1:" & Port & "\.\.\. \(").Count)
        Finally
            Trace.Listeners.Remove(Ecouteur)
        End Try
    End Sub

End Class
