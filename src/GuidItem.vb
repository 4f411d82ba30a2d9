' Associates a Guid key with the text displayed for it. ToString exposes the text to list
' controls, and the nested Comparer orders items ordinally by that text, ascending or descending.
Imports System.Collections.Generic

Public Class GuidItem
    Public Property Id As Guid
    Public Property Valeur As String

    Public Sub New(ByVal Id As Guid, ByVal Valeur As String)
        Me.Id = Id
        Me.Valeur = Valeur
    End Sub

    Public Overrides Function ToString() As String
        Return _Valeur
    End Function

    Public Class Comparer
        Implements IComparer(Of GuidItem)
        Private _Tri As Integer
        Public Sub New(Optional ByVal TriAscendant As Boolean = True)
            If TriAscendant Then
                _Tri = 1
            Else
                _Tri = -1
            End If
        End Sub

        Public Function Compare(ByVal x As GuidItem, ByVal y As GuidItem) As Integer Implements IComparer(Of GuidItem).Compare
            ' A Nothing item throws because x.Valeur is read directly, but a Nothing Valeur sorts
            ' first when ascending.
            Return _Tri * String.CompareOrdinal(x.Valeur, y.Valeur)
        End Function
    End Class
End Class
