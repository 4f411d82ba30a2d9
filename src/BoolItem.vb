' Pairs a Boolean key with the text shown for it. ToString returns that text, so a list control
' displays Valeur while the code reads Id. The nested Comparer sorts items by the text.
Imports System.Collections.Generic

Public Class BoolItem
    Public Property Id As Boolean
    Public Property Valeur As String

    Public Sub New(ByVal Id As Boolean, ByVal Valeur As String)
        Me.Id = Id
        Me.Valeur = Valeur
    End Sub

    Public Overrides Function ToString() As String
        Return _Valeur
    End Function

    Public Class Comparer
        Implements IComparer(Of BoolItem)
        Private _Tri As Integer
        Public Sub New(Optional ByVal TriAscendant As Boolean = True)
            If TriAscendant Then
                _Tri = 1
            Else
                _Tri = -1
            End If
        End Sub

        Public Function Compare(ByVal x As BoolItem, ByVal y As BoolItem) As Integer Implements IComparer(Of BoolItem).Compare
            ' Multiplying by _Tri (1 or -1) flips the sign for descending order. Comparing "Non"
            ' with "Oui" gives a negative result when ascending and a positive one when
            ' descending.
            Return _Tri * String.CompareOrdinal(x.Valeur, y.Valeur)
        End Function
    End Class
End Class
