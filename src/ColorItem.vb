' Stores a colour as a packed ARGB integer together with its display name, with ToString showing
' the name. The nested comparer orders colours by alpha, then hue, then saturation, then
' brightness, which groups a palette by shade rather than by name.
Imports System.Collections.Generic
Imports System.Drawing

Public Class ColorItem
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
        Implements IComparer(Of ColorItem)
        Public Sub New()
        End Sub

        Public Function Compare(ByVal x As ColorItem, ByVal y As ColorItem) As Integer Implements IComparer(Of ColorItem).Compare
            ' Id is decoded as a 32-bit ARGB value, so &HFFFF0000 is opaque red.
            Dim CX As Color = Color.FromArgb(x.Id)
            Dim CY As Color = Color.FromArgb(y.Id)
            ' Each key is compared only when all earlier keys tie. Opaque red (hue 0) sorts before
            ' opaque green (hue 120), and any colour with lower alpha sorts before any more opaque
            ' one.
            If CX.A < CY.A Then Return -1
            If CX.A > CY.A Then Return 1
            If CX.GetHue() < CY.GetHue Then Return -1
            If CX.GetHue() > CY.GetHue Then Return 1
            If CX.GetSaturation() < CY.GetSaturation Then Return -1
            If CX.GetSaturation() > CY.GetSaturation Then Return 1
            If CX.GetBrightness() < CY.GetBrightness Then Return -1
            If CX.GetBrightness() > CY.GetBrightness Then Return 1
            ' Returns zero only when alpha, hue, saturation and brightness all match; Valeur plays
            ' no part in the order.
            Return 0
        End Function

    End Class
End Class
