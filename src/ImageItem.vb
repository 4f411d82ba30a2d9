''' <summary>
''' Carries a key of any type, its display text, an image index and a Retrait value for list
''' controls. The shorter constructors chain to the four-argument one, defaulting IndexImage to -1
''' and Retrait to 0.
''' </summary>
Public Class ImageItem
    Public Property Id As Object
    Public Property Valeur As String
    Public Property IndexImage As Integer
    Public Property Retrait As Integer

    ''' <summary>
    ''' Leaves Id and Valeur as Nothing, so ToString returns Nothing until Valeur is set.
    ''' </summary>
    Sub New()
    End Sub

    Sub New(ByVal Id As Object, ByVal Valeur As String)
        Me.New(Id, Valeur, -1, 0)
    End Sub

    Sub New(ByVal Id As Object, ByVal Valeur As String, ByVal IndexImage As Integer)
        Me.New(Id, Valeur, IndexImage, 0)
    End Sub

    Sub New(ByVal Id As Object, ByVal Valeur As String, ByVal IndexImage As Integer, ByVal Retrait As Integer)
        Me.Id = Id
        Me.Valeur = Valeur
        Me.IndexImage = IndexImage
        Me.Retrait = Retrait
    End Sub

    Public Overrides Function ToString() As String
        Return _Valeur
    End Function
End Class
