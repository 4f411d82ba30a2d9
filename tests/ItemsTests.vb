''' <summary>
''' Checks the list item types. Each item shows its Valeur text when placed in a Windows Forms list.
''' Each type's Comparer sorts by that text in ordinal order, ascending by default or descending
''' when given False, with the Id playing no part. Colour items instead sort by alpha, hue,
''' saturation and brightness.
''' </summary>
Public Class ItemsTests

    ''' <summary>
    ''' Sorts a copy of the items with the given comparer and returns their ToString texts, which
    ''' the asserts compare against the Valeur strings.
    ''' </summary>
    Private Shared Function Trier(Of T)(Elements As IEnumerable(Of T), Comparateur As IComparer(Of T)) As String()
        Dim Liste As New List(Of T)(Elements)
        Liste.Sort(Comparateur)
        Return Liste.Select(Function(e) e.ToString).ToArray()
    End Function

    <Fact>
    Public Sub ItemsShowTheirValueAndSortUpAndDown()
        FilUI.Executer(Sub()
            ' A list shows each item through its Valeur.
            Dim Liste As New ListBox
            Liste.Items.AddRange({New BoolItem(True, "oui"), New ByteItem(1, "un"), New ColorItem(Color.Red.ToArgb, "rouge"), New GuidItem(Guid.Empty, "vide"),
                                  New ImageItem(3, "image", 2), New IntItem(4, "quatre"), New LongItem(5L, "cinq"), New StringItem("s", "six")})
            ' GetItemText reads each item's display text, which must be the second constructor
            ' argument.
            Assert.Equal({"oui", "un", "rouge", "vide", "image", "quatre", "cinq", "six"}, Liste.Items.Cast(Of Object).Select(Function(i) Liste.GetItemText(i)))
        End Sub)

        ' Ordinal on Valeur: upper case before lower case, Id ignored.
        Dim Valeurs As String() = {"b", "A", "a", "B"}
        ' Ordinal order compares code points, so A (65) and B (66) come before a (97) and b (98).
        Dim Croissant As String() = {"A", "B", "a", "b"}
        Dim Decroissant As String() = {"b", "a", "B", "A"}
        Assert.Equal(Croissant, Trier(Valeurs.Select(Function(v, i) New BoolItem(i Mod 2 = 0, v)), New BoolItem.Comparer()))
        Assert.Equal(Decroissant, Trier(Valeurs.Select(Function(v, i) New BoolItem(i Mod 2 = 0, v)), New BoolItem.Comparer(False)))
        ' The Ids run against the text order, here 9, 8, 7, 6 for b, A, a, B, so sorting by Id
        ' would give B, a, A, b and fail.
        Assert.Equal(Croissant, Trier(Valeurs.Select(Function(v, i) New ByteItem(CByte(9 - i), v)), New ByteItem.Comparer()))
        Assert.Equal(Decroissant, Trier(Valeurs.Select(Function(v, i) New ByteItem(CByte(i), v)), New ByteItem.Comparer(False)))
        Assert.Equal(Croissant, Trier(Valeurs.Select(Function(v) New GuidItem(Guid.NewGuid, v)), New GuidItem.Comparer()))
        Assert.Equal(Decroissant, Trier(Valeurs.Select(Function(v) New GuidItem(Guid.NewGuid, v)), New GuidItem.Comparer(False)))
        Assert.Equal(Croissant, Trier(Valeurs.Select(Function(v, i) New IntItem(-i, v)), New IntItem.Comparer()))
        Assert.Equal(Decroissant, Trier(Valeurs.Select(Function(v, i) New IntItem(i, v)), New IntItem.Comparer(False)))
        Assert.Equal(Croissant, Trier(Valeurs.Select(Function(v, i) New LongItem(-i, v)), New LongItem.Comparer()))
        Assert.Equal(Decroissant, Trier(Valeurs.Select(Function(v, i) New LongItem(i, v)), New LongItem.Comparer(False)))
        Assert.Equal(Croissant, Trier(Valeurs.Select(Function(v) New StringItem("z" & v, v)), New StringItem.Comparer()))
        Assert.Equal(Decroissant, Trier(Valeurs.Select(Function(v) New StringItem("z" & v, v)), New StringItem.Comparer(False)))

        ' Colours by alpha, then hue, saturation and brightness; the name plays no part.
        Dim Couleurs = {New ColorItem(Color.Blue.ToArgb, "a"), New ColorItem(Color.Red.ToArgb, "b"), New ColorItem(Color.Gray.ToArgb, "c"),
                        New ColorItem(Color.FromArgb(128, Color.Lime).ToArgb, "d"), New ColorItem(Color.DarkRed.ToArgb, "e")}
        ' Trace: d has alpha 128 and comes first, and the rest are opaque. Gray, DarkRed and Red
        ' share hue 0: Gray, with saturation 0, comes first, then DarkRed before Red on brightness
        ' (about 0.27 against 0.5). Blue, at hue 240, is last.
        Assert.Equal({"d", "c", "e", "b", "a"}, Trier(Couleurs, New ColorItem.Comparer()))
    End Sub

End Class
