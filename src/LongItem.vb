' Binds a Long key to the text shown for it. ToString gives the text to list controls, and the
' nested Comparer orders items by that text, ordinally and in either direction.
Imports System.Collections.Generic

Public Class LongItem
    Public Property Id As Long
    Public Property Valeur As String

    Public Sub New(ByVal Id As Long, ByVal Valeur As String)
        Me.Id = Id
        Me.Valeur = Valeur
    End Sub

    Public Overrides Function ToString() As String
        Return _Valeur
    End Function

    Public Class Comparer
        Implements IComparer(Of LongItem)
        Private _Tri As Integer
        Public Sub New(Optional ByVal TriAscendant As Boolean = True)
            If TriAscendant Then
                _Tri = 1
            Else
                _Tri = -1
            End If
        End Sub

        Public Function Compare(ByVal x As LongItem, ByVal y As LongItem) As Integer Implements IComparer(Of LongItem).Compare
            ' Sorting uses Valeur only, never Id. So Id 2 with text "10" sorts before Id 1 with
            ' text "9" when ascending, because '1' precedes '9'.
            Return _Tri * String.CompareOrdinal(x.Valeur, y.Valeur)
        End Function
    End Class
End Class
