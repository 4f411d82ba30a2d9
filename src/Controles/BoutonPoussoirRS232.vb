' Turns a serial port's modem control lines into a push-button input. OuvrirConnexion records the
' mode, raises the DTR and/or RTS outputs, and opens the port. From then on, each PinChanged event
' reads DSR or CTS, depending on the mode, into the Bouton setter. That setter debounces the level
' over 30 ms and raises BoutonAppuye or BoutonRelache. ConnexionChange fires on each real open or
' close. SerialPort raises PinChanged on a worker thread, so all three events reach handlers off
' the UI thread.
Option Strict On
Option Explicit On
Imports System.IO.Ports

Namespace Controles
Public Class BoutonPoussoirRS232
    Inherits SerialPort

    Public ReadOnly Property EstConnecte As Boolean
        Get
            Return Me.IsOpen
        End Get
    End Property

#Region "Evènements"
    ''' <summary>
    ''' Decides which input line PinChanged watches. It is written only by OuvrirConnexion.
    ''' </summary>
    Private _Mode As EnumMode
    ''' <summary>
    ''' Last accepted button level. It is reset to False on each open, so the first asserted reading
    ''' raises BoutonAppuye.
    ''' </summary>
    Private _Bouton As Boolean
    ''' <summary>
    ''' Time of the last accepted change. It starts at Date.MinValue, so the first change always
    ''' passes the 30 ms test.
    ''' </summary>
    Private _DateHeureEvenement As Date

    Public Event ConnexionChange(Sender As Object, e As EventArgs)

    Public Event BoutonAppuye(Sender As Object, e As EventArgs)

    Public Event BoutonRelache(Sender As Object, e As EventArgs)

    Private WriteOnly Property Bouton As Boolean
        Set(ByVal Value As Boolean)
            '30 millisecondes d'anti-rebond sur l'état du bouton poussoir
            Dim Dte As Date = DateTime.Now
            ' A reading only counts if it differs from the stored level and comes more than 30 ms
            ' after the last accepted change. A rejected change is dropped, not deferred. For
            ' example, a press accepted at t=0 followed by a release reported at t=20 ms leaves
            ' _Bouton True until the line changes again.
            If _Bouton <> Value Then
                'on vérifie que cela ne remet pas en cause l'état du bouton poussoir
                If Dte.Subtract(_DateHeureEvenement).TotalMilliseconds > 30 Then
                    _Bouton = Value
                    _DateHeureEvenement = Dte
                    If _Bouton Then
                        RaiseEvent BoutonAppuye(Me, New EventArgs)
                    Else
                        RaiseEvent BoutonRelache(Me, New EventArgs)
                    End If
                End If
            End If
        End Set
    End Property

#End Region


    Public Sub OuvrirConnexion(ByVal PortSerie As String, ByVal Mode As EnumMode)
        Try
            ' Closing first lets the caller reopen with another port or mode; it raises
            ' ConnexionChange if a port was open.
            FermerConnexion()
            _Mode = Mode
            PortName = PortSerie
            Select Case _Mode
                Case EnumMode.DTR_DSR
                    ' DTR is raised here, and DSR is the line PinChanged reads in this mode.
                    DtrEnable = True
                    RtsEnable = False
                    _Bouton = False
                Case EnumMode.RTS_CTS
                    DtrEnable = False
                    RtsEnable = True
                    _Bouton = False
                ' Both outputs are raised, but only CTS is read.
                Case EnumMode.DTR_RTS_CTS
                    DtrEnable = True
                    RtsEnable = True
                    _Bouton = False
            End Select
            ' Open throws if the port is missing or busy. The Catch rethrows unchanged, so
            ' ConnexionChange is not raised then.
            Open()
            RaiseEvent ConnexionChange(Me, New EventArgs)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Sub FermerConnexion()
        Try
            ' A port that is already closed is skipped, so ConnexionChange marks only real
            ' transitions. Errors from Close are logged rather than thrown.
            If IsOpen Then
                Close()
                RaiseEvent ConnexionChange(Me, New EventArgs)
            End If
        Catch ex As Exception
            TraceApp.Ecrire(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Ring, break and unwatched-line events are ignored. The Holding property gives the line's
    ''' current level, which the debounce filters.
    ''' </summary>
    Private Sub BoutonPoussoirRS232_PinChanged(sender As Object, e As SerialPinChangedEventArgs) Handles Me.PinChanged
        Select Case _Mode
            Case EnumMode.DTR_DSR
                If e.EventType = SerialPinChange.DsrChanged Then Bouton = DsrHolding
            Case EnumMode.RTS_CTS
                If e.EventType = SerialPinChange.CtsChanged Then Bouton = CtsHolding
            Case EnumMode.DTR_RTS_CTS
                If e.EventType = SerialPinChange.CtsChanged Then
                    Bouton = CtsHolding
                End If
        End Select
    End Sub

    ''' <summary>
    ''' DTR_DSR is the zero value, so it is the mode in effect before OuvrirConnexion runs.
    ''' </summary>
    Public Enum EnumMode
        DTR_DSR
        RTS_CTS
        DTR_RTS_CTS
    End Enum
End Class
End Namespace
