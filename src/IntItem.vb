' Links an Integer key to its display text. ToString returns the text for list controls, and the
' nested Comparer sorts items ordinally by text in the chosen direction.
Imports System.Collections.Generic

Public Class IntItem
    Public Property Id As Integer
    Public Property Valeur As String

    Public Sub New(ByVal Id As Integer, ByVal Valeur As String)
        Me.Id = Id
        Me.Valeur = Valeur
    End Sub

    Public Overrides Function ToString() As String
        Return _Valeur
    End Function

    Public Class Comparer
        Implements IComparer(Of IntItem)
        Private _Tri As Integer
        Public Sub New(Optional ByVal TriAscendant As Boolean = True)
            If TriAscendant Then
                _Tri = 1
            Else
                _Tri = -1
            End If
        End Sub

        Public Function Compare(ByVal x As IntItem, ByVal y As IntItem) As Integer Implements IComparer(Of IntItem).Compare
            ' Equal texts return 0 in either direction, so items sharing a Valeur but differing in
            ' Id are tied.
            Return _Tri * String.CompareOrdinal(x.Valeur, y.Valeur)
        End Function
    End Class
End Class
