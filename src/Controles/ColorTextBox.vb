' A panel for typing a colour as six hex digits in an embedded borderless TextBox, with a swatch
' of that colour painted to its left. Typed text is filtered in KeyPress and then parsed in
' TextChanged, which sets _Couleur, repaints and raises ColorChanged. The Color setter works the
' other way by writing the hex text. The border is drawn by the window itself through
' CreateParams, so changing BorderStyle needs a new handle.
Imports System.ComponentModel

Namespace Controles
Public Class ColorTextBox : Inherits Panel

    Private Const LARGEUR_COULEUR As Integer = 28
    Private Const MARGES As Integer = 4
    Private _RectCouleur As Rectangle
    Private _Couleur As Color
    Private WithEvents _txtCouleur As TextBox
    Private _BorderStyle As BorderStyle

    Public Event ColorChanged(sender As Object, e As EventArgs)

    Public Property BorderStyle As BorderStyle
        Get
            Return _BorderStyle
        End Get
        Set(value As BorderStyle)
            _BorderStyle = value
            ' CreateParams is only read when the handle is created, so the handle is rebuilt to
            ' apply the new border.
            RecreateHandle()
            Invalidate()
        End Set
    End Property

    Public Property Color() As Color
        Get
            Return _Couleur
        End Get
        Set(ByVal value As Color)
            If _Couleur <> value Then
                _Couleur = value
                ' Only the red, green and blue bytes are written as hex. Setting the text also
                ' runs txtCouleur_TextChanged.
                _txtCouleur.Text = _Couleur.R.ToString("X2") & _Couleur.G.ToString("X2") & _Couleur.B.ToString("X2")
                Invalidate()
                RaiseEvent ColorChanged(Me, New EventArgs())
            End If
        End Set
    End Property

    Public Overrides Property Text() As String
        Get
            Return _txtCouleur.Text
        End Get
        Set(ByVal value As String)
            MyBase.Text = ""
        End Set
    End Property

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim CP As CreateParams = MyBase.CreateParams
            Select Case _BorderStyle
                ' FixedSingle adds bit &H800000 to the window style and Fixed3D adds &H20000 to
                ' the extended style. None adds neither.
                Case BorderStyle.FixedSingle : CP.Style = (CP.Style Or &H800000)
                Case BorderStyle.Fixed3D : CP.ExStyle = (CP.ExStyle Or &H20000)
            End Select
            Return CP
        End Get
    End Property

    Public Sub New()
        ' Setting ClientSize can lay the control out before _txtCouleur exists, which is why
        ' OnLayout checks it for Nothing.
        ClientSize = New Size(100, 21)
        _BorderStyle = BorderStyle.FixedSingle
        _txtCouleur = New TextBox
        _txtCouleur.BorderStyle = Windows.Forms.BorderStyle.None
        _txtCouleur.MaxLength = 6
        Controls.Add(_txtCouleur)
        _Couleur = Drawing.Color.Black
        ' The new text box is empty, so this writes "000000". Its TextChanged parse gives black,
        ' matching _Couleur.
        _txtCouleur.Text = _txtCouleur.Text.PadRight(6, "0"c)
    End Sub

    Protected Overrides Sub OnLayout(levent As LayoutEventArgs)
        ' With a client height of 21, the swatch is (4,4,28,13) and the text box is placed at
        ' x=36, centred vertically.
        _RectCouleur = New Rectangle(MARGES, MARGES, LARGEUR_COULEUR, ClientSize.Height - 2 * MARGES)
        If _txtCouleur IsNot Nothing Then
            _txtCouleur.Size = New Size(ClientSize.Width - _txtCouleur.Location.X, ClientSize.Height)
            _txtCouleur.Location = New Point(_RectCouleur.Right + MARGES, (ClientSize.Height - _txtCouleur.Height) \ 2)
        End If
        MyBase.OnLayout(levent)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' Clearing with the text box's background makes the panel and the text box look like a
        ' single field.
        e.Graphics.Clear(_txtCouleur.BackColor)

        Dim Pinceau As New SolidBrush(_Couleur)
        e.Graphics.FillRectangle(Pinceau, _RectCouleur)
        e.Graphics.DrawRectangle(Pens.Black, _RectCouleur)
        Pinceau.Dispose()
        MyBase.OnPaint(e)
    End Sub

    Private Sub _txtCouleur_KeyDown(sender As Object, e As KeyEventArgs) Handles _txtCouleur.KeyDown
        ' KeyPress marks every control character except backspace as handled, so these chords are
        ' carried out here from KeyDown instead.
        If e.Control Then

            'TEXT
            If e.KeyCode = Keys.A Then           'Tout sélectionner 
                _txtCouleur.SelectionStart = 0
                _txtCouleur.SelectionLength = Me.Text.Length
            ElseIf e.KeyCode = Keys.C Then       'Copier
                _txtCouleur.Copy()
            ElseIf e.KeyCode = Keys.X Then      'Couper
                _txtCouleur.Cut()
            ElseIf e.KeyCode = Keys.V Then      'Coller
                _txtCouleur.Paste()
            ElseIf e.KeyCode = Keys.Z Then      'Annuler
                _txtCouleur.Undo()
            End If
        End If
    End Sub

    Private Sub txtCouleur_KeyPress(sender As Object, e As KeyPressEventArgs) Handles _txtCouleur.KeyPress
        ' Upper-casing first lets a–f through as A–F. Any other character outside 0–9 and A–F,
        ' except backspace, is discarded.
        e.KeyChar = Char.ToUpperInvariant(e.KeyChar)
        If e.KeyChar < "0"c OrElse e.KeyChar > "9"c Then
            If e.KeyChar < "A"c OrElse e.KeyChar > "F"c Then
                If e.KeyChar <> vbBack Then e.Handled = True
            End If
        End If
    End Sub

    Private Sub txtCouleur_TextChanged(sender As Object, e As EventArgs) Handles _txtCouleur.TextChanged
        Dim IntValue As Integer
        Dim RValue As Integer
        Dim GValue As Integer
        Dim BValue As Integer
        ' Missing digits are padded with zeros on the right, so "F0" becomes "F00000", giving
        ' R=240, G=0, B=0, and an empty box gives black. If the text does not parse, for example
        ' after pasting non-hex text, _Couleur is kept but ColorChanged is still raised.
        If Integer.TryParse(_txtCouleur.Text.PadRight(6, "0"c), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, IntValue) Then
            RValue = (IntValue >> 16) And &HFF
            GValue = (IntValue >> 8) And &HFF
            BValue = IntValue And &HFF
            _Couleur = Color.FromArgb(RValue, GValue, BValue)
        End If
        Invalidate()
        RaiseEvent ColorChanged(Me, New EventArgs())
    End Sub

    Private Sub _txtCouleur_Validating(sender As Object, e As CancelEventArgs) Handles _txtCouleur.Validating
        ' When focus leaves, the box is filled out to the same six digits the parse already used.
        _txtCouleur.Text = _txtCouleur.Text.PadRight(6, "0"c)
    End Sub

End Class
End Namespace
