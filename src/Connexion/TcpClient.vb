' Wraps a TCP client that connects on a thread-pool thread with retries, then reads continuously
' and appends every received byte to a shared buffer that callers copy and trim. ThreadConnexion
' retries until it connects, a close begins, or the attempt limit is reached. On success it starts
' a read loop in which DemarrerLectureAsynchrone and BeginReadCallBack call each other until a
' zero-byte read or an error leads to FermerConnexion. The connection, read, write and buffer
' methods take _SyncObjet before touching the socket, stream or buffer. Two ManualResetEvents let
' FermerConnexion wait for the connection loop and the read loop to finish.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Namespace Connexion
    Public Class TcpClient
        ' Délégués des évènements
        Public Delegate Sub ConnexionChangeEventHandler(sender As Object, e As EventArgs)
        ''' <summary>
        ''' Raised only through ChangementConnexion, on whichever thread changed the state: the
        ''' connection thread, a read or write callback, or the caller of FermerConnexion.
        ''' </summary>
        Public Event ConnexionChange As ConnexionChangeEventHandler

        ''' <summary>
        ''' Carries only the remote endpoint; handlers read the data with ObtenirBuffer and remove
        ''' what they consumed with SupprimerBuffer.
        ''' </summary>
        Public Delegate Sub DonneesRecuesEventHandler(sender As Object, e As IpEventArgs)
        Public Event DonneesRecues As DonneesRecuesEventHandler

        ' Déclaration des constantes
        Const TAILLE_BUFFER As Integer = 8192
        ''' <summary>
        ''' Both constants are the initial sizes and also the minimums that the TailleBuffer and
        ''' TailleBufferLecture setters enforce.
        ''' </summary>
        Const TAILLE_BUFFER_LECTURE As Integer = 1024

        ' Déclaration des énumérations
        Public Enum EnumConnexion As Integer
            Deconnecte
            ConnexionEnCours
            Connecte
        End Enum

        ' Déclaration des variables membres
        Private _TcpClient As System.Net.Sockets.TcpClient
        Private _Stream As NetworkStream
        ''' <summary>
        ''' A value of zero or less means unlimited attempts; _NombreEssais is reset to zero by each
        ''' OuvrirConnexion.
        ''' </summary>
        Private _NombreEssaisMax As Integer
        Private _NombreEssais As Integer
        Private _IpDistanteEndPoint As System.Net.IPEndPoint
        Private _Connexion As EnumConnexion
        ''' <summary>
        ''' True for the whole of FermerConnexion; it stops the retry loop and keeps failing
        ''' callbacks from starting a second close.
        ''' </summary>
        Private _FermetureEnCours As Boolean
        Private _SansDelai As Boolean

        ''' <summary>
        ''' Keeps received bytes until callers remove them; when it grows past _TailleBuffer, the
        ''' oldest bytes are dropped.
        ''' </summary>
        Private _Buffer As List(Of Byte)
        ''' <summary>
        ''' Holds a single read; it is reallocated when the next read starts if TailleBufferLecture
        ''' has changed.
        ''' </summary>
        Private _BufferLecture() As Byte
        Private _TailleBuffer As Integer
        Private _TailleBufferLecture As Integer
        Private _Encodage As System.Text.Encoding

        Private _SyncObjet As New Object
        ''' <summary>
        ''' Both events are signaled while idle; each is reset while the connection loop or the read
        ''' loop runs and set again when that loop ends.
        ''' </summary>
        Private _SignalConnexion As Threading.ManualResetEvent
        Private _SignalReception As Threading.ManualResetEvent

        Public ReadOnly Property Connexion As EnumConnexion
            Get
                Return _Connexion
            End Get
        End Property

        ''' <summary>
        ''' A new value equal to the current state raises nothing, so repeated Deconnecte
        ''' assignments during a close produce a single event.
        ''' </summary>
        Private WriteOnly Property ChangementConnexion As EnumConnexion
            Set
                If Value <> _Connexion Then
                    _Connexion = Value
                    RaiseEvent ConnexionChange(Me, New EventArgs)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns Nothing before the first connection attempt and after a close, because
        ''' _TcpClient is then Nothing.
        ''' </summary>
        Public ReadOnly Property IpLocaleEndPoint As System.Net.IPEndPoint
            Get
                If _TcpClient IsNot Nothing AndAlso _TcpClient.Client IsNot Nothing Then
                    Return _TcpClient.Client.LocalEndPoint
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property IpDistanteEndPoint As System.Net.IPEndPoint
            Get
                Return _IpDistanteEndPoint
            End Get
        End Property

        Public ReadOnly Property IpDistante As String
            Get
                If _IpDistanteEndPoint IsNot Nothing Then
                    Return _IpDistanteEndPoint.Address.ToString
                Else
                    Return ""
                End If
            End Get
        End Property

        Public ReadOnly Property PortDistant As Integer
            Get
                If _IpDistanteEndPoint IsNot Nothing Then
                    Return _IpDistanteEndPoint.Port
                Else
                    Return 0
                End If
            End Get
        End Property

        Public Property Encodage As System.Text.Encoding
            Get
                Return _Encodage
            End Get
            Set(value As System.Text.Encoding)
                _Encodage = value
            End Set
        End Property

        ''' <summary>
        ''' Takes effect at the next overflow check in BeginReadCallBack; for example, 4000 is
        ''' stored as 8192, while 20000 is kept.
        ''' </summary>
        Public Property TailleBuffer As Integer
            Get
                Return _TailleBuffer
            End Get
            Set(value As Integer)
                If value >= TAILLE_BUFFER Then
                    _TailleBuffer = value
                Else
                    _TailleBuffer = TAILLE_BUFFER
                End If
            End Set
        End Property

        ''' <summary>
        ''' Values below 1024 become 1024; the read array is resized only when
        ''' DemarrerLectureAsynchrone next runs.
        ''' </summary>
        Public Property TailleBufferLecture As Integer
            Get
                Return _TailleBufferLecture
            End Get
            Set(value As Integer)
                If value >= TAILLE_BUFFER_LECTURE Then
                    _TailleBufferLecture = value
                Else
                    _TailleBufferLecture = TAILLE_BUFFER_LECTURE
                End If
            End Set
        End Property

        ''' <summary>
        ''' Applied at once to an existing socket; otherwise ThreadConnexion applies it after
        ''' connecting.
        ''' </summary>
        Public Property SansDelai As Boolean
            Get
                Return _SansDelai
            End Get
            Set(value As Boolean)
                _SansDelai = value
                If _TcpClient IsNot Nothing Then
                    _TcpClient.Client.NoDelay = value
                End If
            End Set
        End Property

        Public Sub New()
            _Buffer = New List(Of Byte)(TAILLE_BUFFER)
            _TailleBuffer = TAILLE_BUFFER
            _BufferLecture = New Byte(TAILLE_BUFFER_LECTURE - 1) {}
            _TailleBufferLecture = TAILLE_BUFFER_LECTURE
            _Encodage = System.Text.Encoding.UTF8
            _Connexion = EnumConnexion.Deconnecte
            _FermetureEnCours = False
            _IpDistanteEndPoint = Nothing
            _SansDelai = False
            ' Starting signaled lets FermerConnexion return without waiting when no connection or
            ' read was ever started.
            _SignalConnexion = New Threading.ManualResetEvent(True)
            _SignalReception = New Threading.ManualResetEvent(True)
        End Sub

        ''' <summary>
        ''' Prefixes each trace line with the local endpoint, or "?" when no socket exists.
        ''' </summary>
        Private Sub LogInfo(TypeMessage As TraceLevel, Texte As String)
            If IpLocaleEndPoint IsNot Nothing Then
                TraceApp.Ecrire(TypeMessage, "Client TCP (" & IpLocaleEndPoint.ToString & ") : " & Texte)
            Else
                TraceApp.Ecrire(TypeMessage, "Client TCP (?) : " & Texte)
            End If
        End Sub

        ''' <summary>
        ''' IPAddress.Parse accepts only a literal address, not a host name; invalid text throws
        ''' here before anything is queued.
        ''' </summary>
        Public Sub OuvrirConnexion(AdresseDistante As String, PortDistant As Integer, Optional NombreEssaisMax As Integer = 0)
            Dim IpDistanteEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Parse(AdresseDistante), PortDistant)
            OuvrirConnexion(IpDistanteEndPoint, NombreEssaisMax)
        End Sub

        ''' <summary>
        ''' Returns at once: the attempts run on a thread-pool thread, and the outcome is reported
        ''' only through ConnexionChange.
        ''' </summary>
        Public Sub OuvrirConnexion(IpDistanteEndPoint As System.Net.IPEndPoint, Optional NombreEssaisMax As Integer = 0)
            Try
                _IpDistanteEndPoint = IpDistanteEndPoint
                _NombreEssaisMax = NombreEssaisMax
                _NombreEssais = 0 ' Raz compteur d'essais
                Threading.ThreadPool.QueueUserWorkItem(AddressOf ThreadConnexion)
            Catch ex As Exception
                TraceApp.Ecrire(ex)
                Throw
            End Try
        End Sub

        Private Sub ThreadConnexion(state As Object)
            ' Déclarations des variables
            Dim Connecte As Boolean

            ' Changement état de la connexion
            ChangementConnexion = EnumConnexion.ConnexionEnCours

            ' Initialise les variables
            Connecte = False

            ' Réinitialise l'évènement synchronisation des connexions
            _SignalConnexion.Reset()

            ' Each pass is one attempt; for example, with NombreEssaisMax 3 the loop stops after
            ' attempt 3, and with 0 it retries until it connects or a close begins.
            Do
                Dim Resultat As IAsyncResult
                Dim ConnexionAboutie As Boolean

                Try
                    ' Création instance socket TCP
                    _NombreEssais += 1
                    Resultat = Nothing
                    ConnexionAboutie = False
                    ' Checking _FermetureEnCours under the lock means no new socket is created
                    ' once FermerConnexion has started closing.
                    SyncLock (_SyncObjet)
                        If Not _FermetureEnCours Then
                            _TcpClient = New System.Net.Sockets.TcpClient
                            LogInfo(TraceLevel.Info, "Connexion serveur : " & _IpDistanteEndPoint.ToString & "... (" & _NombreEssais & ")")
                            Resultat = _TcpClient.BeginConnect(_IpDistanteEndPoint.Address, _IpDistanteEndPoint.Port, Nothing, Nothing)
                        End If
                    End SyncLock

                    ' Attente connexion
                    If Resultat IsNot Nothing Then
                        ' A timeout leaves ConnexionAboutie False, so the attempt counts as failed and
                        ' the loop retries.
                        ConnexionAboutie = Resultat.AsyncWaitHandle.WaitOne(2000)
                    End If

                    ' Test connexion
                    SyncLock (_SyncObjet)
                        ' EndConnect throws when the connection was refused; the catch below logs
                        ' this, and the attempt counts as failed.
                        If ConnexionAboutie AndAlso Not _FermetureEnCours AndAlso _TcpClient IsNot Nothing Then
                            _TcpClient.EndConnect(Resultat)
                            Connecte = True

                            LogInfo(TraceLevel.Info, "Connecté serveur : " & _IpDistanteEndPoint.ToString)

                            ' Récupération flux tcp
                            _Stream = _TcpClient.GetStream
                            _TcpClient.Client.NoDelay = _SansDelai
                        End If
                    End SyncLock

                Catch ex As Exception
                    TraceApp.Ecrire(TraceLevel.Info, ex)
                Finally
                    ' Ferme socket en cas d'erreur
                    If Not Connecte AndAlso Not _FermetureEnCours Then
                        ' Discards the failed socket, and also clears the receive buffer, before
                        ' the next attempt.
                        FermerConnexionEnCours()

                        ' Gére les connexions locales
                        If Net.IPAddress.IsLoopback(_IpDistanteEndPoint.Address) Then
                            ' A refused local connection can fail almost at once, so this pause
                            ' keeps retries from spinning; remote attempts already wait up to 2 s
                            ' in WaitOne.
                            Threading.Thread.Sleep(2000)
                        End If
                    End If
                End Try
            Loop While Not Connecte AndAlso Not _FermetureEnCours AndAlso (_NombreEssaisMax <= 0 OrElse _NombreEssais < _NombreEssaisMax)

            ' Réinitialise l'évènement synchronisation des connexions
            _SignalConnexion.Set()

            ' The connection signal is already set here, while the read signal is reset before the
            ' first read so a close waits for the read loop.
            If Connecte Then
                ' Changement état de la connexion
                ChangementConnexion = EnumConnexion.Connecte

                ' Démarre la lecture asynchrone
                _SignalReception.Reset()
                DemarrerLectureAsynchrone()
            Else
                ' Changement état de la connexion
                ChangementConnexion = EnumConnexion.Deconnecte
            End If
        End Sub

        ''' <summary>
        ''' Reads into _BufferLecture with no state object; any failure ends the read loop, sets the
        ''' read signal and closes the connection unless a close is already running.
        ''' </summary>
        Private Sub DemarrerLectureAsynchrone()
            Dim PbConnexion As Boolean = False
            Try
                SyncLock (_SyncObjet)
                    If _BufferLecture.Length <> _TailleBufferLecture Then
                        ReDim _BufferLecture(_TailleBufferLecture - 1)
                    End If

                    If _Stream IsNot Nothing Then
                        _Stream.BeginRead(_BufferLecture, 0, _BufferLecture.Length, AddressOf BeginReadCallBack, Nothing)
                    End If
                End SyncLock

            Catch ex As Exception
                PbConnexion = True
                TraceApp.Ecrire(TraceLevel.Info, ex)
            Finally
                If PbConnexion Then
                    _SignalReception.Set()

                    If Not _FermetureEnCours Then
                        FermerConnexion()
                    End If
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Ends one read, moves its bytes into _Buffer, raises DonneesRecues, and then either
        ''' chains the next read or ends the loop.
        ''' </summary>
        Private Sub BeginReadCallBack(ar As IAsyncResult)
            Dim i As Integer
            Dim NbOctets As Integer
            Dim NombreOctetsBuffer As Integer
            Dim PbConnexion As Boolean = False
            Dim DonneesDisponibles As Boolean = False

            Try
                SyncLock (_SyncObjet)
                    If _Stream IsNot Nothing Then
                        ' EndRead returns 0 when the server closes the connection normally, and
                        ' that case is handled like an error.
                        NbOctets = _Stream.EndRead(ar)

                        If NbOctets > 0 Then
                            LogInfo(TraceLevel.Verbose, "Réception serveur : " & _IpDistanteEndPoint.ToString & " (" & NbOctets & " Octets)")

                            ' Ajoute la trame reçue dans le buffer des données
                            For i = 0 To NbOctets - 1
                                _Buffer.Add(_BufferLecture(i))
                            Next i

                            ' Vérifie la taille du buffer
                            NombreOctetsBuffer = _Buffer.Count
                            ' Example: with TailleBuffer 8192, a buffer holding 8000 bytes that
                            ' receives 1024 reaches 9024, so the 832 oldest bytes are removed; the
                            ' lock is reentrant, so SupprimerBuffer can take it again here.
                            If NombreOctetsBuffer > _TailleBuffer Then
                                LogInfo(TraceLevel.Warning, "Capacité maximale buffer (" & NombreOctetsBuffer & " Octets)")
                                SupprimerBuffer(NombreOctetsBuffer - _TailleBuffer)
                            End If

                            DonneesDisponibles = True
                        Else
                            PbConnexion = True
                        End If
                    Else
                        PbConnexion = True
                    End If
                End SyncLock

                ' Déclanche l'évènement réception trame
                If DonneesDisponibles Then
                    ' Raised outside the lock so handlers can call ObtenirBuffer and
                    ' SupprimerBuffer; the next read starts only after handlers return.
                    RaiseEvent DonneesRecues(Me, New IpEventArgs(_IpDistanteEndPoint))
                End If
            Catch ex As Exception
                PbConnexion = True
                TraceApp.Ecrire(TraceLevel.Info, ex)
            Finally
                If Not PbConnexion Then
                    DemarrerLectureAsynchrone()
                Else
                    ' The read signal is set before FermerConnexion so that a close started from
                    ' this callback does not wait on itself.
                    _SignalReception.Set()

                    If Not _FermetureEnCours Then
                        FermerConnexion()
                    End If
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Encodes with the current Encodage, which is UTF-8 unless changed.
        ''' </summary>
        Public Sub EnvoyerDonnees(Texte As String)
            EnvoyerDonnees(_Encodage.GetBytes(Texte))
        End Sub

        Public Sub EnvoyerDonnees(Octets() As Byte)
            EnvoyerDonnees(Octets, 0, Octets.Length)
        End Sub

        ''' <summary>
        ''' Starts the write and returns; when no stream exists, nothing is sent and nothing is
        ''' reported, and errors are only logged, never thrown.
        ''' </summary>
        Public Sub EnvoyerDonnees(Octets() As Byte, Index As Integer, Taille As Integer)
            Try
                SyncLock (_SyncObjet)
                    If _Stream IsNot Nothing Then
                        LogInfo(TraceLevel.Verbose, "Envoi serveur : " & _IpDistanteEndPoint.ToString & " (" & Taille & " Octets)")
                        _Stream.BeginWrite(Octets, Index, Taille, AddressOf BeginWriteCallBack, Nothing)
                    End If
                End SyncLock
            Catch ex As Exception
                TraceApp.Ecrire(TraceLevel.Info, ex)
            End Try
        End Sub

        ''' <summary>
        ''' A failed or orphaned write closes the whole connection unless a close is already
        ''' running.
        ''' </summary>
        Private Sub BeginWriteCallBack(ar As IAsyncResult)
            Dim PbConnexion As Boolean = False
            Try
                SyncLock (_SyncObjet)
                    If _Stream IsNot Nothing Then
                        _Stream.EndWrite(ar)
                    Else
                        PbConnexion = True
                    End If
                End SyncLock

            Catch ex As Exception
                TraceApp.Ecrire(TraceLevel.Info, ex)
                PbConnexion = True
            Finally
                If PbConnexion AndAlso Not _FermetureEnCours Then
                    FermerConnexion()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Returns a copy without removing anything; callers pair it with SupprimerBuffer(n) once
        ''' they have processed n bytes.
        ''' </summary>
        Public Function ObtenirBuffer() As Byte()
            Dim Octets() As Byte

            ' Attente buffer lecture libre
            SyncLock (_SyncObjet)
                Octets = _Buffer.ToArray()
            End SyncLock

            Return Octets
        End Function

        ''' <summary>
        ''' Removes bytes from the front; a count larger than the buffer clears it, for example 50
        ''' with 30 stored leaves it empty.
        ''' </summary>
        Public Sub SupprimerBuffer(Taille As Integer)
            SyncLock (_SyncObjet)
                If Taille <= _Buffer.Count Then
                    _Buffer.RemoveRange(0, Taille)
                Else
                    _Buffer.Clear()
                End If
            End SyncLock
        End Sub

        Public Sub SupprimerBuffer()
            SyncLock (_SyncObjet)
                _Buffer.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' The flag is set first so the retry loop stops and callbacks do not start their own
        ''' close; closing the stream makes the pending read callback find _Stream Nothing and set
        ''' its signal; each wait is capped at 3 s.
        ''' </summary>
        Public Sub FermerConnexion()
            ' Indique que la fermeture de la connexion est en cours
            _FermetureEnCours = True

            ' Ferme la connexion
            FermerConnexionEnCours()

            ' Attente des évènements
            _SignalConnexion.WaitOne(3000)
            _SignalReception.WaitOne(3000)

            ' Réinitialise les évènements
            _SignalConnexion.Set()
            _SignalReception.Set()

            ' Changement état de la connexion
            ChangementConnexion = EnumConnexion.Deconnecte

            ' Indique que la fermeture de la connexion est terminée
            _FermetureEnCours = False
        End Sub

        ''' <summary>
        ''' Shared by FermerConnexion and the retry loop; it closes resources and clears the buffer
        ''' but leaves the state and the signals unchanged, and rethrows errors.
        ''' </summary>
        Private Sub FermerConnexionEnCours()
            Try
                SyncLock (_SyncObjet)
                    ' Logs a disconnection only for an established connection, not for failed
                    ' attempts.
                    If _Connexion = EnumConnexion.Connecte Then
                        LogInfo(TraceLevel.Info, "Déconnexion serveur : " & _IpDistanteEndPoint.ToString)
                    End If

                    ' Supprime les données non traitées
                    SupprimerBuffer()

                    ' Ferme le flux
                    If _Stream IsNot Nothing Then
                        _Stream.Close()
                        _Stream = Nothing
                    End If

                    ' Ferme le client tcp
                    If _TcpClient IsNot Nothing Then
                        _TcpClient.Close()
                        _TcpClient = Nothing
                    End If
                End SyncLock
            Catch ex As Exception
                TraceApp.Ecrire(ex)
                Throw
            End Try
        End Sub
    End Class
End Namespace
