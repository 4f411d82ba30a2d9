' Pairs a string key with a separate display text. ToString returns the display text, and the
' nested Comparer orders items ordinally by it, ascending or descending.
Imports System.Collections.Generic

Public Class StringItem
    Public Property Id As String
    Public Property Valeur As String

    Public Sub New(ByVal Id As String, ByVal Valeur As String)
        Me.Id = Id
        Me.Valeur = Valeur
    End Sub

    Public Overrides Function ToString() As String
        ' Returns Valeur, not Id, so a list shows the label while Id keeps the key.
        Return _Valeur
    End Function

    Public Class Comparer
        Implements IComparer(Of StringItem)
        Private _Tri As Integer
        Public Sub New(Optional ByVal TriAscendant As Boolean = True)
            If TriAscendant Then
                _Tri = 1
            Else
                _Tri = -1
            End If
        End Sub

        Public Function Compare(ByVal x As StringItem, ByVal y As StringItem) As Integer Implements IComparer(Of StringItem).Compare
            ' Only Valeur is compared, so items with identical Id but different text are ordered
            ' by their text.
            Return _Tri * String.CompareOrdinal(x.Valeur, y.Valeur)
        End Function
    End Class
End Class
