' Checks the custom controls by raising their protected focus, mouse, paint and draw handlers
' through Appeler, then reading state or sampling pixels. Painting goes into bitmaps built here,
' so colours can be tested with no screen capture. A one-colour red image list stands in as item
' images, so any pixel inside an image must equal Color.Red. Each test reuses its controls from
' step to step, so later expectations depend on the state earlier steps leave behind.
Imports System.Drawing.Drawing2D

Public Class ControlesTests

    ''' <summary>Paints the control through one of its paint methods into a bitmap.</summary>
    Private Shared Function Peindre(Controle As Control, Methode As String, Optional Zone As Rectangle = Nothing) As Bitmap
        ' The bitmap is the size of the control, so pixel coordinates match control coordinates.
        Dim Image As New Bitmap(Controle.Width, Controle.Height)
        Using g As Graphics = Graphics.FromImage(Image)
            g.Clear(Color.White)
            ' A Zone left at Nothing is the empty rectangle, which means a paint of the whole
            ' control. Any other Zone becomes the clip rectangle of a partial repaint.
            Appeler(Controle, Methode, New PaintEventArgs(g, If(Zone.IsEmpty, New Rectangle(0, 0, Controle.Width, Controle.Height), Zone)))
        End Using
        Return Image
    End Function

    ''' <summary>Draws item Index of an owner-drawn list into a bitmap.</summary>
    Private Shared Function DessinerElement(Controle As Control, Index As Integer) As Bitmap
        ' The 200×16 bounds match the 16×16 images, so an image drawn at the left edge fills the
        ' bitmap's height.
        Dim Image As New Bitmap(200, 16)
        Using g As Graphics = Graphics.FromImage(Image)
            ' The item is drawn unselected, black on white, so a red pixel can only come from the
            ' image.
            Appeler(Controle, "OnDrawItem", New DrawItemEventArgs(g, Controle.Font, New Rectangle(0, 0, 200, 16), Index, DrawItemState.None, Color.Black, Color.White))
        End Using
        Return Image
    End Function

    Private Shared Function ListeImages() As ImageList
        Dim Images As New ImageList With {.ImageSize = New Size(16, 16)}
        Dim Carre As New Bitmap(16, 16)
        Using g As Graphics = Graphics.FromImage(Carre)
            ' A solid red square makes a single pixel sample enough to tell that the image was
            ' drawn.
            g.Clear(Color.Red)
        End Using
        Images.Images.Add(Carre)
        Return Images
    End Function

    <Fact>
    Public Sub PickersHintItemsColoursAndFonts()
        FilUI.SurFormulaire(Sub(Fenetre)
            Dim Choix As New Controles.ComboBox With {.Location = New Point(0, 0), .TexteInformation = "Rechercher", .ActiverTexteInformation = True}
            Dim Couleurs As New Controles.ColorComboBox With {.Location = New Point(0, 40)}
            Dim Polices As New Controles.FontComboBox With {.Location = New Point(0, 80)}
            Dim Saisie As New Controles.ColorTextBox With {.Location = New Point(0, 120)}
            Dim Bouton As New Button With {.Location = New Point(0, 160)}
            ' The button goes on the form first and takes the focus, so Choix starts unfocused and
            ' shows its hint.
            Afficher(Fenetre, Bouton)
            Fenetre.Controls.AddRange(New Control() {Choix, Couleurs, Polices, Saisie})
            ' The hint shows while the box is empty and unfocused, and goes on focus.
            Assert.True(Choix.TexteInformationAffiche)
            Assert.Equal("Rechercher", Choix.Text)
            Assert.Equal(Color.Gray, Choix.ForeColor)
            Choix.Focus()
            Application.DoEvents()
            Assert.False(Choix.TexteInformationAffiche)
            Assert.Equal("", Choix.Text)
            ' An item chosen by code while the hint shows replaces it, and focus keeps it.
            Bouton.Focus()
            Application.DoEvents()
            Assert.True(Choix.TexteInformationAffiche)
            Choix.Items.Add("a")
            Choix.SelectedIndex = 0
            Assert.False(Choix.TexteInformationAffiche)
            Assert.Equal(SystemColors.WindowText, Choix.ForeColor)
            Choix.Focus()
            Application.DoEvents()
            Assert.Equal("a", Choix.Text)

            Choix.ChargerItems({"a", "b", "c"}, "b")
            ' ChargerItems selects the named item when the list holds it.
            Assert.Equal("b", Choix.SelectedItem)
            Choix.ChargerItems({"b", "d"}, "z")
            ' When the named item "z" is missing, the current selection "b" is kept because the
            ' new list still holds it.
            Assert.Equal("b", Choix.SelectedItem)
            Choix.ChargerItems({"e", "f"}, "z")
            ' When neither the named item nor the current one is in the new list, the first item
            ' is selected.
            Assert.Equal(0, Choix.SelectedIndex)

            ' Image items are drawn with their image, indented by Retrait.
            Choix.ImageList = ListeImages()
            Choix.Items.Clear()
            Choix.Items.Add(New ImageItem(1, "rouge", 0, 10))
            Dim Dessin As Bitmap = DessinerElement(Choix, 0)
            ' The indent pushes the image right: x = 12 falls on it, while x = 5 lies in the empty
            ' margin before it.
            Assert.Equal(Color.Red.ToArgb, Dessin.GetPixel(12, 8).ToArgb)
            Assert.NotEqual(Color.Red.ToArgb, Dessin.GetPixel(5, 8).ToArgb)

            Couleurs.Couleur = Color.Red
            Assert.Equal(Color.Red.ToArgb, Couleurs.Couleur.ToArgb)
            ' A colour with a known name shows that name as its text.
            Assert.Equal("Red", Couleurs.Text)
            ' Transparent is not offered in the list.
            Assert.DoesNotContain(Couleurs.Items.Cast(Of ColorItem), Function(c) c.Valeur = "Transparent")
            ' Drawing the selected item paints a red swatch at x = 10.
            Assert.Equal(Color.Red.ToArgb, DessinerElement(Couleurs, Couleurs.SelectedIndex).GetPixel(10, 8).ToArgb)
            Couleurs.CouleursAfficher = Controles.ColorComboBox.EnumCouleursCharger.Couleurs16
            Assert.Equal(16, Couleurs.Items.Count)
            Couleurs.CouleursAfficher = Controles.ColorComboBox.EnumCouleursCharger.CouleursVraie
            ' CouleursVraie loads 216 entries, compared with 16 for Couleurs16.
            Assert.Equal(216, Couleurs.Items.Count)
            Couleurs.Couleur = Color.FromArgb(51, 0, 255)
            ' Red 51, green 0 and blue 255 are 33, 00 and FF in hex, and this colour is shown by
            ' those six digits.
            Assert.Equal("3300FF", Couleurs.Text)

            ' The font list is exactly the families that offer a Regular style, in
            ' FontFamily.Families order.
            Assert.Equal(FontFamily.Families.Where(Function(f) f.IsStyleAvailable(FontStyle.Regular)).Select(Function(f) f.Name), Polices.Items.Cast(Of String))
            Assert.Equal(0, Polices.SelectedIndex)
            ' Drawing a font item is checked only for running without an exception.
            DessinerElement(Polices, 0)

            Dim Changements As Integer = 0
            AddHandler Saisie.ColorChanged, Sub() Changements += 1
            Saisie.Color = Color.FromArgb(&H12, &H34, &H56)
            ' Red 0x12, green 0x34 and blue 0x56 give the text "123456".
            Assert.Equal("123456", Saisie.Text)
            Assert.True(Changements >= 1)
            Saisie.Controls(0).Text = "F"
            ' Typing the single digit "F" in the inner text box gives red 240, so the text reads
            ' as F00000, with missing digits filled as zeros on the right.
            Assert.Equal(Color.FromArgb(240, 0, 0), Saisie.Color)
        End Sub)
    End Sub

    <Fact>
    Public Sub OtherControlsDrawAndTreeViewDoubleClickRule()
        FilUI.SurFormulaire(Sub(Fenetre)
            Dim Etiquette As New Controles.Label With {.Size = New Size(100, 40), .Text = "", .AppliquerDegrade = True, .Couleur1 = Color.Red, .Couleur2 = Color.Blue, .Degrade = LinearGradientMode.Vertical, .AutoSize = True}
            Dim Liste As New Controles.ListBox With {.DrawMode = DrawMode.OwnerDrawFixed, .ImageList = ListeImages()}
            Dim Vue As New Controles.ListView With {.View = View.List, .CheckBoxes = True, .Size = New Size(200, 100)}
            Dim Calendrier As New Controles.MonthCalendar
            Dim Panneau As New Controles.FlowLayoutPanel With {.Size = New Size(50, 50), .UtiliserDegrade = True, .Couleur1 = Color.Black, .Couleur2 = Color.White}
            Dim Arbre As New Controles.TreeView With {.Size = New Size(200, 200)}
            Afficher(Fenetre, Etiquette)
            Fenetre.Controls.AddRange(New Control() {Liste, Vue, Calendrier, Panneau, Arbre})
            ' AutoSize, set in the initializer, ends up false, so the 100×40 size the pixel checks
            ' rely on holds.
            Assert.False(Etiquette.AutoSize)
            Dim Degrade As Bitmap = Peindre(Etiquette, "OnPaint")
            ' The vertical gradient runs from red at the top (y = 1) to blue at the bottom (y =
            ' 38).
            Assert.True(Degrade.GetPixel(50, 1).R > 200 AndAlso Degrade.GetPixel(50, 38).B > 200)
            ' Repainting the lower half draws it as the whole paint did.
            Etiquette.Text = "Texte"
            Etiquette.TextAlign = ContentAlignment.MiddleCenter
            Degrade = Peindre(Etiquette, "OnPaint")
            Dim Moitie As Bitmap = Peindre(Etiquette, "OnPaint", New Rectangle(0, 20, 100, 20))
            ' Compares every pixel of rows 20 to 39, text included, between the full paint and the
            ' clipped paint.
            For y = 20 To 39
                For x = 0 To 99
                    Assert.Equal(Degrade.GetPixel(x, y), Moitie.GetPixel(x, y))
                Next
            Next

            Liste.Items.Add(New ImageItem(1, "élément", 0))
            ' The list item's image is drawn from the left edge, so x = 8 is red.
            Assert.Equal(Color.Red.ToArgb, DessinerElement(Liste, 0).GetPixel(8, 8).ToArgb)

            Dim Fond As Bitmap = Peindre(Panneau, "OnPaintBackground")
            ' The panel's gradient runs from black at the top (y = 1) to white at the bottom (y =
            ' 48).
            Assert.True(Fond.GetPixel(25, 1).R < 20 AndAlso Fond.GetPixel(25, 48).R > 230)
            Panneau.UtiliserDegrade = False
            ' With the gradient off, the background is plain BackColor.
            Assert.Equal(Panneau.BackColor.ToArgb, Peindre(Panneau, "OnPaintBackground").GetPixel(25, 25).ToArgb)

            ' A click on an item's label toggles its check box.
            Dim Element As ListViewItem = Vue.Items.Add("coché")
            Dim Libelle As Rectangle = Element.GetBounds(ItemBoundsPortion.Label)
            ' The click lands two pixels inside the label, not on the check box.
            Appeler(Vue, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, Libelle.X + 2, Libelle.Y + 2, 0))
            Assert.True(Element.Checked)
            Calendrier.SetDate(New Date(2024, 5, 15))
            ' Setting a date and refreshing exercises the calendar's drawing, with no assertion.
            Calendrier.Refresh()

            ' A double click neither expands nor collapses when the rule is on.
            Dim Un As TreeNode = Arbre.Nodes.Add("un"), Deux As TreeNode = Arbre.Nodes.Add("deux")
            Un.Nodes.Add("un.1")
            Deux.Nodes.Add("deux.1")
            Arbre.EmpecherDevelopperReduireDoubleClic = True
            ' A mouse-down with a click count of 2 starts a double click, during which Expand is
            ' blocked.
            Appeler(Arbre, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 2, 5, 5, 0))
            Un.Expand()
            Assert.False(Un.IsExpanded)
            ' A single click ends the double click, so the next Expand goes through.
            Appeler(Arbre, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
            Un.Expand()
            Assert.True(Un.IsExpanded)
            Appeler(Arbre, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 2, 5, 5, 0))
            Un.Collapse()
            ' During a new double click, Collapse is blocked just as Expand was.
            Assert.True(Un.IsExpanded)
            ' Once the double click is released, other collapses go through.
            Appeler(Arbre, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 2, 5, 5, 0))
            Un.Collapse()
            Assert.False(Un.IsExpanded)

            ' One top-level branch open at a time; a parent hands its selection to its first leaf.
            Arbre.DevelopperNoeudReduireAutresNoeuds = True
            Appeler(Arbre, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
            Un.Expand()
            Deux.Expand()
            ' Expanding Deux collapses Un, because the click at (5, 5) came first with the rule
            ' on.
            Assert.False(Un.IsExpanded)
            Arbre.EmpecherSelectionNoeudParent = True
            Arbre.SelectedNode = Un
            ' Selecting a parent moves the selection to its first child.
            Assert.Equal("un.1", Arbre.SelectedNode.Text)
        End Sub)
    End Sub

End Class
