' Wraps the framework serial port so that received bytes are gathered in the background into a
' capped shared buffer, and callers are told about new data and connection changes through two
' events. Opening the port starts a chain of asynchronous reads: each callback appends the bytes,
' trims the oldest ones past the cap, raises DonneesRecues, then issues the next read. Callers
' copy the buffer with ObtenirBuffer and remove what they consumed with SupprimerBuffer. A
' zero-byte read, a closed port or a read error ends the chain and closes the connection. One lock
' object guards the buffers, the stream and writes, and a wait handle lets FermerConnexion wait
' for the chain to stop.
Imports System.Threading

Namespace Connexion
    Public Class SerialPort
        Inherits System.IO.Ports.SerialPort

        Public Event ConnexionChange(ByVal Sender As Object, ByVal e As EventArgs)
        Public Event DonneesRecues(ByVal Sender As Object, ByVal e As EventArgs)

        ''' <summary>
        ''' Bytes received and not yet removed by a caller. The read callback and the public buffer
        ''' methods share it, always under _SyncObjet.
        ''' </summary>
        Private _Buffer As List(Of Byte)
        ''' <summary>
        ''' Target array of each BeginRead. It is resized only when the next read starts.
        ''' </summary>
        Private _BufferLecture As Byte()
        Private _TailleBuffer As Integer
        Private _TailleBufferLecture As Integer
        ''' <summary>
        ''' Set while FermerConnexion runs, so a read or write that fails because of the close does
        ''' not call FermerConnexion again.
        ''' </summary>
        Private _FermetureEnCours As Boolean
        Private _SyncObjet As Object = New Object
        ''' <summary>
        ''' Unsignalled while the read chain is running and signalled once it has ended.
        ''' FermerConnexion waits on it.
        ''' </summary>
        Private _SignalReception As ManualResetEvent
        ''' <summary>
        ''' Last state reported through ConnexionChange. Connecte reads the base IsOpen instead.
        ''' </summary>
        Private _Connecte As Boolean


        Private Const TAILLE_BUFFER As Integer = 8192
        Private Const TAILLE_BUFFER_LECTURE As Integer = 1024


        Public Property TailleBuffer() As Integer
            Get
                Return _TailleBuffer
            End Get
            Set(value As Integer)
                ' Values below the minimum are raised to it: 4000 gives 8192, while 10000 is kept
                ' as is.
                If value >= TAILLE_BUFFER Then
                    _TailleBuffer = value
                Else
                    _TailleBuffer = TAILLE_BUFFER
                End If
            End Set
        End Property

        Public Property TailleBufferLecture() As Integer
            Get
                Return _TailleBufferLecture
            End Get
            Set(value As Integer)
                ' Clamped to at least 1024. DemarrerLectureAsynchrone reallocates the read array
                ' before the next read, so a new size only applies from then on.
                If value >= TAILLE_BUFFER_LECTURE Then
                    _TailleBufferLecture = value
                Else
                    _TailleBufferLecture = TAILLE_BUFFER_LECTURE
                End If
            End Set
        End Property

        ''' <summary>
        ''' Raises ConnexionChange only on a real transition, so setting the same value twice raises
        ''' it once.
        ''' </summary>
        Private WriteOnly Property ChangementConnexion As Boolean
            Set(value As Boolean)
                'changement état connexion
                If _Connecte <> value Then
                    _Connecte = value
                    RaiseEvent ConnexionChange(Me, New System.EventArgs)
                End If
            End Set
        End Property

        Public ReadOnly Property Connecte As Boolean
            Get
                Return MyBase.IsOpen
            End Get
        End Property

        Public Sub New()
            ' Définition de l'encodage, aucun renvoyé par défaut
            Me.Encoding = System.Text.Encoding.GetEncoding(1252)

            'buffer réception
            _Buffer = New List(Of Byte)(TAILLE_BUFFER)
            ' The list capacity is only a starting size. The cap that is enforced is
            ' _TailleBuffer, checked after each read.
            _TailleBuffer = TAILLE_BUFFER

            'buffer lecture
            _BufferLecture = New Byte(TAILLE_BUFFER_LECTURE - 1) {}
            _TailleBufferLecture = TAILLE_BUFFER_LECTURE

            _FermetureEnCours = False
            _SignalReception = New ManualResetEvent(True)
            _Connecte = False
        End Sub

        Private Sub LogInfo(TypeMessage As System.Diagnostics.TraceLevel, Texte As String)
            ' Each trace line is prefixed with the current port name.
            TraceApp.Ecrire(TypeMessage, "Port Série (" & PortName & ") : " & Texte)
        End Sub

        Public Sub OuvrirConnexion(PortSerie As String)
            ' Each overload below only copies its settings onto the base properties before sharing
            ' the same open path.
            PortName = PortSerie
            OuvrirConnexion()
        End Sub

        Public Sub OuvrirConnexion(PortSerie As String, VitesseTransmission As Integer)
            PortName = PortSerie
            BaudRate = VitesseTransmission
            OuvrirConnexion()
        End Sub

        Public Sub OuvrirConnexion(PortSerie As String, VitesseTransmission As Integer, Parite As System.IO.Ports.Parity)
            PortName = PortSerie
            BaudRate = VitesseTransmission
            Parity = Parite
            OuvrirConnexion()
        End Sub

        Public Sub OuvrirConnexion(PortSerie As String, VitesseTransmission As Integer, Parite As System.IO.Ports.Parity, BitDonnees As Integer)
            PortName = PortSerie
            BaudRate = VitesseTransmission
            Parity = Parite
            DataBits = BitDonnees
            OuvrirConnexion()
        End Sub

        Public Sub OuvrirConnexion(PortSerie As String, VitesseTransmission As Integer, Parite As System.IO.Ports.Parity, BitDonnees As Integer, BitStop As System.IO.Ports.StopBits)
            PortName = PortSerie
            BaudRate = VitesseTransmission
            Parity = Parite
            DataBits = BitDonnees
            StopBits = BitStop
            OuvrirConnexion()
        End Sub

        Public Sub OuvrirConnexion()
            Try
                ' If Open throws, the exception is logged and rethrown before any state change, so
                ' no event is raised and no read is started.
                MyBase.Open()
                MyBase.DiscardInBuffer()
                MyBase.DiscardOutBuffer()
                LogInfo(TraceLevel.Info, "Démarré")
                'Connexion établie
                ChangementConnexion = True
                'Attente fin écriture
                _SignalReception.Reset()
                'lance lecture asynchrone
                DemarrerLectureAsynchrone()
            Catch ex As Exception
                TraceApp.Ecrire(ex)
                Throw
            End Try
        End Sub

        Private Sub DemarrerLectureAsynchrone()
            Try
                SyncLock _SyncObjet
                    ' Picks up a TailleBufferLecture change made while the port is open. The
                    ' reallocation happens under the lock, so it cannot collide with the callback
                    ' that copies from this array.
                    If _BufferLecture.Length <> _TailleBufferLecture Then
                        ReDim _BufferLecture(_TailleBufferLecture - 1)
                    End If
                    If Not MyBase.BaseStream Is Nothing Then
                        ' Without a stream no read is issued, so the chain stops here and the wait
                        ' handle stays unsignalled.
                        MyBase.BaseStream.BeginRead(_BufferLecture, 0, _BufferLecture.Length, AddressOf BeginReadCallBack, Nothing)
                    End If
                End SyncLock
            Catch ex As Exception
                TraceApp.Ecrire(ex)
            End Try
        End Sub

        Private Sub BeginReadCallBack(ar As IAsyncResult)
            Dim I As Integer, CountRead As Integer, CountBuffer As Integer
            Dim PasOK As Boolean = False
            Try
                ' A close from another thread makes this branch or EndRead fail, and either way
                ' the chain ends.
                If MyBase.IsOpen Then
                    CountRead = MyBase.BaseStream.EndRead(ar)
                    If CountRead > 0 Then
                        SyncLock _SyncObjet
                            For I = 0 To CountRead - 1
                                _Buffer.Add(_BufferLecture(I))
                            Next
                            LogInfo(TraceLevel.Verbose, "Réception données (" & CountRead & " Octets)")
                            'surveillance capacité buffer, si plein on enlève
                            CountBuffer = _Buffer.Count
                            ' Oldest bytes are dropped first. With a cap of 8192 and 8000 bytes
                            ' already held, a 1024-byte read gives 9024, so the first 832 bytes
                            ' are removed.
                            If CountBuffer > _TailleBuffer Then
                                LogInfo(TraceLevel.Warning, "Capacité maximale buffer (" & CountBuffer & " Octets)")
                                SupprimerBuffer(CountBuffer - _TailleBuffer)
                            End If
                        End SyncLock
                        'Données réceptionnées
                        RaiseEvent DonneesRecues(Me, New System.EventArgs)
                    Else
                        'All bytes have been read
                        PasOK = True
                    End If
                Else
                    'Port closed.
                    'CheckOpen event generate readTimeOut error momentarily
                    PasOK = True
                End If
            Catch ex As Exception
                TraceApp.Ecrire(TraceLevel.Info, ex)
                PasOK = True
            Finally
                ' The next read is chained only after a successful, non-empty read. Any other
                ' outcome signals the end of the chain and closes the port, unless a close is
                ' already under way.
                If Not PasOK Then
                    DemarrerLectureAsynchrone()
                Else
                    _SignalReception.Set()
                    If Not _FermetureEnCours Then FermerConnexion()
                End If
            End Try
        End Sub

        Public Sub EnvoyerDonnees(Texte As String)
            ' Text is turned into bytes with the port's Encoding, the one set in the constructor
            ' unless changed since.
            EnvoyerDonnees(Me.Encoding.GetBytes(Texte))
        End Sub

        Public Sub EnvoyerDonnees(Octets As Byte())
            EnvoyerDonnees(Octets, 0, Octets.Length)
        End Sub

        Public Sub EnvoyerDonnees(Octets As Byte(), Index As Integer, Taille As Integer)
            Try
                ' Taking the same lock as the callback and the buffer methods keeps a write from
                ' overlapping a read restart or a close.
                SyncLock _SyncObjet
                    If Not MyBase.BaseStream Is Nothing Then
                        LogInfo(TraceLevel.Verbose, "Envoi données (" & Taille & " Octets)")
                        ' The write is synchronous: a stream without asynchronous I/O of its own
                        ' (Mono's) queues BeginWrite behind the pending read. A write error
                        ' closes the connection.
                        MyBase.BaseStream.Write(Octets, Index, Taille)
                    End If
                End SyncLock
            Catch ex As Exception
                TraceApp.Ecrire(TraceLevel.Info, ex)
                ' Any write failure, including bad Index or Taille, closes the connection rather
                ' than being passed back to the caller.
                If Not _FermetureEnCours Then
                    FermerConnexion()
                End If
            End Try
        End Sub

        Public Function ObtenirBuffer() As Byte()
            Dim TBuffer As Byte()
            SyncLock _SyncObjet
                ' Returns a copy and leaves the bytes in place. A caller consumes them by passing
                ' the processed count to SupprimerBuffer.
                TBuffer = _Buffer.ToArray
            End SyncLock
            Return TBuffer
        End Function

        Public Sub SupprimerBuffer(Taille As Integer)
            SyncLock _SyncObjet
                ' Removes from the front. A count larger than what is held clears everything, and
                ' a negative count makes RemoveRange throw.
                If Taille <= _Buffer.Count Then
                    _Buffer.RemoveRange(0, Taille)
                Else
                    _Buffer.Clear()
                End If
            End SyncLock
        End Sub

        Public Sub SupprimerBuffer()
            SyncLock _SyncObjet
                _Buffer.Clear()
            End SyncLock
        End Sub

        Public Sub FermerConnexion()
            ' Set before closing, so the callback that fails as a result of the close skips its
            ' own FermerConnexion call.
            _FermetureEnCours = True
            Try
                SyncLock _SyncObjet
                    If MyBase.IsOpen Then
                        LogInfo(TraceLevel.Info, "Arrêté")
                        ' Closing the base port makes the pending read complete, which lets the
                        ' callback end the chain and set the signal.
                        MyBase.Close()
                        'bug desassemblage
                        Thread.Sleep(250)
                    End If
                    'purge buffer
                    SupprimerBuffer()
                End SyncLock
                'attente fin lecture asynchrone
                _SignalReception.WaitOne(3000)
                ' The wait gives up after 3000 ms. Setting the signal anyway leaves it signalled
                ' for the next OuvrirConnexion, which resets it again. When the callback itself
                ' calls this method, the signal is already set, so the wait returns at once.
                _SignalReception.Set()
                ' The state is reported as disconnected even when the port was already closed, but
                ' only if a connection had been reported before.
                ChangementConnexion = False
                _FermetureEnCours = False
            Catch ex As Exception
                TraceApp.Ecrire(TraceLevel.Error, ex)
                Throw
            End Try
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            'Bug Desassemblage
            Dim StreamInterne As Object = GetType(System.IO.Ports.SerialPort).GetField("internalSerialStream", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)?.GetValue(Me)
            If Not StreamInterne Is Nothing Then
                Try : DirectCast(StreamInterne, System.IO.Stream).Dispose() : Catch : End Try
            End If
            MyBase.Dispose(disposing)
        End Sub

        Public Shared Function PortsDisponibles(TesterOuverture As Boolean) As String()
            Dim Ports As New List(Of String), Port As SerialPort, I As Integer
            'liste ports
            Ports.AddRange(System.IO.Ports.SerialPort.GetPortNames)
            'test
            If TesterOuverture Then
                ' One instance is reused for every probe, and it is closed before being pointed at
                ' the next name.
                Port = New SerialPort
                'supprime port
                I = Ports.Count - 1
                ' Walking backwards lets RemoveAt drop a port that fails to open without shifting
                ' the names still to be tested.
                While I >= 0
                    If Port.IsOpen Then Port.Close()
                    Port.PortName = Ports(I)
                    Try
                        Port.Open()
                    Catch
                        Ports.RemoveAt(I)
                    End Try
                    I -= 1
                End While
                If Port.IsOpen Then Port.Close()
            End If
            'tri 
            Ports.Sort()
            ' The sort is by string order, not by port number, so a name like COM10 comes before
            ' COM2.
            Return Ports.ToArray
        End Function


    End Class


End Namespace
