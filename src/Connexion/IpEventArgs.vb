Namespace Connexion
    ''' <summary>
    ''' Event data of the TCP classes: the remote ip:port the event is about.
    ''' </summary>
    Public Class IpEventArgs
        Inherits EventArgs

        Private _IpDistanteEndPoint As System.Net.IPEndPoint

        Public ReadOnly Property IpDistanteEndPoint As System.Net.IPEndPoint
            Get
                Return _IpDistanteEndPoint
            End Get
        End Property

        Public Sub New(IpDistanteEndPoint As System.Net.IPEndPoint)
            _IpDistanteEndPoint = IpDistanteEndPoint
        End Sub
    End Class
End Namespace
