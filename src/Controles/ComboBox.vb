' A combo box that can show a grey hint while it is empty and unfocused. It also paints rows with
' an optional ImageList icon and indent, and reloads its items while keeping a selection.
' AfficherTexteInformation is the only place that puts the hint in or takes it out, and both focus
' changes and every hint-related setter call it. It writes Text with _AutoriserOnTextChanged
' cleared, and _TexteInformationAffiche records whether Text currently holds the hint rather than
' user input. The drop-down open and close events keep _MenuDeroule current for WndProc.
Namespace Controles
Public Class ComboBox : Inherits System.Windows.Forms.ComboBox

    ''' <summary>
    ''' Supplies the icons for OnDrawItem, which draws one only for items whose IndexImage is not
    ''' -1.
    ''' </summary>
    Private _ImageList As ImageList = Nothing
    Private _MenuDeroule As Boolean = False
    Private _ActiverTexteInformation As Boolean = False
    ''' <summary>
    ''' True while Text holds the hint rather than user text. It can be read through
    ''' TexteInformationAffiche.
    ''' </summary>
    Private _TexteInformationAffiche As Boolean = False
    Private _TexteInformation As String = ""
    Private _CouleurTexteInformation As Color = Drawing.Color.Gray
    Private _CouleurTexte As Color = Drawing.SystemColors.WindowText
    ''' <summary>
    ''' Cleared by AfficherTexteInformation around its own writes to Text.
    ''' </summary>
    Private _AutoriserOnTextChanged As Boolean = True
    Private _UtiliserGdi As Boolean = True


#Region "Proprietes"

    Public Property ImageList() As ImageList
        Get
            Return _ImageList
        End Get
        Set(ByVal Value As ImageList)
            _ImageList = Value
        End Set
    End Property

    Public Overloads Property DoubleBuffered() As Boolean
        Get
            Return MyBase.DoubleBuffered
        End Get
        Set(ByVal Value As Boolean)
            MyBase.DoubleBuffered = Value
        End Set
    End Property

    Public Property ActiverTexteInformation() As Boolean
        Get
            Return _ActiverTexteInformation
        End Get
        Set(ByVal Value As Boolean)
            _ActiverTexteInformation = Value
            AfficherTexteInformation()
        End Set
    End Property

    Public ReadOnly Property TexteInformationAffiche() As Boolean
        Get
            Return _TexteInformationAffiche
        End Get
    End Property

    <System.ComponentModel.DefaultValue("")>
    Public Property TexteInformation() As String
        Get
            Return _TexteInformation
        End Get
        Set(ByVal Value As String)
            _TexteInformation = Value
            AfficherTexteInformation()
        End Set
    End Property

    Public Property CouleurTexteInformation() As Color
        Get
            Return _CouleurTexteInformation
        End Get
        Set(ByVal Value As Color)
            _CouleurTexteInformation = Value
            AfficherTexteInformation()
        End Set
    End Property

    Public Property CouleurTexte() As Color
        Get
            Return _CouleurTexte
        End Get
        Set(ByVal Value As Color)
            _CouleurTexte = Value
            AfficherTexteInformation()
        End Set
    End Property

    Public Property UtiliserGDI() As Boolean
        Get
            Return _UtiliserGdi
        End Get
        Set(ByVal Value As Boolean)
            _UtiliserGdi = Value
            Invalidate()
        End Set
    End Property

#End Region

    Public Sub New()
        MyBase.DoubleBuffered = False
        ItemHeight = 16
    End Sub

    Private Sub AfficherTexteInformation()
        _AutoriserOnTextChanged = False
        ' The hint only works with the editable DropDown style. With any other style, or when the
        ' hint is disabled, a hint already shown is removed.
        If _ActiverTexteInformation AndAlso DropDownStyle = ComboBoxStyle.DropDown Then
            If Not Focused Then
                ' The hint is shown only over empty text and only if one is defined, so user text
                ' is never overwritten.
                If Not _TexteInformationAffiche AndAlso Text = "" AndAlso _TexteInformation <> "" Then
                    _TexteInformationAffiche = True
                    Text = _TexteInformation
                    ForeColor = _CouleurTexteInformation
                End If
            Else
                If _TexteInformationAffiche Then
                    _TexteInformationAffiche = False
                    Text = ""
                    ForeColor = _CouleurTexte
                End If
                ' Selects all on focus, so existing text can be replaced by typing directly.
                SelectAll()
            End If
        ElseIf _TexteInformationAffiche Then
            _TexteInformationAffiche = False
            Text = ""
            ForeColor = _CouleurTexte
        End If
        _AutoriserOnTextChanged = True
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        AfficherTexteInformation()
        MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        AfficherTexteInformation()
        MyBase.OnLostFocus(e)
    End Sub

    ''' <summary>
    ''' While _AutoriserOnTextChanged is False, the TextChanged event is not raised at all. Any
    ''' other change, such as a selection made by code, replaces the hint with real text.
    ''' </summary>
    Protected Overrides Sub OnTextChanged(e As EventArgs)
        ' Both checks use the same flag, so a Text write made inside AfficherTexteInformation
        ' leaves the hint state untouched and is not reported.
        If _AutoriserOnTextChanged AndAlso _TexteInformationAffiche Then
            _TexteInformationAffiche = False
            ForeColor = _CouleurTexte
        End If
        If _AutoriserOnTextChanged Then MyBase.OnTextChanged(e)
    End Sub

    ''' <summary>
    ''' Rows are cast to ImageItem inside the Try. An error, such as a row of another type, leaves
    ''' only the background and focus rectangle drawn.
    ''' </summary>
    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        Dim rect As Rectangle
        Dim EItem As ImageItem
        Dim B As SolidBrush = Nothing
        Dim LargeurImage As Integer
        Dim SF As StringFormat = Nothing

        e.DrawBackground()
        e.DrawFocusRectangle()

        Try
            If e.Index <> -1 Then
                EItem = DirectCast(Me.Items.Item(e.Index), ImageItem)
                If _ImageList IsNot Nothing AndAlso EItem.IndexImage <> -1 Then
                    ' The icon is placed after the item's Retrait indent and centred vertically.
                    ' For example, with a row 20 high and 16-pixel images it is drawn 2 pixels
                    ' down.
                    _ImageList.Draw(e.Graphics, e.Bounds.Left + EItem.Retrait, e.Bounds.Top + CInt((e.Bounds.Height - _ImageList.ImageSize.Height) / 2), EItem.IndexImage)
                    LargeurImage = _ImageList.ImageSize.Width
                Else
                    LargeurImage = 0
                End If
                ' The text starts after the indent plus the icon width. With Retrait 10 and a
                ' 16-pixel icon, the text starts at Left+26 and is 26 pixels narrower than the
                ' row.
                rect = New Rectangle(e.Bounds.Left + LargeurImage + EItem.Retrait, e.Bounds.Top, e.Bounds.Width - LargeurImage - EItem.Retrait, e.Bounds.Height)
                ' UtiliserGDI picks TextRenderer over Graphics.DrawString. Both draw one line
                ' trimmed with an ellipsis.
                If _UtiliserGdi Then
                    Dim tff As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.SingleLine
                    TextRenderer.DrawText(e.Graphics, EItem.Valeur, e.Font, rect, e.ForeColor, tff)
                Else
                    SF = New StringFormat
                    SF.Alignment = StringAlignment.Near
                    SF.LineAlignment = StringAlignment.Center
                    SF.Trimming = StringTrimming.EllipsisCharacter ' Ellipsis
                    SF.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit
                    B = New SolidBrush(e.ForeColor)
                    e.Graphics.DrawString(EItem.Valeur, e.Font, B, rect, SF)
                End If
            End If
        Catch ex As Exception
        Finally
            If B IsNot Nothing Then B.Dispose()
            If SF IsNot Nothing Then SF.Dispose()
        End Try
        MyBase.OnDrawItem(e)
    End Sub

    Protected Overrides Sub OnDropDown(e As EventArgs)
        _MenuDeroule = True
        MyBase.OnDropDown(e)
    End Sub

    Protected Overrides Sub OnDropDownClosed(e As EventArgs)
        _MenuDeroule = False
        MyBase.OnDropDownClosed(e)
    End Sub

    Protected Overrides Sub OnPreviewKeyDown(e As PreviewKeyDownEventArgs)
        ' Focus is taken while the list is open, before the key is processed.
        If DroppedDown Then Me.Focus()
        MyBase.OnPreviewKeyDown(e)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Message &H20A is ignored unless the list is open. _MenuDeroule is set by OnDropDown and
        ' cleared by OnDropDownClosed.
        If m.Msg() = &H20A AndAlso _MenuDeroule = False Then Exit Sub
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Replaces all items and picks the selection in this order: ItemSelection if listed, else the
    ''' item selected before the reload, else the first item. For example, with "B" previously
    ''' selected, the new list {"A","B"} and ItemSelection "X", it selects "B". An empty array
    ''' leaves the list empty with nothing selected.
    ''' </summary>
    Public Sub ChargerItems(Items As String(), ItemSelection As String)
        Dim ItemSelectionOld As String
        If SelectedItem IsNot Nothing Then
            ' Captured before Clear, which drops the selection.
            ItemSelectionOld = SelectedItem.ToString
        Else
            ItemSelectionOld = ""
        End If
        Me.Items.Clear()
        If Items.Length = 0 Then Exit Sub
        Me.Items.AddRange(Items)
        If Me.Items.Contains(ItemSelection) Then
            SelectedItem = ItemSelection
        ElseIf Me.Items.Contains(ItemSelectionOld) Then
            SelectedItem = ItemSelectionOld
        ElseIf Me.Items.Count <> 0 Then
            SelectedIndex = 0
        End If
    End Sub

End Class
End Namespace
