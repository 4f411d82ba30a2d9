' Extends the WinForms DataGridView with selection on right click, an edit mode that changes with
' where the user clicks, alternating row colours, a clipboard of rows and moving rows up and down.
' Layouts are described by Colonne records. They become real grid columns, or, when
' ColonnesVerticales is False, rows that hold the text in cell 0 and the name in Tag. They can be
' saved to or read from XML through Fonctions.SerialiserXml. Copy, paste, delete and move routines
' set _OperationEnCours, which silences CellValueChanged and RowValidating while rows are rebuilt.
' Moves copy the selected rows, compute target indexes, delete the rows, reinsert the copies, then
' reselect them.
Namespace Controles
Public Class DataGridView
    Inherits System.Windows.Forms.DataGridView
    ''' <summary>
    ''' Clipboard of rows filled by the public CopierLignes and read by the public CollerLignes. It
    ''' is replaced only when a copy finds a selection, so repeated pastes insert the same rows
    ''' again.
    ''' </summary>
    Private _LignesCopies As New List(Of LigneCopie)
    ''' <summary>
    ''' When True, a combo box cell commits as soon as it becomes dirty (see
    ''' OnCurrentCellDirtyStateChanged).
    ''' </summary>
    Private _ForcerRafraichissement As Boolean = False
    ''' <summary>
    ''' This is a plain Boolean, not a counter: a nested routine that finishes sets it back to False
    ''' even while its caller is still working.
    ''' </summary>
    Private _OperationEnCours As Boolean = False
    ''' <summary>
    ''' When True, rows whose Tag is Nothing can't be selected, and MonterLignes/DescendreLignes
    ''' step away from such rows.
    ''' </summary>
    Private _EmpecherSelectionLignesSansTag As Boolean = False
    Private _EmpecherSelectionCellule As Boolean = False
    ''' <summary>
    ''' When False, each Colonne is stored as a row, so every Index parameter of the column methods
    ''' below refers to a row.
    ''' </summary>
    Private _ColonnesVerticales As Boolean = True
    ''' <summary>
    ''' Used for rows at odd 0-based indexes, which are the even rows when counting from 1 (see
    ''' ColorierLignesGrille).
    ''' </summary>
    Private _CouleurLignesPaires As Color = Color.White
    Private _CouleurLignesImpaires As Color = Color.White

    ''' <summary>
    ''' Control.DoubleBuffered is Protected. The Shadows property below makes it public, and this
    ''' constructor starts it off.
    ''' </summary>
    Public Sub New()
        MyBase.DoubleBuffered = False
    End Sub

    Public Property ForcerRafraichissement As Boolean
        Get
            Return _ForcerRafraichissement
        End Get
        Set
            _ForcerRafraichissement = value
        End Set
    End Property
    Public Shadows Property DoubleBuffered As Boolean
        Get
            Return MyBase.DoubleBuffered
        End Get
        Set
            MyBase.DoubleBuffered = value
        End Set
    End Property
    Public Property EmpecherSelectionLignesSansTag As Boolean
        Get
            Return _EmpecherSelectionLignesSansTag
        End Get
        Set
            _EmpecherSelectionLignesSansTag = value
        End Set
    End Property
    Public Property EmpecherSelectionCellule As Boolean
        Get
            Return _EmpecherSelectionCellule
        End Get
        Set
            _EmpecherSelectionCellule = value
        End Set
    End Property
    Public Property ColonnesVerticales As Boolean
        Get
            Return _ColonnesVerticales
        End Get
        Set
            _ColonnesVerticales = value
        End Set
    End Property
    Public Property CouleurLignesPaires As Color
        Get
            Return _CouleurLignesPaires
        End Get
        Set
            _CouleurLignesPaires = value
            ' Recolours the existing rows at once. Rows added later are coloured by OnRowsAdded.
            ColorierLignesGrille()
        End Set
    End Property
    Public Property CouleurLignesImpaires As Color
        Get
            Return _CouleurLignesImpaires
        End Get
        Set
            _CouleurLignesImpaires = value
            ColorierLignesGrille()
        End Set
    End Property

    ''' <summary>
    ''' Snapshot of one row: the row's Tag plus the Value and Tag of each cell, in column index
    ''' order.
    ''' </summary>
    Public Class LigneCopie
        Public Tag As Object
        Public Cellules As CelluleCopie()

        Public Sub New(Tag As Object, Cellules As CelluleCopie())
            Me.Tag = Tag
            Me.Cellules = Cellules
        End Sub
    End Class

    Public Class CelluleCopie
        Public Valeur As Object
        Public Tag As Object

        Public Sub New(Valeur As Object, Tag As Object)
            Me.Valeur = Valeur
            Me.Tag = Tag
        End Sub
    End Class

    ''' <summary>
    ''' Describes one column for AjouterColonne and for XML storage. Texte is XmlIgnore, so after
    ''' LireColonnes it keeps its initial value and headers come back without text.
    ''' </summary>
    <Serializable>
    Public Class Colonne
        Public Enum EnumTypeColonne
            Bouton
            CaseCocher
            ListeDeroulante
            Image
            Lien
            Texte
        End Enum
        Public Nom As String = ""
        Public Largeur As Integer = 100
        Public Alignement As System.Windows.Forms.DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleLeft
        ''' <summary>
        ''' Held as an Integer. AjouterColonne only tells Image apart from everything else; every
        ''' other value yields a text box column.
        ''' </summary>
        Public TypeColonne As Integer = Colonne.EnumTypeColonne.Texte
        <Xml.Serialization.XmlIgnore>
        Public Texte As String = ""

        ''' <summary>
        ''' XmlSerializer needs a parameterless constructor. Every other constructor chains here
        ''' before setting its own fields.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal Nom As String)
            Me.New()
            Me.Nom = Nom
        End Sub

        Public Sub New(ByVal Nom As String, ByVal Texte As String)
            Me.New()
            Me.Nom = Nom
            Me.Texte = Texte
        End Sub

        Public Sub New(ByVal Nom As String, ByVal Alignement As DataGridViewContentAlignment)
            Me.New()
            Me.Nom = Nom
            Me.Alignement = Alignement
        End Sub

        Public Sub New(ByVal Nom As String, ByVal Texte As String, ByVal Alignement As DataGridViewContentAlignment)
            Me.New()
            Me.Nom = Nom
            Me.Texte = Texte
            Me.Alignement = Alignement
        End Sub

        Public Sub New(ByVal Nom As String, ByVal Largeur As Integer, ByVal Alignement As DataGridViewContentAlignment)
            Me.New()
            Me.Nom = Nom
            Me.Largeur = Largeur
            Me.Alignement = Alignement
        End Sub

        Public Sub New(ByVal Nom As String, ByVal Texte As String, ByVal Largeur As Integer, ByVal Alignement As DataGridViewContentAlignment)
            Me.New()
            Me.Nom = Nom
            Me.Texte = Texte
            Me.Largeur = Largeur
            Me.Alignement = Alignement
        End Sub
    End Class

    ''' <summary>
    ''' Before the base handling, selects what was right-clicked so that a context menu acts on it.
    ''' If the clicked item is already selected, the existing multi-selection is kept; otherwise it
    ''' is cleared first. Example in FullRowSelect: with rows 2 and 5 selected, a right click on row
    ''' 5 keeps both, while a right click on row 3 leaves only row 3. HitTest gives -1 for RowIndex
    ''' on the column header and -1 for ColumnIndex on the row header.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            Dim hti As DataGridView.HitTestInfo = Me.HitTest(e.X, e.Y)
            Select Case Me.SelectionMode
                Case DataGridViewSelectionMode.CellSelect
                    If hti.RowIndex <> -1 AndAlso hti.ColumnIndex <> -1 Then
                        If Not Me.Rows(hti.RowIndex).Cells(hti.ColumnIndex).Selected Then
                            Me.ClearSelection()
                        End If
                        Me.Rows(hti.RowIndex).Cells(hti.ColumnIndex).Selected = True
                    End If
                ' A click on a header (RowIndex -1) selects the whole column; a click in the body
                ' selects a single cell.
                Case DataGridViewSelectionMode.ColumnHeaderSelect
                    If hti.ColumnIndex <> -1 Then
                        If hti.RowIndex <> -1 Then
                            If Not Me.Rows(hti.RowIndex).Cells(hti.ColumnIndex).Selected Then
                                Me.ClearSelection()
                            End If
                            Me.Rows(hti.RowIndex).Cells(hti.ColumnIndex).Selected = True
                        Else
                            If Not Me.Columns(hti.ColumnIndex).Selected Then
                                Me.ClearSelection()
                            End If
                            Me.Columns(hti.ColumnIndex).Selected = True
                        End If
                    End If
                Case DataGridViewSelectionMode.FullColumnSelect
                    If hti.ColumnIndex <> -1 Then
                        If Not Me.Columns(hti.ColumnIndex).Selected Then
                            Me.ClearSelection()
                        End If
                        Me.Columns(hti.ColumnIndex).Selected = True
                    End If
                ' A click on a row header (ColumnIndex -1) selects the whole row; a click in the
                ' body selects a single cell.
                Case DataGridViewSelectionMode.RowHeaderSelect
                    If hti.RowIndex <> -1 Then
                        If hti.ColumnIndex <> -1 Then
                            If Not Me.Rows(hti.RowIndex).Cells(hti.ColumnIndex).Selected Then
                                Me.ClearSelection()
                            End If
                            Me.Rows(hti.RowIndex).Cells(hti.ColumnIndex).Selected = True
                        Else
                            If Not Me.Rows(hti.RowIndex).Selected Then
                                Me.ClearSelection()
                            End If
                            Me.Rows(hti.RowIndex).Selected = True
                        End If
                    End If
                Case DataGridViewSelectionMode.FullRowSelect
                    If hti.RowIndex <> -1 Then
                        If Not Me.Rows(hti.RowIndex).Selected Then
                            Me.ClearSelection()
                        End If
                        Me.Rows(hti.RowIndex).Selected = True
                    End If
            End Select
        End If
        MyBase.OnMouseDown(e)
    End Sub

    ''' <summary>
    ''' A click on a row header ends any edit in progress and switches to EditOnKeystrokeOrF2, so
    ''' selecting rows opens no editor. A click on a cell switches to EditOnEnter, so the cell
    ''' enters edit mode at once. The mode is set before the base call so that the base handling of
    ''' this click uses it.
    ''' </summary>
    Protected Overrides Sub OnCellMouseDown(ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs)
        If e.ColumnIndex = -1 Then
            Me.EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
            Me.EndEdit()
        Else
            Me.EditMode = DataGridViewEditMode.EditOnEnter
        End If
        MyBase.OnCellMouseDown(e)
    End Sub

    Protected Overrides Sub OnDataError(ByVal displayErrorDialogIfNoHandler As Boolean, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs)
        ' The exact type is compared, so derived text column types, and all other column types,
        ' get no DataError event and no dialog; their errors are dropped.
        If Me.Columns(e.ColumnIndex).[GetType]() Is GetType(DataGridViewTextBoxColumn) Then
            MyBase.OnDataError(displayErrorDialogIfNoHandler, e)
        End If
    End Sub

    Protected Overrides Sub OnCurrentCellDirtyStateChanged(ByVal e As EventArgs)
        ' Committing right away makes CellValueChanged fire when an item is picked rather than
        ' when the cell is left. Only cells of exactly DataGridViewComboBoxCell type are
        ' committed.
        If Me._ForcerRafraichissement Then
            If CurrentCell IsNot Nothing Then
                If IsCurrentCellDirty Then
                    If CurrentCell.[GetType]() Is GetType(DataGridViewComboBoxCell) Then
                        CommitEdit(DataGridViewDataErrorContexts.Commit)
                    End If
                End If
            End If
        End If
        MyBase.OnCurrentCellDirtyStateChanged(e)
    End Sub

    Protected Overrides Sub OnEditingControlShowing(ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs)
        ' The base call runs first so that EditingControlShowing handlers see the control before
        ' the list opens.
        MyBase.OnEditingControlShowing(e)

        If e.Control.[GetType]() Is GetType(DataGridViewComboBoxEditingControl) Then
            If TryCast(e.Control, System.Windows.Forms.ComboBox).DropDownStyle = ComboBoxStyle.DropDownList Then
                ' F4 opens the drop-down of the focused combo box, so a DropDownList cell shows
                ' its list on entry without a second click.
                SendKeys.Send("{F4}")
            End If
        End If
    End Sub

    Protected Overrides Sub OnRowsAdded(e As System.Windows.Forms.DataGridViewRowsAddedEventArgs)
        ' Every row is recoloured on each addition, because an insertion shifts the parity of all
        ' the rows below it.
        ColorierLignesGrille()
        MyBase.OnRowsAdded(e)
    End Sub

    Protected Overrides Sub OnRowsRemoved(e As System.Windows.Forms.DataGridViewRowsRemovedEventArgs)
        ' A removal also shifts parity below it, so every row is recoloured.
        ColorierLignesGrille()
        MyBase.OnRowsRemoved(e)
    End Sub

    Protected Overrides Sub OnCellValueChanged(e As System.Windows.Forms.DataGridViewCellEventArgs)
        ' Silenced during bulk operations, so handlers don't see the intermediate states where
        ' rows are removed and reinserted.
        If Not Me._OperationEnCours Then
            MyBase.OnCellValueChanged(e)
        End If
    End Sub

    Protected Overrides Sub OnRowValidating(e As System.Windows.Forms.DataGridViewCellCancelEventArgs)
        If Not Me._OperationEnCours Then
            MyBase.OnRowValidating(e)
        End If
    End Sub

    Protected Overrides Sub SetSelectedCellCore(columnIndex As Integer, rowIndex As Integer, selected As Boolean)
        ' When selection of cells is blocked, every request, even one to select, is passed to the
        ' base as a deselection.
        If Not Me._EmpecherSelectionCellule Then
            MyBase.SetSelectedCellCore(columnIndex, rowIndex, selected)
        Else
            MyBase.SetSelectedCellCore(columnIndex, rowIndex, False)
        End If
    End Sub

    Protected Overrides Sub SetSelectedRowCore(rowIndex As Integer, selected As Boolean)
        ' Rows without a Tag, such as the layout rows that AjouterColonne adds only when Nom is
        ' Nothing, are forced unselected.
        If Me._EmpecherSelectionLignesSansTag AndAlso Rows(rowIndex).Tag Is Nothing Then
            MyBase.SetSelectedRowCore(rowIndex, False)
        Else
            MyBase.SetSelectedRowCore(rowIndex, selected)
        End If
    End Sub

    Public Sub AjouterColonnes(Colonnes As Colonne())
        ' Columns are added in array order; Colonnes must not be Nothing.
        For i As Integer = 0 To Colonnes.Length - 1
            AjouterColonne(Colonnes(i))
        Next
    End Sub

    Public Sub AjouterColonne(Colonne As Colonne)
        Dim Col As System.Windows.Forms.DataGridViewColumn
        Dim Index As Integer

        ' In row mode, Largeur, Alignement and TypeColonne are ignored. The grid must already have
        ' a column, otherwise Rows.Add has no cell to hold Texte.
        If _ColonnesVerticales Then
            Select Case Colonne.TypeColonne
                Case Controles.DataGridView.Colonne.EnumTypeColonne.Image
                    Col = New System.Windows.Forms.DataGridViewImageColumn
                    ' With a Nothing null value, an empty image cell draws nothing instead of the
                    ' column's default placeholder image.
                    Col.DefaultCellStyle.NullValue = Nothing
                    Col.SortMode = DataGridViewColumnSortMode.NotSortable
                    DirectCast(Col, System.Windows.Forms.DataGridViewImageColumn).ImageLayout = DataGridViewImageCellLayout.Normal
                Case Else
                    Col = New System.Windows.Forms.DataGridViewTextBoxColumn
                    ' Programmatic: clicking the header doesn't sort; sorting is left to code.
                    Col.SortMode = DataGridViewColumnSortMode.Programmatic
            End Select

            Col.Name = Colonne.Nom
            Col.HeaderCell.Style.Alignment = Colonne.Alignement
            Col.DefaultCellStyle.Alignment = Colonne.Alignement
            Col.Width = Colonne.Largeur
            Col.Resizable = DataGridViewTriState.True
            Col.HeaderText = Colonne.Texte
            Col.ToolTipText = Colonne.Texte
            Col.HeaderCell.Style.WrapMode = DataGridViewTriState.False
            Me.Columns.Add(Col)
        Else
            Index = Me.Rows.Add(New Object() {Colonne.Texte})
            Me.Rows(Index).Tag = Colonne.Nom
        End If
    End Sub

    Public Sub ColonneTexte(Index As Integer, Texte As String)
        If _ColonnesVerticales Then
            ' An index at or above the count is ignored silently; a negative index isn't checked.
            If Index < ColumnCount Then
                Me.Columns(Index).HeaderText = Texte
                Me.Columns(Index).ToolTipText = Texte
            End If
        Else
            If Index < RowCount Then
                Rows(Index).Cells(0).Value = Texte
            End If
        End If
    End Sub

    Public Sub ColonneLargeur(Index As Integer, Largeur As Integer)
        ' ObtenirColonne returns Nothing for an index out of range, or for a row without a Tag, so
        ' this line throws in those cases. In column mode, only the next statement changes the
        ' real width.
        ObtenirColonne(Index).Largeur = Largeur
        If _ColonnesVerticales Then
            Me.Columns(Index).Width = Largeur
        End If
    End Sub

    Public Sub ColonneAlignement(Index As Integer, Alignement As DataGridViewContentAlignment)
        ' Same precondition as ColonneLargeur. In column mode, both the header and the cells are
        ' realigned.
        ObtenirColonne(Index).Alignement = Alignement
        If _ColonnesVerticales Then
            Me.Columns(Index).HeaderCell.Style.Alignment = Alignement
            Me.Columns(Index).DefaultCellStyle.Alignment = Alignement
        End If
    End Sub

    Public Sub SupprimerColonnes()
        ' In column mode, clearing the columns also leaves the grid without cells. In row mode,
        ' every row is removed.
        If _ColonnesVerticales Then
            Columns.Clear()
        Else
            Rows.Clear()
        End If
    End Sub

    Public Sub SupprimerColonne(Index As Integer)
        ' An index past the end is ignored silently.
        If _ColonnesVerticales Then
            If Index < ColumnCount Then
                Columns.RemoveAt(Index)
            End If
        Else
            If Index < RowCount Then
                Rows.RemoveAt(Index)
            End If
        End If
    End Sub

    Public Sub SupprimerColonne(Nom As String)
        If _ColonnesVerticales Then
            If Columns.Contains(Nom) Then
                Columns.Remove(Nom)
            End If
        Else
            ' Compares the text of each row's Tag to Nom, ordinal and case-sensitive, and removes
            ' only the first match. The exit matters because the loop bound was evaluated once,
            ' before the removal shifted the rows.
            For index As Integer = 0 To Rows.Count - 1
                If Rows(index).Tag IsNot Nothing Then
                    If String.CompareOrdinal(Rows(index).Tag.ToString, Nom) = 0 Then
                        Rows.RemoveAt(index)
                        Exit For
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Column mode places each column at its DisplayIndex, so user reordering is captured. Example:
    ''' with columns A, B, C and C dragged to the front, the DisplayIndex values are C=0, A=1, B=2,
    ''' giving [C, A, B]. Row mode keeps row order; rows without a Tag, including the new-row
    ''' placeholder, give Nothing entries. With no columns or rows, ReDim (0 To -1) yields an empty
    ''' array.
    ''' </summary>
    Public Function ObtenirColonnes() As Colonne()
        Dim Colonnes As Colonne()

        If _ColonnesVerticales Then
            ReDim Colonnes(0 To ColumnCount - 1)
            For i = 0 To ColumnCount - 1
                Colonnes(Columns(i).DisplayIndex) = ObtenirColonne(i)
            Next
        Else
            ReDim Colonnes(0 To RowCount - 1)
            For i = 0 To RowCount - 1
                Colonnes(i) = ObtenirColonne(i)
            Next
        End If

        Return Colonnes.ToArray()
    End Function

    ''' <summary>
    ''' Builds a fresh snapshot on each call, so changing the returned object doesn't touch the
    ''' grid. The result is Nothing when Index is past the end.
    ''' </summary>
    Public Function ObtenirColonne(Index As Integer) As Colonne
        Dim Colonne As Colonne = Nothing

        If _ColonnesVerticales Then
            If Index < ColumnCount Then
                Colonne = New Colonne()
                Colonne.Nom = Columns(Index).Name
                Colonne.Largeur = Columns(Index).Width
                Colonne.Alignement = Columns(Index).DefaultCellStyle.Alignment
                Colonne.Texte = Columns(Index).HeaderText

                ' Exact type comparison: a derived column type matches no branch and keeps the
                ' default Texte type.
                If Columns(Index).[GetType]() Is GetType(DataGridViewTextBoxColumn) Then
                    Colonne.TypeColonne = Controles.DataGridView.Colonne.EnumTypeColonne.Texte
                ElseIf Columns(Index).[GetType]() Is GetType(DataGridViewImageColumn) Then
                    Colonne.TypeColonne = Controles.DataGridView.Colonne.EnumTypeColonne.Image
                ElseIf Columns(Index).[GetType]() Is GetType(DataGridViewCheckBoxColumn) Then
                    Colonne.TypeColonne = Controles.DataGridView.Colonne.EnumTypeColonne.CaseCocher
                ElseIf Columns(Index).[GetType]() Is GetType(DataGridViewButtonColumn) Then
                    Colonne.TypeColonne = Controles.DataGridView.Colonne.EnumTypeColonne.Bouton
                ElseIf Columns(Index).[GetType]() Is GetType(DataGridViewComboBoxColumn) Then
                    Colonne.TypeColonne = Controles.DataGridView.Colonne.EnumTypeColonne.ListeDeroulante
                ElseIf Columns(Index).[GetType]() Is GetType(DataGridViewLinkColumn) Then
                    Colonne.TypeColonne = Controles.DataGridView.Colonne.EnumTypeColonne.Lien
                End If
            End If
        Else
            ' Row mode only recovers Nom from the Tag; every other field keeps its default.
            If Index < RowCount AndAlso Rows(Index).Tag IsNot Nothing Then
                Colonne = New Colonne(Rows(Index).Tag.ToString)
            End If
        End If

        Return Colonne
    End Function

    Public Function ObtenirNomsColonnes() As String()
        Dim NomsColonnes As String() = Nothing
        Dim Colonnes = ObtenirColonnes()

        ' ObtenirColonnes returns an array in every case, so this always produces one. Entries
        ' stay Nothing where the Colonne is Nothing.
        If Colonnes IsNot Nothing Then
            ReDim NomsColonnes(0 To Colonnes.Length - 1)
            For i As Integer = 0 To Colonnes.Length - 1
                If Colonnes(i) IsNot Nothing Then
                    NomsColonnes(i) = Colonnes(i).Nom
                End If
            Next
        End If

        Return NomsColonnes
    End Function

    Public Function ObtenirIndexLignesSelectionnees() As Integer()
        Dim Result As New List(Of Integer)

        For i As Integer = 0 To SelectedRows.Count - 1
            ' When AllowUserToAddRows is True, the last row is the new-row placeholder and is left
            ' out.
            If SelectedRows(i).Index <> RowCount - 1 OrElse Not AllowUserToAddRows Then
                Result.Add(SelectedRows(i).Index)
            End If
        Next

        ' SelectedRows isn't guaranteed to be in index order. Sorting ascending lets
        ' SupprimerLignes remove rows backwards and keeps the copy order aligned with the move
        ' targets.
        Result.Sort()
        Return Result.ToArray()
    End Function

    Public Sub CopierLignes()
        CopierLignes(_LignesCopies)
    End Sub

    ''' <summary>
    ''' The list is cleared and refilled only when something is selected. Each row stores
    ''' ColumnCount cells. CellulesCopie is reused, but ToArray gives each LigneCopie its own array.
    ''' </summary>
    Private Sub CopierLignes(LignesCopie As List(Of LigneCopie))
        Dim CellulesCopie As New List(Of CelluleCopie)
        Dim IndexLignes As Integer()
        Dim Row As DataGridViewRow

        _OperationEnCours = True
        IndexLignes = ObtenirIndexLignesSelectionnees()
        If IndexLignes.Length <> 0 Then
            LignesCopie.Clear()
            For Ligne = 0 To IndexLignes.Length - 1
                Row = Rows(IndexLignes(Ligne))
                CellulesCopie.Clear()

                For Cellule = 0 To ColumnCount - 1
                    CellulesCopie.Add(New CelluleCopie(Row.Cells(Cellule).Value, Row.Cells(Cellule).Tag))
                Next
                LignesCopie.Add(New LigneCopie(Row.Tag, CellulesCopie.ToArray()))
                Row = Nothing
            Next
        End If
        _OperationEnCours = False
    End Sub

    Public Sub CollerLignes(Optional InsertionIndexLigne As Integer = -1)
        Dim IndexLignes As Integer()

        ' Without an index, the copies are appended with Rows.Add.
        If InsertionIndexLigne = -1 Then
            CollerLignes(_LignesCopies, Nothing)
        Else
            ' Builds consecutive positions so that the pasted block keeps the copy order. Example:
            ' 3 copied rows pasted at 4 go to rows 4, 5 and 6.
            ReDim IndexLignes(0 To _LignesCopies.Count - 1)
            For Ligne = 0 To _LignesCopies.Count - 1
                IndexLignes(Ligne) = InsertionIndexLigne
                InsertionIndexLigne += 1
            Next
            CollerLignes(_LignesCopies, IndexLignes)
        End If
    End Sub

    ''' <summary>
    ''' Each Insert applies to the grid as already changed by the previous inserts. The move
    ''' routines depend on this when they pass ascending targets.
    ''' </summary>
    Private Sub CollerLignes(LignesCopie As List(Of LigneCopie), IndexLignes As Integer())
        Dim IndexLigne As Integer

        _OperationEnCours = True
        For Ligne = 0 To LignesCopie.Count - 1
            If IndexLignes Is Nothing Then
                IndexLigne = Rows.Add()
            Else
                Rows.Insert(IndexLignes(Ligne), 1)
                IndexLigne = IndexLignes(Ligne)
            End If
            Rows(IndexLigne).Tag = LignesCopie(Ligne).Tag
            For Cellule = 0 To ColumnCount - 1
                With Rows(IndexLigne).Cells(Cellule)
                    ' A copy with fewer cells than the grid has columns fills the rest with
                    ' Nothing; extra copied cells are ignored.
                    If Cellule <= LignesCopie(Ligne).Cellules.Length - 1 Then
                        .Value = LignesCopie(Ligne).Cellules(Cellule).Valeur
                        .Tag = LignesCopie(Ligne).Cellules(Cellule).Tag
                    Else
                        .Value = Nothing
                        .Tag = Nothing
                    End If
                End With
            Next
        Next
        _OperationEnCours = False
    End Sub

    Public Sub SupprimerLignes()
        Dim IndexLignes As Integer()

        _OperationEnCours = True
        IndexLignes = ObtenirIndexLignesSelectionnees()
        If IndexLignes.Length <> 0 Then
            ' Rows are removed from the highest index down so that each removal doesn't shift the
            ' indexes still to be removed. Example: [1, 3] removes 3 first, then 1.
            For i = IndexLignes.Length - 1 To 0 Step -1
                Rows.RemoveAt(IndexLignes(i))
            Next
        End If
        _OperationEnCours = False
    End Sub

    ''' <summary>
    ''' Each selected row moves up by one. Example: with rows 2 and 3 selected, the targets are 1
    ''' and 2. After both rows are deleted, inserting the copy of 2 at 1 and the copy of 3 at 2
    ''' restores the block one row higher.
    ''' </summary>
    Public Sub MonterLignes()
        Dim IndexLignes As Integer()
        Dim NouvelIndex As Integer
        Dim LignesCopie As List(Of LigneCopie)

        IndexLignes = ObtenirIndexLignesSelectionnees()
        _OperationEnCours = True
        If IndexLignes.Length <> 0 Then
            LignesCopie = New List(Of LigneCopie)
            CopierLignes(LignesCopie)
            For i = 0 To IndexLignes.Length - 1
                NouvelIndex = IndexLignes(i) - 1
                ' Row 0 can't go higher, so it is clamped to 0. If the target row has no Tag and
                ' that rule is on, the row steps back down.
                If NouvelIndex < 0 Then NouvelIndex = 0
                If _EmpecherSelectionLignesSansTag AndAlso Rows(NouvelIndex).Tag Is Nothing Then
                    NouvelIndex += 1
                End If
                ' Searches entries 0..i, which hold the targets already assigned, so a row never
                ' claims a target an earlier row took. Example: with rows 0 and 1 selected, row 0
                ' stays at 0 and row 1's target 0 is taken, so it stays at 1.
                If Array.IndexOf(IndexLignes, NouvelIndex, 0, i + 1) = -1 Then
                    IndexLignes(i) = NouvelIndex
                End If
            Next

            SupprimerLignes()
            CollerLignes(LignesCopie, IndexLignes)
            ' The copies were inserted as new rows, so selection is rebuilt from the final
            ' indexes.
            ClearSelection()
            For i = 0 To IndexLignes.Length - 1
                Rows(IndexLignes(i)).Selected = True
            Next
        End If
        _OperationEnCours = False
    End Sub

    ''' <summary>
    ''' Mirror of MonterLignes. It walks from the bottom so that lower rows claim their targets
    ''' first.
    ''' </summary>
    Public Sub DescendreLignes()
        Dim IndexLignes As Integer()
        Dim NouvelIndex As Integer
        Dim LignesCopie As List(Of LigneCopie)

        IndexLignes = ObtenirIndexLignesSelectionnees()
        _OperationEnCours = True
        If IndexLignes.Length <> 0 Then
            LignesCopie = New List(Of LigneCopie)
            CopierLignes(LignesCopie)
            For i = IndexLignes.Length - 1 To 0 Step -1
                NouvelIndex = IndexLignes(i) + 1
                ' The clamp stops at the last data row and skips the new-row placeholder when
                ' there is one.
                If Rows(RowCount - 1).IsNewRow Then
                    If NouvelIndex > RowCount - 2 Then
                        NouvelIndex = RowCount - 2
                    End If
                Else
                    If NouvelIndex > RowCount - 1 Then
                        NouvelIndex = RowCount - 1
                    End If
                End If
                If _EmpecherSelectionLignesSansTag AndAlso Rows(NouvelIndex).Tag Is Nothing Then
                    NouvelIndex -= 1
                End If
                ' Searches entries i..end: the row itself and the lower rows already handled.
                ' Example: with data rows 0..5 and rows 3 and 4 selected, 4 goes to 5, then 3 goes
                ' to 4, and the final order is 0, 1, 2, 5, 3, 4.
                If Array.IndexOf(IndexLignes, NouvelIndex, i, IndexLignes.Length - i) = -1 Then
                    IndexLignes(i) = NouvelIndex
                End If
            Next

            SupprimerLignes()
            CollerLignes(LignesCopie, IndexLignes)
            ClearSelection()
            For i = 0 To IndexLignes.Length - 1
                Rows(IndexLignes(i)).Selected = True
            Next
        End If
        _OperationEnCours = False
    End Sub

    ''' <summary>
    ''' Recolours every row but the new-row placeholder, which keeps its default style.
    ''' </summary>
    Private Sub ColorierLignesGrille()
        For Ligne = 0 To RowCount - 1
            If Not Rows(Ligne).IsNewRow Then
                ' The nonzero remainder converts to True, so odd indexes get CouleurLignesPaires
                ' and row 0 gets CouleurLignesImpaires.
                If Ligne Mod 2 Then
                    Rows(Ligne).DefaultCellStyle.BackColor = _CouleurLignesPaires
                Else
                    Rows(Ligne).DefaultCellStyle.BackColor = _CouleurLignesImpaires
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the stored layout without changing the grid; the caller passes it to AjouterColonnes
    ''' to rebuild the columns.
    ''' </summary>
    Public Function LireColonnes(Fichier As String) As Colonne()
        Return CType(Fonctions.SerialiserXml.Lire(Fichier, GetType(Colonne())), Colonne())
    End Function

    ''' <summary>
    ''' Writes the current layout in display order. In row mode, the array may contain Nothing
    ''' entries.
    ''' </summary>
    Public Sub EcrireColonnes(Fichier As String)
        Dim Colonnes As Colonne() = ObtenirColonnes()

        Fonctions.SerialiserXml.Ecrire(Fichier, Colonnes)
    End Sub
End Class
End Namespace
