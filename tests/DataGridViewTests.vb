' Exercises the grid type imported as Grille: alternating row colours, copying and pasting
' selected rows, moving them up and down, deleting them, and saving and reloading the column
' layout as XML. Each step works on the rows the previous step left, so the expected orders build
' on one another. Valeurs reads the first column, and Selectionner sets the exact rows an
' operation works on.
Imports Grille = Syvivex.Controles.DataGridView

Public Class DataGridViewTests

    Private Shared Function Valeurs(Vue As Grille) As String()
        ' Reads the first cell of each row, skipping the new-row placeholder.
        Return Enumerable.Range(0, Vue.RowCount).Where(Function(i) Not Vue.Rows(i).IsNewRow).Select(Function(i) CStr(Vue.Rows(i).Cells(0).Value)).ToArray()
    End Function

    Private Shared Sub Selectionner(Vue As Grille, ParamArray Lignes As Integer())
        ' Clears the selection first so that only the listed rows are selected.
        Vue.ClearSelection()
        For Each Ligne In Lignes
            Vue.Rows(Ligne).Selected = True
        Next
    End Sub

    <Fact>
    Public Sub RowsColouredCopiedPastedMovedDeletedAndLayoutSaved()
        FilUI.SurFormulaire(Sub(Fenetre)
            Dim Vue As New Grille With {.Size = New Size(500, 300), .AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                        .CouleurLignesPaires = Color.LightGray, .CouleurLignesImpaires = Color.White}
            Afficher(Fenetre, Vue)
            Vue.AjouterColonnes({New Grille.Colonne("Nom", "Le nom", 120, DataGridViewContentAlignment.MiddleLeft),
                                 New Grille.Colonne("Ville", "La ville", 80, DataGridViewContentAlignment.MiddleRight)})
            For Each Nom In {"a", "b", "c", "d"}
                Vue.Rows.Add(Nom, Nom.ToUpper)
            Next
            ' Row index 0 gets CouleurLignesImpaires, so rows are counted from one: the first is
            ' odd.
            Assert.Equal({Color.White, Color.LightGray, Color.White, Color.LightGray}, Vue.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.DefaultCellStyle.BackColor))

            Selectionner(Vue, 0, 2)
            Vue.CopierLignes()
            ' CollerLignes(1) inserts the copied rows a and c before index 1.
            Vue.CollerLignes(1)
            Assert.Equal({"a", "a", "c", "b", "c", "d"}, Valeurs(Vue))
            ' Without an index, CollerLignes appends the copied rows at the end.
            Vue.CollerLignes()
            Assert.Equal({"a", "a", "c", "b", "c", "d", "a", "c"}, Valeurs(Vue))

            Selectionner(Vue, 3)
            ' Row 3 (b) moves up to index 2, and the selection follows it there.
            Vue.MonterLignes()
            Assert.Equal({"a", "a", "b", "c", "c", "d", "a", "c"}, Valeurs(Vue))
            Assert.Equal({2}, Vue.ObtenirIndexLignesSelectionnees())
            Selectionner(Vue, 6, 7)
            ' Rows 6 and 7 are already last, so moving them down changes nothing.
            Vue.DescendreLignes()
            Assert.Equal({"a", "a", "b", "c", "c", "d", "a", "c"}, Valeurs(Vue))
            Selectionner(Vue, 5)
            ' Row 5 (d) moves down one place and swaps with a.
            Vue.DescendreLignes()
            Assert.Equal({"a", "a", "b", "c", "c", "a", "d", "c"}, Valeurs(Vue))
            Selectionner(Vue, 0, 1, 7)
            Vue.SupprimerLignes()
            Assert.Equal({"b", "c", "c", "a", "d"}, Valeurs(Vue))
            ' After the deletion the colours are recomputed: index 3, the fourth row, is even and
            ' so LightGray.
            Assert.Equal(Color.LightGray, Vue.Rows(3).DefaultCellStyle.BackColor)

            ' A combo cell starts editing without an exception.
            Dim Choix As New DataGridViewComboBoxColumn With {.Name = "Choix"}
            Choix.Items.AddRange("un", "deux")
            Vue.Columns.Add(Choix)
            ' Mono's own BeginEdit hands no editing control for a combo cell, so the control
            ' is handed in as the .NET grid does when a combo cell starts editing.
            Using Editeur As New DataGridViewComboBoxEditingControl With {.DropDownStyle = ComboBoxStyle.DropDownList}
                Appeler(Vue, "OnEditingControlShowing", New DataGridViewEditingControlShowingEventArgs(Editeur, Vue.DefaultCellStyle))
            End Using

            Dim Fichier As String = Path.Combine(DossierTemporaire(), "colonnes.xml")
            ' EcrireColonnes saves the layout to an XML file in a scratch folder that is unique to
            ' this test.
            Vue.EcrireColonnes(Fichier)
            Dim Lues As Grille.Colonne() = Vue.LireColonnes(Fichier)
            Assert.Equal({"Nom", "Ville", "Choix"}, Lues.Select(Function(c) c.Nom))
            Assert.Equal(DataGridViewContentAlignment.MiddleRight, Lues(1).Alignement)
            ' Reading back returns every column in order, including the combo column added without
            ' a Colonne, with each column's alignment and current width.
            Assert.Equal(Vue.Columns(0).Width, Lues(0).Largeur)
        End Sub)
    End Sub

End Class
