''' <summary>
''' Pairs a Byte key with its display text. ToString yields the text for list controls, and the
''' nested Comparer orders items by that text, ordinally, in either direction.
''' </summary>
Public Class ByteItem
    Public Property Id As Byte
    Public Property Valeur As String

    Public Sub New(ByVal Id As Byte, ByVal Valeur As String)
        Me.Id = Id
        Me.Valeur = Valeur
    End Sub

    Public Overrides Function ToString() As String
        Return _Valeur
    End Function

    Public Class Comparer
        Implements IComparer(Of ByteItem)
        Private _Tri As Integer
        Public Sub New(Optional ByVal TriAscendant As Boolean = True)
            If TriAscendant Then
                _Tri = 1
            Else
                _Tri = -1
            End If
        End Sub

        Public Function Compare(ByVal x As ByteItem, ByVal y As ByteItem) As Integer Implements IComparer(Of ByteItem).Compare
            ' Ordinal comparison goes by character code and is case-sensitive, so "Z" sorts before
            ' "a". A Nothing Valeur sorts first when ascending.
            Return _Tri * String.CompareOrdinal(x.Valeur, y.Valeur)
        End Function
    End Class
End Class
