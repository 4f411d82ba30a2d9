' A TCP server that accepts up to a set number of clients, stores the bytes each one sends, and
' reports connections, data and disconnections through events. Demarrer creates the listener and
' calls AccepterNouvelleConnexion, which starts listening and keeps one accept pending while the
' client count is under the limit, and stops listening once it reaches it. Each accepted
' connection is keyed by its remote ip:port and gets a read loop that appends incoming bytes to
' its buffer. Callers then pull those bytes with ObtenirBufferClient and drop them with
' SupprimerBufferClient. All shared state is guarded by _SyncObjet, and events are raised after
' that lock is released.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Namespace Connexion
    Public Class TcpListener

#Region "Déclarations"
        'Instance serveur TCP
        Private _TcpListener As System.Net.Sockets.TcpListener = Nothing

        'Liste de clients connectés (clé unique = combinaison ip:port)
        Private _Clients As New Dictionary(Of IPEndPoint, Client)

        'Encodage utilisé pour la conversion des données
        Private _Encodage As Encoding = Encoding.UTF8

        'Taille réservée pour le buffer d'un client (nombre d'octets)
        Private Const TAILLE_BUFFER As Integer = 8192
        ''' <summary>
        ''' Upper bound on the bytes kept per client; when a read pushes the buffer past it, the
        ''' oldest bytes are dropped so only the newest remain.
        ''' </summary>
        Private _TailleBuffer As Integer = TAILLE_BUFFER

        'Taille réservée pour la lecture asynchrone des octets (nombre d'octets)
        Private Const TAILLE_BUFFER_LECTURE As Integer = 1024
        ''' <summary>
        ''' Size of the scratch array for each asynchronous read; a changed value reaches existing
        ''' clients at their next read, when DemarrerLectureAsynchrone resizes their array.
        ''' </summary>
        Private _TailleBufferLecture As Integer = TAILLE_BUFFER_LECTURE

        'Nombre de clients pouvant être gérés en même temps par cette instance
        Private _NombreClientsMaximum As Integer = 50

        'Référence pour la synchronisation multi-thread
        Private _SyncObjet As New Object

        'Flags pour la gestion des connexions/déconnexions de clients
        Private _Demarre As Boolean
        ''' <summary>
        ''' Tracks whether Start has been called on the listener, so Start and Stop are only issued
        ''' when the client count crosses the limit.
        ''' </summary>
        Private _EnEcoute As Boolean
        ''' <summary>
        ''' Guarantees at most one BeginAcceptTcpClient is pending at a time; the accept callback
        ''' clears it first thing.
        ''' </summary>
        Private _AccepterConnexionEnCours As Boolean
#End Region

#Region "Evènements"
        ''' <summary>
        ''' These events carry only the client's endpoint: DonneesRecues does not pass the bytes,
        ''' which stay in the client's buffer until fetched with ObtenirBufferClient.
        ''' </summary>
        Public Event ClientConnecte(ByVal sender As Object, ByVal e As IpEventArgs)
        Public Event ClientDeconnecte(ByVal sender As Object, ByVal e As IpEventArgs)
        Public Event DonneesRecues(ByVal sender As Object, ByVal e As IpEventArgs)
#End Region

        Public ReadOnly Property Demarre As Boolean
            Get
                Return _Demarre
            End Get
        End Property

        Public ReadOnly Property IpLocaleEndPoint As IPEndPoint
            Get
                If _TcpListener IsNot Nothing Then
                    Return CType(_TcpListener.LocalEndpoint, IPEndPoint)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty string, and PortLocal returns 0, while no listener exists (before
        ''' Demarrer or after Arreter).
        ''' </summary>
        Public ReadOnly Property IpLocale As String
            Get
                If IpLocaleEndPoint IsNot Nothing Then
                    Return IpLocaleEndPoint.Address.ToString()
                Else
                    Return ""
                End If
            End Get
        End Property

        Public ReadOnly Property PortLocal As Integer
            Get
                If IpLocaleEndPoint IsNot Nothing Then
                    Return IpLocaleEndPoint.Port
                Else
                    Return 0
                End If
            End Get
        End Property

        Public Property Encodage As Encoding
            Get
                Return _Encodage
            End Get
            Set(value As Encoding)
                _Encodage = value
            End Set
        End Property

        Public Property TailleBuffer As Integer
            Get
                Return _TailleBuffer
            End Get
            Set(value As Integer)
                ' Values below the default are raised to it: 4096 becomes 8192, 16384 is kept. The
                ' new value is the trim threshold for all clients and the initial capacity for
                ' clients accepted afterwards.
                If value >= TAILLE_BUFFER Then
                    _TailleBuffer = value
                Else
                    _TailleBuffer = TAILLE_BUFFER
                End If
            End Set
        End Property

        Public Property TailleBufferLecture As Integer
            Get
                Return _TailleBufferLecture
            End Get
            Set(value As Integer)
                ' Clamped the same way, to at least 1024 bytes.
                If value >= TAILLE_BUFFER_LECTURE Then
                    _TailleBufferLecture = value
                Else
                    _TailleBufferLecture = TAILLE_BUFFER_LECTURE
                End If
            End Set
        End Property

        Public Property NombreClientsMaximum As Integer
            Get
                Return _NombreClientsMaximum
            End Get
            Set(value As Integer)
                If value >= 1 Then
                    _NombreClientsMaximum = value
                    ' Re-evaluating right away lets a raised limit take effect: with limit 2 and 2
                    ' clients the listener is stopped, and setting 3 restarts it and issues an
                    ' accept. Values of 0 or below become 1 without this re-evaluation.
                    AccepterNouvelleConnexion()
                Else
                    _NombreClientsMaximum = 1
                End If
            End Set
        End Property

        Public Property NoDelay As Boolean
            Get
                If _TcpListener IsNot Nothing Then
                    Return _TcpListener.Server.NoDelay
                Else
                    Return False
                End If
            End Get
            Set(value As Boolean)
                ' Applies only to the listener's own socket and is ignored while no listener
                ' exists, so it must be set after Demarrer.
                If _TcpListener IsNot Nothing Then
                    _TcpListener.Server.NoDelay = value
                End If
            End Set
        End Property

        Public Sub New()

        End Sub

#Region "Gestion des logs"

        ''' <summary>
        ''' Prefixes every log line with the local endpoint, or "?" when there is no listener.
        ''' </summary>
        Private Sub LogInfo(ByVal TypeMessage As TraceLevel, ByVal Texte As String)
            If IpLocaleEndPoint IsNot Nothing Then
                TraceApp.Ecrire(TypeMessage, "Serveur TCP (" & IpLocaleEndPoint.ToString() & ") : " & Texte)
            Else
                TraceApp.Ecrire(TypeMessage, "Serveur TCP (?) : " & Texte)
            End If
        End Sub

#End Region

#Region "Gestion du serveur"

        ''' <summary>
        ''' Démarre l'écoute des clients
        ''' </summary>
        Public Sub Demarrer(ByVal PortLocal As Integer, Optional ByVal AdresseLocale As String = "")
            Dim IpLocaleEndPoint As IPEndPoint
            ' An empty address binds every interface; otherwise IPAddress.Parse throws on invalid
            ' text before any state is touched.
            If AdresseLocale = "" Then
                IpLocaleEndPoint = New IPEndPoint(IPAddress.Any, PortLocal)
            Else
                IpLocaleEndPoint = New IPEndPoint(IPAddress.Parse(AdresseLocale), PortLocal)
            End If
            Demarrer(IpLocaleEndPoint)
        End Sub

        Public Sub Demarrer(ByVal IpLocaleEndPoint As IPEndPoint)
            Try
                SyncLock _SyncObjet
                    ' Constructing the listener does not bind the port; Start runs inside
                    ' AccepterNouvelleConnexion, so a port already in use fails there. The Catch
                    ' then resets everything through Arreter and rethrows to the caller.
                    _TcpListener = New System.Net.Sockets.TcpListener(IpLocaleEndPoint)
                    _Demarre = True
                    LogInfo(TraceLevel.Info, "Démarré")
                    AccepterNouvelleConnexion()
                End SyncLock
            Catch ex As Exception
                TraceApp.Ecrire(ex)
                Arreter()
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Gérer l'acceptation de nouveaux clients
        ''' </summary>
        Private Sub AccepterNouvelleConnexion()
            ' Single gate for accepting, called after start, after each accept, after each close
            ' and when the limit is raised. Under the limit it makes sure the listener is started
            ' and one accept is pending; at or over the limit it stops the listener.
            SyncLock _SyncObjet
                If _TcpListener IsNot Nothing Then
                    If _Clients.Count < _NombreClientsMaximum Then

                        'Mettre le serveur en écoute si ce n'est pas déjà fait
                        If Not _EnEcoute Then
                            _TcpListener.Start()
                            _EnEcoute = True
                        End If

                        'Accepter une nouvelle connexion si ce n'est pas déjà fait
                        If Not _AccepterConnexionEnCours Then
                            _AccepterConnexionEnCours = True
                            _TcpListener.BeginAcceptTcpClient(AddressOf BeginAcceptTcpClientCallBack, Nothing)
                        End If

                    Else
                        If _EnEcoute Then
                            ' Stopping closes the listening socket, so no further connections are
                            ' queued while the server is full; Start is called again once a client
                            ' leaves and the count drops below the limit.
                            _TcpListener.Stop()
                            _EnEcoute = False
                        End If
                    End If
                End If
            End SyncLock
        End Sub

        Private Sub BeginAcceptTcpClientCallBack(ByVal ar As IAsyncResult)
            Dim Client As Client = Nothing
            Dim ClientTcp As System.Net.Sockets.TcpClient
            Dim NombreClients As Integer
            Dim NouvelleConnexion As Boolean = False

            Try
                SyncLock _SyncObjet
                    ' Cleared before anything can throw, so the accept re-armed in Finally is
                    ' issued even if EndAcceptTcpClient fails.
                    _AccepterConnexionEnCours = False

                    ' After Arreter the listener is Nothing, so a late callback leaves Client as
                    ' Nothing. The Finally calls then do nothing: no read is started and no new
                    ' accept is issued.
                    If _TcpListener IsNot Nothing Then

                        'Finaliser l'acceptation et récupérer le client connecté
                        ClientTcp = _TcpListener.EndAcceptTcpClient(ar)
                        Client = New Client(ClientTcp, _TailleBuffer, _TailleBufferLecture)

                        ' The key is the remote ip:port captured when the Client object is built.
                        If Not _Clients.ContainsKey(Client.InfoClient.IpDistanteEndPoint) Then
                            'Ajouter le nouveau client tant qu'il n'y est pas déja
                            _Clients.Add(Client.InfoClient.IpDistanteEndPoint, Client)
                            NouvelleConnexion = True
                            LogInfo(TraceLevel.Info, "Connexion client : " & Client.InfoClient.IpDistanteEndPoint.ToString() & " (" & _Clients.Count & " clients)")
                        End If

                        NombreClients = _Clients.Count

                    End If
                End SyncLock

                'Envoyer l'évènement pour les connexions
                If NouvelleConnexion Then RaiseEvent ClientConnecte(Me, New IpEventArgs(Client.InfoClient.IpDistanteEndPoint))

            Catch ex As Exception
                ' Accept failures are logged at Info level and swallowed; the Finally still
                ' re-arms acceptance.
                TraceApp.Ecrire(TraceLevel.Info, ex)

            Finally
                'Lancer la lecture asynchrone sur le client connecté
                DemarrerLectureAsynchrone(Client)

                'Accepter chaque nouveau client jusqu'à obtenir le nombre maximum autorisé
                AccepterNouvelleConnexion()
            End Try
        End Sub

        ''' <summary>
        ''' Starts one read for a client. Each completed read calls back here through
        ''' BeginReadCallBack, forming a loop that only ends when the client is closed or removed.
        ''' </summary>
        Private Sub DemarrerLectureAsynchrone(ByVal Client As Client)
            Try
                SyncLock _SyncObjet
                    If Client IsNot Nothing Then

                        'Redimentionner le buffer si la globale a été modifiée entre temps
                        If Client.BufferLecture.Length <> _TailleBufferLecture Then
                            ' ReDim drops the old contents, which is harmless because the array
                            ' only holds bytes between one read and their copy into Buffer.
                            ReDim Client.BufferLecture(_TailleBufferLecture - 1)
                        End If

                        'Lecture asynchrone
                        Client.Stream.BeginRead(Client.BufferLecture, 0, Client.BufferLecture.Length, AddressOf BeginReadCallBack, Client)

                    End If
                End SyncLock
            Catch ex As Exception
                ' A client closed meanwhile, by a handler or by the peer, is closed as a failed
                ' read would close it; FermerClient announces it only if it is still listed.
                TraceApp.Ecrire(TraceLevel.Info, ex)
                FermerClient(Client.InfoClient.IpDistanteEndPoint)
            End Try
        End Sub

        ''' <summary>
        ''' Completes one read and decides the loop's next step. Bytes go into the client's buffer,
        ''' a zero-byte read or an exception closes the client, and an unlisted client ends the
        ''' loop.
        ''' </summary>
        Private Sub BeginReadCallBack(ByVal ar As IAsyncResult)
            Dim Client As Client = CType(ar.AsyncState, Client)
            Dim NombreOctetsLus As Integer
            Dim NombreOctetsBuffer As Integer
            Dim Deconnecter As Boolean = False
            Dim DonneesRecues As Boolean = False

            Try
                SyncLock _SyncObjet
                    'Finaliser la lecture et récupérer le nombre d'octets lus
                    NombreOctetsLus = Client.Stream.EndRead(ar)

                    'Si Des octets sont présents alors traiter
                    If NombreOctetsLus > 0 Then

                        'Raiseevent à effectuer si le client est actuellement référencé
                        If _Clients.ContainsKey(Client.InfoClient.IpDistanteEndPoint) Then

                            DonneesRecues = True
                            LogInfo(TraceLevel.Verbose, "Réception client : " & Client.InfoClient.IpDistanteEndPoint.ToString() & " (" & NombreOctetsLus & " Octets)")

                            'Ajouter les octets lus au buffer du client
                            For index As Integer = 0 To NombreOctetsLus - 1
                                Client.Buffer.Add(Client.BufferLecture(index))
                            Next

                            'Mise à jour de la date/heure réceptionné
                            Client.InfoClient.DateHeureReception = Date.Now

                            'Nettoyage buffer si capacité dépassée
                            NombreOctetsBuffer = Client.Buffer.Count
                            ' Example: limit 8192, buffer holding 8000 bytes, a read of 1024 gives
                            ' 9024, so the 832 oldest bytes are removed from the front and the
                            ' newest 8192 are kept.
                            If NombreOctetsBuffer > _TailleBuffer Then
                                LogInfo(TraceLevel.Warning, "Capacité maximale buffer client : " & Client.InfoClient.IpDistanteEndPoint.ToString() & " (" & NombreOctetsBuffer & " Octets)")
                                SupprimerBufferClient(Client, NombreOctetsBuffer - _TailleBuffer)
                            End If

                        Else
                            'Le client a été supprimé donc aucune raison de traiter les octets reçus
                            Client = Nothing
                        End If
                    Else
                        'Si aucun octets, c'est que la connexion a été fermée
                        Deconnecter = True
                    End If
                End SyncLock

                'Envoyer l'évènement pour les octets reçus si client présent
                If DonneesRecues Then RaiseEvent DonneesRecues(Me, New IpEventArgs(Client.InfoClient.IpDistanteEndPoint))

            Catch ex As Exception
                ' Any failure, from EndRead or from an event handler, ends the loop by closing the
                ' client.
                Deconnecter = True
                TraceApp.Ecrire(TraceLevel.Info, ex)

            Finally
                'Lancer la nouvelle lecture asynchrone sur le client sauf si le client a été supprimé
                If Not Deconnecter Then
                    ' When Client was set to Nothing above, this call does nothing, and the read
                    ' loop for that removed client simply stops.
                    DemarrerLectureAsynchrone(Client)
                Else
                    ' FermerClient only acts on a client still listed, so this is harmless when
                    ' the client has already been closed elsewhere.
                    FermerClient(Client.InfoClient.IpDistanteEndPoint)
                End If

            End Try
        End Sub

#End Region

#Region "Envoi de données"

        ''' <summary>
        ''' Envoyer du texte vers un client
        ''' </summary>
        Public Sub EnvoyerDonnees(ByVal Texte As String, ByVal IpClientEndPoint As IPEndPoint)
            ' Text is converted with the current Encodage, UTF-8 unless changed.
            EnvoyerDonnees(_Encodage.GetBytes(Texte), IpClientEndPoint)
        End Sub

        ''' <summary>
        ''' Envoyer des données brutes vers un client 
        ''' </summary>
        Public Sub EnvoyerDonnees(ByVal Octets As Byte(), ByVal IpClientEndPoint As IPEndPoint)
            Try
                Dim Client As Client

                SyncLock _SyncObjet
                    ' A send is silently ignored when the server is stopped or the endpoint is not
                    ' a listed client. Failures of the asynchronous write surface only in
                    ' BeginWriteCallBack.
                    If _Demarre Then
                        Client = RechercherClient(IpClientEndPoint)
                        If Client IsNot Nothing Then
                            LogInfo(TraceLevel.Verbose, "Envoi client : " & IpClientEndPoint.ToString() & " (" & Octets.Length & " Octets)")
                            Client.InfoClient.DateHeureEnvoi = Date.Now
                            Client.Stream.BeginWrite(Octets, 0, Octets.Length, AddressOf BeginWriteCallBack, Client)
                        End If
                    End If
                End SyncLock

            Catch ex As Exception
                TraceApp.Ecrire(TraceLevel.Info, ex)
            End Try
        End Sub

        Private Sub BeginWriteCallBack(ByVal ar As IAsyncResult)
            Dim Client As Client = CType(ar.AsyncState, Client)

            Dim Deconnecter As Boolean = False
            Try
                SyncLock _SyncObjet
                    Client.Stream.EndWrite(ar)
                End SyncLock
            Catch ex As Exception
                ' A failed write is treated like a broken connection: the client is closed and
                ' ClientDeconnecte is raised.
                Deconnecter = True
                TraceApp.Ecrire(TraceLevel.Info, ex)
            Finally
                If Deconnecter Then
                    FermerClient(Client.InfoClient.IpDistanteEndPoint)
                End If
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Récupérer la classe interne Client si le client existe
        ''' </summary>
        Private Function RechercherClient(ByVal IpClientEndPoint As IPEndPoint) As Client
            ' Does no locking itself; every caller shown invokes it from inside SyncLock
            ' _SyncObjet.
            If _Clients.ContainsKey(IpClientEndPoint) Then
                Return _Clients.Item(IpClientEndPoint)
            Else
                Return Nothing
            End If
        End Function

#Region "Gestion des clients"

        Public Function ObtenirClientsConnectes() As InfoClient()
            Dim Liste As New List(Of InfoClient)
            Dim Client As Client

            SyncLock _SyncObjet
                For Each Client In _Clients.Values
                    ' The array holds the live InfoClient objects, not copies, so their send and
                    ' receive times keep changing as traffic continues.
                    Liste.Add(Client.InfoClient)
                Next
            End SyncLock

            Return Liste.ToArray()
        End Function

        Public Function ObtenirBufferClient(ByVal IpClientEndPoint As IPEndPoint) As Byte()
            Dim Client As Client
            Dim Octets As Byte() = Nothing

            SyncLock _SyncObjet
                Client = RechercherClient(IpClientEndPoint)
                If Client IsNot Nothing Then
                    ' ToArray copies the bytes, so the result is a snapshot; the bytes stay in the
                    ' buffer until SupprimerBufferClient removes them. An unknown endpoint yields
                    ' Nothing.
                    Octets = Client.Buffer.ToArray()
                End If
            End SyncLock

            Return Octets
        End Function

        ''' <summary>
        ''' Meant to pair with ObtenirBufferClient: after processing the first N bytes of the
        ''' snapshot, pass N here to drop exactly those from the front.
        ''' </summary>
        Public Sub SupprimerBufferClient(ByVal IpClientEndPoint As IPEndPoint, ByVal Taille As Integer)
            Dim Client As Client

            SyncLock _SyncObjet
                Client = RechercherClient(IpClientEndPoint)
                If Client IsNot Nothing Then
                    SupprimerBufferClient(Client, Taille)
                End If
            End SyncLock
        End Sub

        Public Sub SupprimerBufferClient(ByVal IpClientEndPoint As IPEndPoint)
            Dim Client As Client

            SyncLock _SyncObjet
                Client = RechercherClient(IpClientEndPoint)
                If Client IsNot Nothing Then
                    SupprimerBufferClient(Client)
                End If
            End SyncLock
        End Sub

        Private Sub SupprimerBufferClient(ByVal Client As Client, ByVal Taille As Integer)
            ' A size larger than the buffer empties it: 100 stored bytes with Taille 150 clears
            ' all 100. A negative size makes RemoveRange throw.
            If Taille <= Client.Buffer.Count Then
                Client.Buffer.RemoveRange(0, Taille)
            Else
                SupprimerBufferClient(Client)
            End If
        End Sub

        Private Sub SupprimerBufferClient(ByVal Client As Client)
            Client.Buffer.Clear()
        End Sub

        Public Sub FermerClient(ByVal IpClientEndPoint As IPEndPoint)
            Dim Client As Client
            Dim Deconnecter As Boolean = False

            SyncLock _SyncObjet
                Client = RechercherClient(IpClientEndPoint)
                If Client IsNot Nothing Then
                    ' The connection is closed before the entry is removed, and acceptance is
                    ' re-evaluated because a slot may have been freed. ClientDeconnecte is raised
                    ' once, since a second call for the same endpoint finds nothing.
                    Client.FermerConnexion()
                    _Clients.Remove(IpClientEndPoint)
                    Deconnecter = True
                    LogInfo(TraceLevel.Info, "Déconnexion client : " & IpClientEndPoint.ToString())
                End If
                AccepterNouvelleConnexion()
            End SyncLock

            'Traiter événement de déconnexion hors Sync
            If Deconnecter Then RaiseEvent ClientDeconnecte(Me, New IpEventArgs(IpClientEndPoint))

        End Sub

#End Region

        ''' <summary>
        ''' Closes every client without raising ClientDeconnecte. Reads still pending then fail, and
        ''' their callbacks call FermerClient, which no longer finds these clients.
        ''' </summary>
        Public Sub Arreter()
            Try
                SyncLock _SyncObjet

                    'Arreter le serveur
                    LogInfo(TraceLevel.Info, "Arrêté")

                    'Déconnecter tous les clients
                    For Each Client In _Clients.Values
                        Client.FermerConnexion()
                    Next
                    _Clients.Clear()

                    If _TcpListener IsNot Nothing Then
                        _TcpListener.Stop()
                        _TcpListener = Nothing
                    End If

                    'Flags
                    _Demarre = False
                    _EnEcoute = False
                    _AccepterConnexionEnCours = False

                End SyncLock
            Catch ex As Exception
                TraceApp.Ecrire(ex)
                Throw
            End Try
        End Sub

#Region "Classes internes"
        ''' <summary>
        ''' Classe client (données privées)
        ''' </summary>
        Private Class Client

            ''' <summary>
            ''' Private per-connection state, used and modified only under the owner's _SyncObjet
            ''' lock.
            ''' </summary>
            Public TcpClient As System.Net.Sockets.TcpClient
            Public Stream As NetworkStream

            'Buffer de stockage des octets en attente de lecture
            Public Buffer As List(Of Byte)

            'Buffer temporaire utilisé lors de la lecture
            Public BufferLecture As Byte()

            'Informations sur le client 
            Public InfoClient As InfoClient

            Public Sub New(ByVal ClientTcp As System.Net.Sockets.TcpClient, ByVal TailleBuffer As Integer, ByVal TailleBufferLecture As Integer)
                Me.TcpClient = ClientTcp
                Stream = Me.TcpClient.GetStream
                ' The initial capacity is only a reservation; the list may exceed it briefly
                ' before BeginReadCallBack trims it.
                Buffer = New List(Of Byte)(TailleBuffer)
                ReDim BufferLecture(TailleBufferLecture - 1)
                ' The remote endpoint is read once at accept time and remains this client's
                ' dictionary key for its whole life.
                InfoClient = New InfoClient(CType(ClientTcp.Client.RemoteEndPoint, IPEndPoint))
            End Sub

            ''' <summary>
            ''' Empties the stored bytes before closing, so a snapshot requested afterwards through
            ''' the owner finds nothing; the client entry is removed by the caller.
            ''' </summary>
            Public Sub FermerConnexion()
                Buffer.Clear()
                If Stream IsNot Nothing Then
                    Stream.Close()
                End If
                If TcpClient IsNot Nothing Then
                    TcpClient.Close()
                End If
            End Sub

        End Class

        ''' <summary>
        ''' Informations de connexion du client (données publiques)
        ''' </summary>
        Public Class InfoClient

            Public IpDistanteEndPoint As IPEndPoint
            Public DateHeureConnexion As DateTime
            Public DateHeureEnvoi As DateTime
            ''' <summary>
            ''' DateTime.MinValue in the send and receive times means nothing has been sent or
            ''' received yet.
            ''' </summary>
            Public DateHeureReception As DateTime

            Public Sub New()
                IpDistanteEndPoint = Nothing
                DateHeureConnexion = DateTime.MinValue
                DateHeureEnvoi = DateTime.MinValue
                DateHeureReception = DateTime.MinValue
            End Sub

            Public Sub New(ByVal IpDistanteEndPoint As IPEndPoint)
                Me.IpDistanteEndPoint = IpDistanteEndPoint
                DateHeureConnexion = Date.Now
                DateHeureEnvoi = DateTime.MinValue
                DateHeureReception = DateTime.MinValue
            End Sub

        End Class

#End Region

    End Class
End Namespace
