Imports System.Runtime.CompilerServices
Imports Syvivex.Fonctions
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.Net

Namespace Controles
    ''' <summary>
    ''' A DomainUpDown that edits an IPv4 address as four fields of 0 to 255. The base item list,
    ''' the base text and the base read-only flag are not used for the value.
    ''' </summary>
    Public Class IpAddressControl
        Inherits System.Windows.Forms.DomainUpDown

        ''' <summary>
        ''' Control.DoubleBuffered is protected, and this makes it settable from outside. The
        ''' constructor starts it at False.
        ''' </summary>
        Public Overloads Property DoubleBuffered As Boolean
            Get
                Return MyBase.DoubleBuffered
            End Get
            Set(ByVal Valeur As Boolean)
                MyBase.DoubleBuffered = Valeur
            End Set
        End Property

        ''' <summary>
        ''' Assignments are ignored, since arrow keys are handled in OnKeyDown rather than by the
        ''' base control.
        ''' </summary>
        <Browsable(False)>
        Public Overloads Property InterceptArrowKeys As Boolean
            Get
                Return MyBase.InterceptArrowKeys
            End Get
            Set(ByVal Valeur As Boolean)
            End Set
        End Property

        ''' <summary>
        ''' Assignments are ignored, so the item list cannot be replaced from outside.
        ''' </summary>
        <Browsable(False)>
        Public Overloads Property Items As DomainUpDown.DomainUpDownItemCollection
            Get
                Return MyBase.Items
            End Get
            Set(ByVal Valeur As DomainUpDown.DomainUpDownItemCollection)
            End Set
        End Property

        ''' <summary>
        ''' Assignments are ignored, because the text is always rebuilt from the four bytes by
        ''' AfficherTexte.
        ''' </summary>
        <Browsable(False)>
        Public Overrides Property Text As String
            Get
                Return MyBase.Text
            End Get
            Set(ByVal Valeur As String)
            End Set
        End Property

        Private _Valeur As Byte() = New Byte(3) {}                                                                      ' Valeur de l'adresse IP
        Private _Index As Integer                                                                                       ' Index de la position du caractère de saisie
        Private _Nombre As Integer                                                                                      ' Nombre saisit ou calculé
        Private _LargeurCaracteres As Single()                                                                          ' Largeur pour chaque caractère
        Private _ResetNombreSaisie As Boolean                                                                           ' Réinitialisation de saisie
        Private _LectureSeule As Boolean                                                                                ' Gestion de la propriété 'Lecture seule'
        Private _ClicBouton As Boolean                                                                                  ' Clic sur les bouton de défilement

        ''' <summary>
        ''' Exclusion de la propriété 'ReadOnly" pour les mêmes raisons que la propriété "Text".
        ''' </summary>
        ''' <remarks></remarks>
        Public Overloads Property [ReadOnly] As Boolean
            Get
                Return _LectureSeule
            End Get
            Set(ByVal Valeur As Boolean)
                ' The base control is always kept editable. The read-only state lives only in
                ' _LectureSeule, and each input handler checks it.
                MyBase.[ReadOnly] = False
                _LectureSeule = Valeur
            End Set
        End Property

        ''' <summary>
        ''' Valeur de l'adresse IP
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property Value As IPAddress
            Get
                Return New IPAddress(_Valeur)
            End Get
            Set(ByVal Valeur As IPAddress)

                ' Assigner la valeur de l'adresse IP
                Me._Valeur = Valeur.GetAddressBytes()

                ' Afficher dans le contrôle
                Me.AfficherTexte()

                ' Sélectionner le champs courant
                Me.SelectionnerChamps()

            End Set
        End Property

        ''' <summary>
        ''' Créer un champs de saisie d'adresse IP
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            MyBase.DoubleBuffered = False
            MyBase.InterceptArrowKeys = False
            ' The child at index 1 gets a default cursor and its own mouse-move handler, so
            ' dragging over the text re-selects the field the same way OnMouseMove does.
            Me.Controls(1).Cursor = Cursors.Default

            Me._Index = 0
            Me._Nombre = 0
            Me._ResetNombreSaisie = False
            Me.AfficherTexte()

            Me._LectureSeule = False
            Me._ClicBouton = False

            AddHandler Me.Controls(1).MouseMove, AddressOf MouseMoveZoneTexte

        End Sub

        ''' <summary>
        ''' Valider et assignationle nombre dans l'index associée
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub CalculerValeur()
            Dim ValeurInitiale As Byte() = CType(Me._Valeur.Clone(), Byte())

            ' Vérification des bornes min et max
            If Me._Nombre < 0 Then
                Me._Nombre = 255
            ElseIf Me._Nombre > 255 Then
                Me._Nombre = 0
            End If

            ' Assigner le nombre 
            Me._Valeur(Me._Index) = CByte(Me._Nombre)

            ' Afficher dans le contrôle 
            Me.AfficherTexte()

            ' Sélectionner le champs courant
            Me.SelectionnerChamps()

            ' Si la valeur à changée
            If (Not Me._Valeur.SequenceEqual(ValeurInitiale)) Then
                RaiseEvent ValueChanged(Me, New EventArgs)
            End If

        End Sub

        ''' <summary>
        ''' Afficher l'adresse IP au bon format
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub AfficherTexte()

            ' Afficher le texte
            MyBase.Text = String.Format("{0:D3} . {1:D3} . {2:D3} . {3:D3}", Me._Valeur(0), Me._Valeur(1), Me._Valeur(2), Me._Valeur(3))

            ' Mesurer la largeur de chaque caractère
            Me.MesurerLargeurCaracteres()

        End Sub

        ''' <summary>
        ''' Mesurer la largeur de chaque caractères
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub MesurerLargeurCaracteres()
            Dim Graphique As Graphics
            Dim Drapeaux As StringFormat
            Dim i As Integer

            ' Ajuster le nombre d'éléments du tableau en fonction du nombre de caractères
            Me._LargeurCaracteres = New Single(MyBase.Text.Length - 1) {}

            ' Créer une zone de dessin
            Graphique = Me.CreateGraphics()
            Graphique.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias

            ' Créer un objet de mise en forme pour spécifier quelques opérations d'affichage
            Drapeaux = New StringFormat(StringFormat.GenericTypographic)
            Drapeaux.FormatFlags = StringFormatFlags.MeasureTrailingSpaces

            ' Mesurer la largeur de chaque caractère
            For i = 0 To Me._LargeurCaracteres.Length - 1
                ' Measuring each growing prefix gives the right edge of every character, which
                ' OnMouseDown compares with the click X. Trailing spaces are measured so the
                ' spaces around each dot take width.
                Me._LargeurCaracteres(i) = Graphique.MeasureString(MyBase.Text.Substring(0, i + 1), Me.Font, Me.Width, Drapeaux).Width
            Next

            ' Supprimer toutes les ressources
            Graphique.Dispose()
            Drapeaux.Dispose()

        End Sub

        ''' <summary>
        ''' Sélectionner la partie éditable
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub SelectionnerChamps()

            ' Si champs modifiable
            If (Not Me._LectureSeule) Then

                ' Contrôler les limites d'index
                If Me._Index < 0 Then
                    Me._Index = 3
                ElseIf Me._Index > 3 Then
                    Me._Index = 0
                End If

                ' Assigner le Nombre en fonction de l'Index
                Me._Nombre = Me._Valeur(Me._Index)

                ' Sélectionner la partie de saisie (Chiffre et caractère fixe ". ")
                MyBase.Select(Me._Index * 6, 3)

            Else

                ' Ne pas afficher l'ascenceur "DomainUpDown" (fond bleu quand sélectionné)
                MyBase.Select(0, 0)

            End If

        End Sub

        Public Delegate Sub ValueChangedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
        Public Event ValueChanged As ValueChangedEventHandler

        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            ' Makes the first digit typed after gaining focus replace the field value.
            Me._ResetNombreSaisie = True
            API.HideCaret(Me.Controls(1).Handle)
            MyBase.OnGotFocus(e)
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            If (Not Me._LectureSeule) Then
                ' Moves one step per wheel event, whatever the size of the delta. A zero delta
                ' counts as down.
                If e.Delta > 0 Then
                    Me._Nombre += 1
                Else
                    Me._Nombre -= 1
                End If
                Me.CalculerValeur()
            End If
            API.HideCaret(Me.Controls(1).Handle)
            ' UpDownBase is not called: it would step the field again through UpButton/DownButton.
        End Sub

        Private Sub MouseMoveZoneTexte(ByVal sender As Object, ByVal e As MouseEventArgs)
            If Control.MouseButtons <> MouseButtons.None Then
                Me.SelectionnerChamps()
                API.HideCaret(Me.Controls(1).Handle)
            End If
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            If Control.MouseButtons <> MouseButtons.None Then
                Me.SelectionnerChamps()
                API.HideCaret(Me.Controls(1).Handle)
            End If
            MyBase.OnMouseMove(e)
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)

            If (Not Me._LectureSeule) Then
                ' While a spin button click is in progress, the field under the mouse is not
                ' re-selected. UpButton and DownButton set this flag and OnMouseUp clears it.
                If (Not Me._ClicBouton) Then

                    Dim PositionMouseX As Integer = 0, PositionIndex As Integer
                    Dim IndexOriginal As Integer = Me._Index

                    ' Finds the first character whose right edge is at or past the click. A click
                    ' beyond the end of the text gives the text length.
                    While (PositionMouseX < Me._LargeurCaracteres.Length) AndAlso (e.X > Me._LargeurCaracteres(PositionMouseX))
                        PositionMouseX += 1
                    End While

                    PositionIndex = 0
                    ' Characters 0 to 3 map to field 0, 4 to 9 to field 1, 10 to 15 to field 2,
                    ' and the rest to field 3. A click on character 8 selects field 1.
                    While (PositionIndex < 4) AndAlso (PositionMouseX > (PositionIndex * 6) + 3)
                        PositionIndex += 1
                    End While
                    Me._Index = PositionIndex

                    ' Only a move to another field restarts digit entry. Clicking the field
                    ' already selected keeps appending digits to it.
                    If (IndexOriginal <> Me._Index) Then
                        Me._ResetNombreSaisie = True
                    End If

                    Me.SelectionnerChamps()
                End If
            End If

            API.HideCaret(Me.Controls(1).Handle)

            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal mevent As MouseEventArgs)
            Me._ClicBouton = False
            Me.SelectionnerChamps()
            API.HideCaret(Me.Controls(1).Handle)
            MyBase.OnMouseUp(mevent)
        End Sub

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            If (Not Me._LectureSeule) Then

                ' Saisie type chiffre
                If (e.KeyCode >= Keys.D0 AndAlso e.KeyCode <= Keys.D9) OrElse (e.KeyCode >= Keys.NumPad0 AndAlso e.KeyCode <= Keys.NumPad9) Then
                    e.Handled = False

                Else

                    ' Incrémenter
                    If e.KeyCode = Keys.Up Then
                        Me._Nombre += 1
                        Me.CalculerValeur()

                        ' Décrémenter
                    ElseIf e.KeyCode = Keys.Down Then
                        Me._Nombre -= 1
                        Me.CalculerValeur()

                        ' Remettre à la valeur minimal
                    ElseIf e.KeyCode = Keys.Delete Then
                        Me._Nombre = 0
                        Me.CalculerValeur()

                        ' Index - 1, remettre à 0 
                    ElseIf e.KeyCode = Keys.Back Then
                        ' Backspace clears the current field to 0, then moves to the previous
                        ' field, wrapping from the first to the last.
                        Me._Nombre = 0
                        Me.CalculerValeur()
                        Me._Index -= 1
                        Me.SelectionnerChamps()
                        Me._ResetNombreSaisie = True

                        ' Gauche (Index - 1)
                    ElseIf e.KeyCode = Keys.Left Then
                        Me._Index -= 1
                        Me.SelectionnerChamps()
                        Me._ResetNombreSaisie = True

                        ' Droite (Index + 1)
                    ElseIf (e.KeyCode = Keys.Right OrElse e.KeyCode = Keys.Space) Then
                        Me._Index += 1
                        Me.SelectionnerChamps()
                        Me._ResetNombreSaisie = True

                    End If

                    e.Handled = True
                    e.SuppressKeyPress = True
                End If
            End If

            MyBase.OnKeyDown(e)
        End Sub

        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            If (Not Me._LectureSeule) Then
                Dim ValeurSaisie As Integer
                If Integer.TryParse(e.KeyChar, ValeurSaisie) Then
                    ' Typed digits shift into the field. With 25 stored, typing 5 gives (25 Mod
                    ' 100) * 10 + 5 = 255. Typing 1 next gives 55 * 10 + 1 = 551, which is over
                    ' 255, so the field restarts at 1.
                    Me._Nombre = ((Me._Nombre Mod 100) * 10) + ValeurSaisie
                    ' After focus, a field change or Backspace, the first digit replaces the field
                    ' instead of being appended to the old value.
                    If Me._ResetNombreSaisie OrElse Me._Nombre > 255 Then
                        Me._Nombre = ValeurSaisie
                    End If
                    Me._ResetNombreSaisie = False
                    Me.CalculerValeur()
                End If
                e.Handled = True
            End If
            MyBase.OnKeyPress(e)
        End Sub

        ''' <summary>
        ''' Redéfinition du comportement du bouton ascenseur vers le haut
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub UpButton()
            If (Not Me._LectureSeule) Then
                ' Marks a button click so OnMouseDown leaves the field index alone until
                ' OnMouseUp.
                Me._ClicBouton = True
                Me._Nombre += 1
                Me.CalculerValeur()
            End If
            API.HideCaret(Me.Controls(1).Handle)
        End Sub

        ''' <summary>
        ''' Redéfinition du comportement du bouton ascenseur vers le bas
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub DownButton()
            If (Not Me._LectureSeule) Then
                Me._ClicBouton = True
                Me._Nombre -= 1
                Me.CalculerValeur()
            End If
            API.HideCaret(Me.Controls(1).Handle)
        End Sub

    End Class
End Namespace


Namespace Controles
    ''' <summary>
    ''' A label drawn entirely by OnPaint, with an optional gradient background, an image at the
    ''' left, and text trimmed to fit next to the image. AutoSize is always false.
    ''' </summary>
    Public Class Label
        Inherits System.Windows.Forms.Label

#Region "Proprietes publiques"

        ''' <summary>
        ''' S'assure que le contrôle s'affiche sans scintillement (flicking) et réduit le scintillement pendant le redimensionnement.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overloads Property DoubleBuffered As Boolean
            Get
                Return MyBase.DoubleBuffered
            End Get
            Set(ByVal Valeur As Boolean)
                MyBase.DoubleBuffered = Valeur
            End Set
        End Property

        ''' <summary>
        ''' Déclarations propres au dégradé.
        ''' </summary>
        ''' <remarks></remarks>
        Private _Couleur1 As Color
        Private _Couleur2 As Color
        Private _AppliquerDegrade As Boolean
        Private _Degrade As LinearGradientMode

        ''' <summary>
        ''' Retourne ou définit la première couleur pour le dégradé.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property Couleur1 As Color
            Get
                Return Me._Couleur1
            End Get
            Set(ByVal Valeur As Color)
                Me._Couleur1 = Valeur
                Me.Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Retourne ou définit la seconde couleur pour le dégradé.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property Couleur2 As Color
            Get
                Return Me._Couleur2
            End Get
            Set(ByVal Valeur As Color)
                Me._Couleur2 = Valeur
                Me.Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Retourne ou définit une valeur indiquant si le contrôle doit être affiché avec un effet de dégradé.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property AppliquerDegrade As Boolean
            Get
                Return Me._AppliquerDegrade
            End Get
            Set(ByVal Valeur As Boolean)
                Me._AppliquerDegrade = Valeur
                Me.Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Retourne ou définit la direction de la transition de couleur.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property Degrade As LinearGradientMode
            Get
                Return Me._Degrade
            End Get
            Set(ByVal Valeur As LinearGradientMode)
                Me._Degrade = Valeur
                Me.Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' La propriété "ImageAlign" est masquée dans le Concepteur.
        ''' </summary>
        ''' <remarks></remarks>
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Overloads Property ImageAlign As ContentAlignment
            Get
                Return MyBase.ImageAlign
            End Get
            Set(ByVal Valeur As ContentAlignment)
                MyBase.ImageAlign = Valeur
            End Set
        End Property

        ''' <summary>
        ''' Choisir l'alignement de texte par défaut de "ContentAlignment.TopLeft" au lieu de "ContentAlignment.MiddleLeft".
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Property TextAlign As ContentAlignment
            Get
                Return MyBase.TextAlign
            End Get
            Set(ByVal Valeur As ContentAlignment)
                MyBase.TextAlign = Valeur
                Me.Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' La propriété dérivée "AutoSize" est masquée par le Concepteur.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Public Overrides Property AutoSize As Boolean
            Get
                Return MyBase.AutoSize
            End Get
            Set(ByVal Valeur As Boolean)
                ' Any value is replaced by False, so the label never sizes itself to its text.
                MyBase.AutoSize = False
            End Set
        End Property

        Private _UtiliserGdi As Boolean

        ''' <summary>
        ''' Définir ou retourne le modèle de rendu utilisé pour dessiner du text.
        ''' True = TextFormatFlags" de GDI, False = Classe StringFormat + StringTrimming de GDI+.
        ''' </summary>
        ''' <value>True pour utiliser TextFormatFlags de GDI, False pour utiliser la classe StringFormat + StringTrimming de GDI+. </value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property UtiliserGDI As Boolean
            Get
                Return _UtiliserGdi
            End Get
            Set(ByVal Valeur As Boolean)
                _UtiliserGdi = Valeur
                Me.Invalidate()
            End Set
        End Property

#End Region

#Region "Methodes"

        Private Const MARGE_IMAGE As Integer = 3

        ''' <summary>
        ''' Créer un objet
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            MyBase.DoubleBuffered = False
            Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
            Me.AutoSize = False
            Me._Couleur1 = Color.Gainsboro
            Me._Couleur2 = Color.Silver
            Me._AppliquerDegrade = False
            Me._Degrade = LinearGradientMode.Vertical
            Me._UtiliserGdi = True
            ' Set last in the constructor so the initial alignment is TopLeft.
            Me.TextAlign = ContentAlignment.TopLeft
        End Sub

        ''' <summary>
        ''' Remplace la méthode de classe de base "OnPaint".
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

            Dim PinceauDegrade As LinearGradientBrush = Nothing
            Dim Pinceau As SolidBrush = Nothing
            Dim RectangleImage As Rectangle, RectangleTexte As Rectangle
            Dim TailleTexteFinal As SizeF
            Dim Format As StringFormat = Nothing
            Dim DrapeauxFormatage As TextFormatFlags
            Dim Decalage As Integer, Centrage As Integer

            Try

                ' Ignorez si contrôle trop mince.
                If Me.ClientRectangle.Width <= 1 Then
                    Exit Sub
                ElseIf Me.ClientRectangle.Height <= 1 Then
                    Exit Sub
                End If

                ' Dégradé (arrière-plan).
                If Me._AppliquerDegrade Then
                    ' The gradient and the layout below always span the whole control, even when
                    ' only part of it is repainted.
                    PinceauDegrade = New LinearGradientBrush(Me.ClientRectangle, Me._Couleur1, Me._Couleur2, Me._Degrade)
                    e.Graphics.FillRectangle(PinceauDegrade, Me.ClientRectangle)
                End If

                ' Définir les zones d'affichage d'image et du texte
                If (Me.Image Is Nothing) Then
                    RectangleImage = Rectangle.Empty
                    RectangleTexte = Me.ClientRectangle
                Else
                    RectangleImage = New Rectangle(New Point(0, 0), New Size(Me.Image.Width, Me.Image.Height))
                    ' The text starts right after the image and gets the rest of the width. A
                    ' 200-pixel area with a 16-pixel image leaves 184 for the text.
                    RectangleTexte = New Rectangle(New Point(Me.Image.Width, 0), New Size(Me.ClientRectangle.Width - Me.Image.Width, Me.ClientRectangle.Height))
                End If

                ' Calculer la taille du texte après le troncage de la fin du texte
                If (Me._UtiliserGdi) Then
                    DrapeauxFormatage = TextFormatFlags.EndEllipsis
                    TailleTexteFinal = TextRenderer.MeasureText(MyBase.Text, Me.Font, RectangleTexte.Size, DrapeauxFormatage)
                Else
                    ' Format is only created for GDI+ drawing. The alignment branches below touch
                    ' it only when _UtiliserGdi is false.
                    Format = New StringFormat
                    Format.Trimming = StringTrimming.Character
                    TailleTexteFinal = e.Graphics.MeasureString(MyBase.Text, Me.Font, RectangleTexte.Size, Format)
                End If

                ' Si la largeur du rectangle de texte est supérieure à la largeur du texte final
                ' ajuster la largeur du rectangle ( faire une correction de 1 pixel)
                If (RectangleTexte.Width > TailleTexteFinal.Width) Then
                    RectangleTexte.Width = CInt(TailleTexteFinal.Width + 1.0F)
                End If

                ' Si la hauteur du rectangle de texte est supérieure à la hauteur du texte final
                ' ajuster la hauteur du rectangle ( faire une correction de 1 pixel de la ligne basse invisible)
                If (RectangleTexte.Height > TailleTexteFinal.Height) Then
                    RectangleTexte.Height = CInt(TailleTexteFinal.Height + 1.0F)
                End If

                ' Balayage GDI+, choisir le format de texte et la position de l'image et du texte.
                Select Case TextAlign

                    Case ContentAlignment.TopLeft, ContentAlignment.TopCenter, ContentAlignment.TopRight

                        If (TextAlign = ContentAlignment.TopCenter) Then
                            ' Image and text move together as one block. With a width of 200, an
                            ' image of 16 and text of 80, the block shifts by 52, or by 104 for
                            ' right alignment. There is no shift when they do not fit.
                            Decalage = (Me.ClientRectangle.Width - RectangleImage.Width - RectangleTexte.Width) \ 2
                            If (Decalage > 0) Then
                                RectangleImage.X += Decalage
                                RectangleTexte.X += Decalage
                            End If
                            If (Me._UtiliserGdi) Then
                                DrapeauxFormatage = DrapeauxFormatage Or TextFormatFlags.Top Or TextFormatFlags.HorizontalCenter
                            Else
                                Format.Alignment = StringAlignment.Center
                                Format.LineAlignment = StringAlignment.Near
                            End If
                        ElseIf (TextAlign = ContentAlignment.TopRight) Then
                            Decalage = Me.ClientRectangle.Width - RectangleImage.Width - RectangleTexte.Width
                            If (Decalage > 0) Then
                                RectangleImage.X += Decalage
                                RectangleTexte.X += Decalage
                            End If
                            If (Me._UtiliserGdi) Then
                                DrapeauxFormatage = DrapeauxFormatage Or TextFormatFlags.Top Or TextFormatFlags.Right
                            Else
                                Format.Alignment = StringAlignment.Far
                                Format.LineAlignment = StringAlignment.Near
                            End If

                        Else

                            If (Me._UtiliserGdi) Then
                                DrapeauxFormatage = DrapeauxFormatage Or TextFormatFlags.Top Or TextFormatFlags.Left
                            Else
                                Format.Alignment = StringAlignment.Near
                                Format.LineAlignment = StringAlignment.Near
                            End If
                        End If

                        ' In the top row, a tall image drives the centring. With an image 32 high
                        ' and text 14 high, the text moves down 9.
                        Centrage = (RectangleImage.Height - RectangleTexte.Height) \ 2
                        If (Centrage > 0) Then
                            RectangleTexte.Y += Centrage
                        End If

                    Case ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight

                        If (TextAlign = ContentAlignment.MiddleCenter) Then
                            Decalage = (Me.ClientRectangle.Width - RectangleImage.Width - RectangleTexte.Width) \ 2
                            If (Decalage > 0) Then
                                RectangleImage.X += Decalage
                                RectangleTexte.X += Decalage
                            End If
                            If (Me._UtiliserGdi) Then
                                DrapeauxFormatage = DrapeauxFormatage Or TextFormatFlags.VerticalCenter Or TextFormatFlags.HorizontalCenter
                            Else
                                Format.Alignment = StringAlignment.Center
                                Format.LineAlignment = StringAlignment.Center
                            End If
                        ElseIf (TextAlign = ContentAlignment.MiddleRight) Then
                            Decalage = Me.ClientRectangle.Width - RectangleImage.Width - RectangleTexte.Width
                            If (Decalage > 0) Then
                                RectangleImage.X += Decalage
                                RectangleTexte.X += Decalage
                            End If
                            If (Me._UtiliserGdi) Then
                                DrapeauxFormatage = DrapeauxFormatage Or TextFormatFlags.VerticalCenter Or TextFormatFlags.Right
                            Else
                                Format.Alignment = StringAlignment.Far
                                Format.LineAlignment = StringAlignment.Center
                            End If
                        Else
                            If (Me._UtiliserGdi) Then
                                DrapeauxFormatage = DrapeauxFormatage Or TextFormatFlags.VerticalCenter Or TextFormatFlags.Left
                            Else
                                Format.Alignment = StringAlignment.Near
                                Format.LineAlignment = StringAlignment.Center
                            End If
                        End If

                        ' The middle row centres the image and the text each on its own within the
                        ' height.
                        Centrage = (Me.ClientRectangle.Height - RectangleImage.Height) \ 2
                        If (Centrage > 0) Then
                            RectangleImage.Y += Centrage
                        End If

                        Centrage = (Me.ClientRectangle.Height - RectangleTexte.Height) \ 2
                        If (Centrage > 0) Then
                            RectangleTexte.Y += Centrage
                        End If

                    Case ContentAlignment.BottomLeft, ContentAlignment.BottomCenter, ContentAlignment.BottomRight

                        If (TextAlign = ContentAlignment.BottomCenter) Then
                            Decalage = (Me.ClientRectangle.Width - RectangleImage.Width - RectangleTexte.Width) \ 2
                            If (Decalage > 0) Then
                                RectangleImage.X += Decalage
                                RectangleTexte.X += Decalage
                            End If
                            If (Me._UtiliserGdi) Then
                                DrapeauxFormatage = DrapeauxFormatage Or TextFormatFlags.Bottom Or TextFormatFlags.HorizontalCenter
                            Else
                                Format.Alignment = StringAlignment.Center
                                Format.LineAlignment = StringAlignment.Far
                            End If
                        ElseIf (TextAlign = ContentAlignment.BottomRight) Then
                            Decalage = Me.ClientRectangle.Width - RectangleImage.Width - RectangleTexte.Width
                            If (Decalage > 0) Then
                                RectangleImage.X += Decalage
                                RectangleTexte.X += Decalage
                            End If
                            If (Me._UtiliserGdi) Then
                                DrapeauxFormatage = DrapeauxFormatage Or TextFormatFlags.Bottom Or TextFormatFlags.Right
                            Else
                                Format.Alignment = StringAlignment.Far
                                Format.LineAlignment = StringAlignment.Far
                            End If
                        Else

                            If (Me._UtiliserGdi) Then
                                DrapeauxFormatage = DrapeauxFormatage Or TextFormatFlags.Bottom Or TextFormatFlags.Left
                            Else
                                Format.Alignment = StringAlignment.Near
                                Format.LineAlignment = StringAlignment.Far
                            End If
                        End If

                        ' The bottom row pushes both to the bottom, then raises the text by half
                        ' the height difference so it sits centred on the image.
                        Decalage = Me.ClientRectangle.Height - RectangleImage.Height
                        If (Decalage > 0) Then
                            RectangleImage.Y += Decalage
                        End If

                        Decalage = Me.ClientRectangle.Height - RectangleTexte.Height
                        If (Decalage > 0) Then
                            RectangleTexte.Y += Decalage
                        End If

                        Centrage = (RectangleImage.Height - RectangleTexte.Height) \ 2
                        If (Centrage > 0) Then
                            RectangleTexte.Y -= Centrage
                        End If

                End Select

                ' Affichage image.
                If (Me.Image IsNot Nothing) Then
                    If (RectangleImage <> Rectangle.Empty) Then
                        e.Graphics.DrawImage(MyBase.Image, RectangleImage)
                    End If
                End If

                ' Affichage du texte techno GDI
                If (MyBase.Text <> "") Then
                    If (Me._UtiliserGdi) Then
                        TextRenderer.DrawText(e.Graphics, MyBase.Text, MyBase.Font, RectangleTexte, MyBase.ForeColor, DrapeauxFormatage)
                    Else
                        Pinceau = New SolidBrush(MyBase.ForeColor)
                        e.Graphics.DrawString(MyBase.Text, MyBase.Font, Pinceau, RectangleTexte, Format)
                    End If
                End If

            Catch Ex As Exception
                Exit Sub
            Finally
                If (PinceauDegrade IsNot Nothing) Then
                    PinceauDegrade.Dispose()
                End If
                If (Pinceau IsNot Nothing) Then
                    Pinceau.Dispose()
                End If
                If (Format IsNot Nothing) Then
                    Format.Dispose()
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Calculer le rectangle de l'image et du texte dans la zone client.
        ''' </summary>
        ''' <param name="RectangleImage"></param>
        ''' <param name="RectangleTexte"></param>
        ''' <remarks></remarks>
        Private Sub ObtenirRectangleImageTexte(ByRef RectangleImage As Rectangle, ByRef RectangleTexte As Rectangle)

            If (Me.Image IsNot Nothing) Then

                Dim ClientWidthAjuste As Integer
                Dim ClientHeightAjuste As Integer

                ClientWidthAjuste = Me.ClientRectangle.Width
                ClientHeightAjuste = Me.ClientRectangle.Height - (MARGE_IMAGE * 2)

                ' Faire en sorte que la zone d'affichage de l'image soit toujours carrée.
                If (ClientWidthAjuste > Me.Image.Width) AndAlso (ClientHeightAjuste > Me.Image.Height) Then
                    RectangleImage = New Rectangle(Me.ClientRectangle.X, (Me.ClientRectangle.Height - ClientHeightAjuste) \ 2, Me.Image.Width, Me.Image.Height)
                ElseIf (ClientWidthAjuste > ClientHeightAjuste) Then
                    RectangleImage = New Rectangle(Me.ClientRectangle.X, MARGE_IMAGE, ClientHeightAjuste, ClientHeightAjuste)
                Else
                    RectangleImage = New Rectangle(Me.ClientRectangle.X, (Me.ClientRectangle.Height - ClientWidthAjuste) \ 2, ClientWidthAjuste, ClientWidthAjuste)
                End If

                ' Calculer le rectangle de texte (toujours si le texte est aligné sur le bord opposé).
                RectangleTexte = Rectangle.FromLTRB(RectangleImage.Right + MARGE_IMAGE, Me.ClientRectangle.Top, Me.ClientRectangle.Right, Me.ClientRectangle.Height)

            Else

                ' Aucune image. Affecter un rectangle vide.
                RectangleImage = Rectangle.Empty

                ' Calculer le rectangle de texte (toujours si le texte est aligné sur le bord opposé).
                RectangleTexte = Rectangle.FromLTRB(Me.ClientRectangle.X, Me.ClientRectangle.Top, Me.ClientRectangle.Right, Me.ClientRectangle.Height)

            End If

            RectangleTexte.Offset(0, 2)

        End Sub

#End Region
    End Class
End Namespace


Namespace Controles
    ''' <summary>
    ''' A list box whose items are ImageItem objects, each drawn with an optional image from
    ''' ImageList and an indentation given by Retrait.
    ''' </summary>
    Public Class ListBox
        Inherits System.Windows.Forms.ListBox

        Private _ImageList As ImageList                                                                                 ' ImageList

        ''' <summary>
        ''' Retourne la collection ImageList 
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public Property ImageList As ImageList
            Get
                Return Me._ImageList
            End Get
            Set(ByVal Valeur As ImageList)
                Me._ImageList = Valeur
            End Set
        End Property

        ''' <summary>
        ''' S'assure que le contrôle s'affiche sans scintillement (flicking) et réduit le scintillement pendant le redimensionnement.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overloads Property DoubleBuffered As Boolean
            Get
                Return MyBase.DoubleBuffered
            End Get
            Set(ByVal Valeur As Boolean)
                MyBase.DoubleBuffered = Valeur
            End Set
        End Property

        Private _UtiliserGdi As Boolean

        ''' <summary>
        ''' Définir ou retourne le modèle de rendu utilisé pour dessiner du text.
        ''' True = TextFormatFlags" de GDI, False = Classe StringFormat + StringTrimming de GDI+.
        ''' </summary>
        ''' <value>True pour utiliser TextFormatFlags de GDI, False pour utiliser la classe StringFormat + StringTrimming de GDI+. </value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property UtiliserGDI As Boolean
            Get
                Return _UtiliserGdi
            End Get
            Set(ByVal Valeur As Boolean)
                _UtiliserGdi = Valeur
                Me.Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Créer un Objet
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            MyBase.DoubleBuffered = False
            ' Item height is fixed at 16 pixels. Images are offset vertically by (16 - image
            ' height) / 2, so taller images overflow the row.
            MyBase.ItemHeight = 16
            Me._ImageList = Nothing
            Me._UtiliserGdi = True
        End Sub

        ''' <summary>
        ''' Dessiner l'objet
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub OnDrawItem(ByVal e As DrawItemEventArgs)

            Dim Rectangle As Rectangle
            Dim Element As ImageItem
            Dim Pinceau As SolidBrush = Nothing
            Dim LargeurImage As Integer
            Dim Formater As StringFormat = Nothing

            Try

                e.DrawBackground()
                e.DrawFocusRectangle()

                Try

                    ' An index of -1 is passed when there is no item to draw, and then only the
                    ' background and the focus rectangle are drawn.
                    If (e.Index <> ListBox.NoMatches) Then

                        ' Obtenir l'élément courant
                        Element = DirectCast(MyBase.Items(e.Index), ImageItem)


                        ' Dessiner l'image de l'élement
                        If (Me._ImageList IsNot Nothing) AndAlso (Element.IndexImage <> -1) Then
                            Me._ImageList.Draw(e.Graphics, e.Bounds.Left + Element.Retrait, e.Bounds.Top + CInt((e.Bounds.Height - Me._ImageList.ImageSize.Height) / 2), Element.IndexImage)
                            LargeurImage = Me._ImageList.ImageSize.Width
                        Else
                            LargeurImage = 0
                        End If

                        ' Calculer le rectangle de dessin
                        Rectangle = New Rectangle(e.Bounds.Left + LargeurImage + Element.Retrait, e.Bounds.Top, e.Bounds.Width - LargeurImage - Element.Retrait, e.Bounds.Height)

                        If (Me._UtiliserGdi) Then									' Technologie GDI.

                            Dim DrapeauxFormatage As TextFormatFlags = TextFormatFlags.EndEllipsis Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter
                            TextRenderer.DrawText(e.Graphics, Element.Valeur, e.Font, Rectangle, e.ForeColor, DrapeauxFormatage)

                        Else														' Technologie GDI+. 

                            ' Initialisation du formatage de la chaîne de texte.
                            Formater = New StringFormat
                            Formater.Alignment = StringAlignment.Near
                            Formater.LineAlignment = StringAlignment.Center
                            Formater.Trimming = StringTrimming.EllipsisCharacter
                            Formater.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit

                            ' Dessiner le texte de l'élement.
                            Pinceau = New SolidBrush(e.ForeColor)
                            e.Graphics.DrawString(Element.Valeur, e.Font, Pinceau, Rectangle, Formater)

                        End If

                    End If

                Catch

                End Try

            Catch Ex As Exception

            Finally

                If (Pinceau IsNot Nothing) Then
                    Pinceau.Dispose()
                End If
                If (Formater IsNot Nothing) Then
                    Formater.Dispose()
                End If

            End Try

            ' The DrawItem event is raised after this drawing, so its handlers draw on top.
            MyBase.OnDrawItem(e)

        End Sub

    End Class
End Namespace


Namespace Controles
    Public Class ListView
        Inherits System.Windows.Forms.ListView

        ''' <summary>
        ''' S'assure que le contrôle s'affiche sans scintillement (flicking) et réduit le scintillement pendant le redimensionnement.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overloads Property DoubleBuffered As Boolean
            Get
                Return MyBase.DoubleBuffered
            End Get
            Set(ByVal Valeur As Boolean)
                MyBase.DoubleBuffered = Valeur
            End Set
        End Property

        Public Sub New()
            MyBase.DoubleBuffered = False
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            ' 515 is the left-button double-click message. Dropping it means the second click of a
            ' quick pair reaches neither OnMouseDown nor the base double-click handling.
            If (m.Msg <> 515) Then			' Supprimer le double clic.
                MyBase.WndProc(m)
            End If
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            If (MyBase.CheckBoxes) Then
                Dim Item As ListViewItem = Me.GetItemAt(e.X, e.Y)
                If (Item IsNot Nothing) Then
                    ' With check boxes shown, clicking an item's label also toggles its check, not
                    ' only clicking the box itself.
                    If (Item.GetBounds(ItemBoundsPortion.Label).Contains(e.Location)) Then
                        Item.Checked = Not Item.Checked
                    End If
                End If
            End If
            MyBase.OnMouseDown(e)
        End Sub

    End Class
End Namespace


Namespace Controles
    ''' <summary>
    ''' A month calendar that ignores the mouse wheel.
    ''' </summary>
    Public Class MonthCalendar
        Inherits System.Windows.Forms.MonthCalendar

        ''' <summary>
        ''' S'assure que le contrôle s'affiche sans scintillement (flicking) et réduit le scintillement pendant le redimensionnement.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overloads Property DoubleBuffered As Boolean
            Get
                Return MyBase.DoubleBuffered
            End Get
            Set(ByVal Valeur As Boolean)
                MyBase.DoubleBuffered = Valeur
            End Set
        End Property

        Public Sub New()
            MyBase.DoubleBuffered = False
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            If (m.Msg <> 522) Then			' Supprimer la molette de la souris WM_MOUSEWHEEL.
                MyBase.WndProc(m)
            End If
        End Sub

    End Class
End Namespace
