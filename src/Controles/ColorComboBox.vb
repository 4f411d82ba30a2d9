' A read-only drop-down that lists colours and paints each row as a filled swatch followed by the
' colour's name. ChargerCouleurs builds the list from one of three palettes and binds it with the
' ARGB integer as the value. Selecting a row therefore reaches OnSelectedValueChanged, which is
' the only place _Couleur changes. The Couleur setter works the other way by assigning
' SelectedValue, so it only takes effect once items are loaded. The drop-down open and close
' events keep _MenuDeroule current, and WndProc uses it to ignore one kind of message while the
' list is closed.
Imports System.ComponentModel

Namespace Controles
Public Class ColorComboBox : Inherits System.Windows.Forms.ComboBox

    Public Sub New()
        ' Drawing mode and style are set through MyBase because the public DrawMode and
        ' DropDownStyle below are shadowed with fixed getters and empty setters. ChargerCouleurs
        ' then loads the default web palette.
        MyBase.DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed
        MyBase.DropDownStyle = ComboBoxStyle.DropDownList
        Call ChargerCouleurs()
    End Sub

    Private Const LARGEUR_COULEUR As Integer = 28
    Private Const MARGES As Integer = 2
    ''' <summary>
    ''' True only between OnDropDown and OnDropDownClosed, and read by WndProc.
    ''' </summary>
    Private _MenuDeroule As Boolean = False
    Private _CouleursAfficher As EnumCouleursCharger = EnumCouleursCharger.CouleursWeb
    ''' <summary>
    ''' Updated only from OnSelectedValueChanged, never directly by the Couleur setter.
    ''' </summary>
    Private _Couleur As Color = Drawing.Color.Black
    Private _AfficherCouleurTransparente As Boolean = False
    Private _UtiliserGdi As Boolean = True

    Public Enum EnumCouleursCharger
        Couleurs16
        CouleursWeb
        CouleursVraie
    End Enum


#Region "Proprietes"

    Public Property CouleursAfficher() As EnumCouleursCharger
        Get
            Return _CouleursAfficher
        End Get
        Set(ByVal value As EnumCouleursCharger)
            _CouleursAfficher = value
            ' Changing the palette rebinds the list at once, which also moves the selection and
            ' therefore _Couleur.
            Call ChargerCouleurs()
        End Set
    End Property

    Public Property Couleur() As Color
        Get
            Return _Couleur
        End Get
        Set(ByVal value As Color)
            ' With no items the request is dropped and Couleur keeps its previous value.
            If Me.Items.Count = 0 Then Exit Property
            ' SelectedValue is matched against each item's Id, which is an ARGB integer. If no
            ' item has that value, _Couleur stays as it was.
            SelectedValue = value.ToArgb
        End Set
    End Property

    Public Property AfficherCouleurTransparente() As Boolean
        Get
            Return _AfficherCouleurTransparente
        End Get
        Set(ByVal value As Boolean)
            ' Read only by ChargerCouleurs, so the choice shows up the next time the palette is
            ' loaded.
            _AfficherCouleurTransparente = value
        End Set
    End Property

    Public Shadows Property DoubleBuffered() As Boolean
        Get
            Return MyBase.DoubleBuffered
        End Get
        Set(ByVal Value As Boolean)
            MyBase.DoubleBuffered = Value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the property grid. The getter always reports OwnerDrawFixed and the setter
    ''' ignores its value, so OnDrawItem stays in charge of painting.
    ''' </summary>
    <Browsable(False)>
    Public Shadows Property DrawMode() As DrawMode
        Get
            Return DrawMode.OwnerDrawFixed
        End Get
        Set(ByVal value As DrawMode)

        End Set
    End Property

    ''' <summary>
    ''' Same pattern as DrawMode: the style is pinned to DropDownList, so the user can only pick a
    ''' listed colour.
    ''' </summary>
    <Browsable(False)>
    Public Shadows Property DropDownStyle() As ComboBoxStyle
        Get
            Return ComboBoxStyle.DropDownList
        End Get
        Set(ByVal value As ComboBoxStyle)

        End Set
    End Property

    Public Property UtiliserGDI() As Boolean
        Get
            Return _UtiliserGdi
        End Get
        Set(ByVal Value As Boolean)
            _UtiliserGdi = Value
            ' Repaints so the rows are redrawn with the other text renderer.
            Invalidate()
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Builds the items for the current palette, sorts them with ColorItem.Comparer and binds them.
    ''' Each ColorItem carries the ARGB value as Id and the shown text as Valeur.
    ''' </summary>
    Private Sub ChargerCouleurs()
        Dim Couleurs As New List(Of ColorItem)
        Select Case _CouleursAfficher
            Case EnumCouleursCharger.Couleurs16
                Couleurs.Add(New ColorItem(Drawing.Color.Cyan.ToArgb, Drawing.Color.Cyan.Name))
                Couleurs.Add(New ColorItem(Drawing.Color.Green.ToArgb, Drawing.Color.Green.Name))
                Couleurs.Add(New ColorItem(Drawing.Color.Navy.ToArgb, Drawing.Color.Navy.Name))
                Couleurs.Add(New ColorItem(Drawing.Color.Silver.ToArgb, Drawing.Color.Silver.Name))
                Couleurs.Add(New ColorItem(Drawing.Color.Black.ToArgb, Drawing.Color.Black.Name))
                Couleurs.Add(New ColorItem(Drawing.Color.Gray.ToArgb, Drawing.Color.Gray.Name))
                Couleurs.Add(New ColorItem(Drawing.Color.Olive.ToArgb, Drawing.Color.Olive.Name))
                Couleurs.Add(New ColorItem(Drawing.Color.Teal.ToArgb, Drawing.Color.Teal.Name))
                Couleurs.Add(New ColorItem(Drawing.Color.Blue.ToArgb, Drawing.Color.Blue.Name))
                Couleurs.Add(New ColorItem(Drawing.Color.Lime.ToArgb, Drawing.Color.Lime.Name))
                Couleurs.Add(New ColorItem(Drawing.Color.Purple.ToArgb, Drawing.Color.Purple.Name))
                Couleurs.Add(New ColorItem(Drawing.Color.White.ToArgb, Drawing.Color.White.Name))
                Couleurs.Add(New ColorItem(Drawing.Color.Magenta.ToArgb, Drawing.Color.Magenta.Name))
                Couleurs.Add(New ColorItem(Drawing.Color.Maroon.ToArgb, Drawing.Color.Maroon.Name))
                Couleurs.Add(New ColorItem(Drawing.Color.Red.ToArgb, Drawing.Color.Red.Name))
                Couleurs.Add(New ColorItem(Drawing.Color.Yellow.ToArgb, Drawing.Color.Yellow.Name))

            Case EnumCouleursCharger.CouleursWeb
                Dim pi As System.Reflection.PropertyInfo
                ' Each public static property of Color is a named colour. Transparent is skipped
                ' unless AfficherCouleurTransparente is set.
                For Each pi In GetType(Drawing.Color).GetProperties(System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public)
                    If _AfficherCouleurTransparente OrElse String.CompareOrdinal(pi.Name, "Transparent") <> 0 Then
                        Couleurs.Add(New ColorItem(Drawing.Color.FromName(pi.Name).ToArgb, pi.Name))
                    End If
                Next

            Case EnumCouleursCharger.CouleursVraie
                Dim r As Integer
                Dim g As Integer
                Dim b As Integer

                ' Steps of 51 give 0, 51, 102, 153, 204 and 255 per channel, so 6 × 6 × 6 = 216
                ' colours, each named by its hex digits. For example, r=51, g=0, b=255 gives
                ' "3300FF".
                For r = 0 To 255 Step 51
                    For g = 0 To 255 Step 51
                        For b = 0 To 255 Step 51
                            Couleurs.Add(New ColorItem(Drawing.Color.FromArgb(r, g, b).ToArgb, r.ToString("X2") & g.ToString("X2") & b.ToString("X2")))
                        Next
                    Next
                Next
        End Select

        Couleurs.Sort(New ColorItem.Comparer)

        ' The source is cleared first so the member names are set while nothing is bound, and only
        ' then is the new array attached.
        Me.DataSource = Nothing
        Me.ValueMember = "Id"
        Me.DisplayMember = "Valeur"
        Me.DataSource = Couleurs.ToArray
    End Sub

    ''' <summary>
    ''' Paints one row: a swatch LARGEUR_COULEUR wide inset by MARGES, a black frame, then the name
    ''' in the remaining space. For bounds at (0,0) with height 16, the swatch is (2,2,28,12) and
    ''' the text starts at x=32.
    ''' </summary>
    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        Dim rect As Rectangle
        Dim EItem As ColorItem
        Dim B As SolidBrush = Nothing
        Dim SF As StringFormat = Nothing
        e.DrawBackground()
        e.DrawFocusRectangle()
        Try
            If e.Index <> -1 Then
                EItem = DirectCast(Me.Items.Item(e.Index), ColorItem)
                ' This brush paints the swatch. In the DrawString path it is disposed and replaced
                ' by a foreground brush, and the Finally block disposes whichever brush B holds
                ' last.
                B = New SolidBrush(Color.FromArgb(EItem.Id))
                'Affichage couleur
                rect = New Rectangle(e.Bounds.Left + MARGES, e.Bounds.Top + MARGES, LARGEUR_COULEUR, e.Bounds.Height - 2 * MARGES)
                e.Graphics.FillRectangle(B, rect)
                'Trait autour
                e.Graphics.DrawRectangle(Pens.Black, rect)
                'Affichage texte
                rect = New Rectangle(rect.Right + MARGES, e.Bounds.Top, e.Bounds.Width - rect.Width - MARGES, e.Bounds.Height)
                ' Chooses TextRenderer (GDI) or Graphics.DrawString (GDI+). Both draw one line and
                ' trim a long name with an ellipsis.
                If _UtiliserGdi Then
                    Dim tff As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.SingleLine
                    TextRenderer.DrawText(e.Graphics, EItem.Valeur, e.Font, rect, e.ForeColor, tff)
                Else
                    SF = New StringFormat
                    SF.Alignment = StringAlignment.Near
                    SF.LineAlignment = StringAlignment.Center
                    SF.Trimming = StringTrimming.EllipsisCharacter ' Ellipsis
                    SF.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit
                    B.Dispose()
                    B = New SolidBrush(e.ForeColor)
                    e.Graphics.DrawString(EItem.Valeur, e.Font, B, rect, SF)
                End If
            End If
        Catch
        Finally
            ' Any drawing error is swallowed by the empty Catch, so the brush and format are still
            ' released and the base OnDrawItem still runs.
            If B IsNot Nothing Then B.Dispose()
            If SF IsNot Nothing Then SF.Dispose()
        End Try
        MyBase.OnDrawItem(e)
    End Sub

    Protected Overrides Sub OnSelectedValueChanged(e As EventArgs)
        ' SelectedValue is Nothing while the list is being rebound (DataSource set to Nothing). In
        ' that case the last colour is kept.
        If SelectedValue IsNot Nothing Then
            _Couleur = Color.FromArgb(CType(SelectedValue, Integer))
        End If
        MyBase.OnSelectedValueChanged(e)
    End Sub

    Protected Overrides Sub OnDropDown(e As EventArgs)
        _MenuDeroule = True
        MyBase.OnDropDown(e)
    End Sub

    Protected Overrides Sub OnDropDownClosed(e As EventArgs)
        _MenuDeroule = False
        MyBase.OnDropDownClosed(e)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Message &H20A is dropped unless the list is open, so it reaches the base combo box only
        ' while the list is dropped down.
        If m.Msg() = &H20A AndAlso _MenuDeroule = False Then Exit Sub
        MyBase.WndProc(m)
    End Sub

End Class
End Namespace
