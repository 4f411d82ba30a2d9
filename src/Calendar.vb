' Shows reservations on an inner DataGridView in day, week or month views and lets the user select
' one by clicking it. Changing the view or the shown date rebuilds the grid and its date range. It
' also expands each reservation's occurrences for that range into its DateDebutCalcule and
' DateFinCalcule lists and, in day and week views, works out side-by-side slots for overlapping
' occurrences. The grid's Paint handler draws the items over the cells and, when flagged, records
' their rectangles so MouseDown can hit-test clicks. Edits to the list or its items arrive through
' ListChanged, which redoes the expansion, the slots and the painting.
Imports System.ComponentModel
Imports Syvivex.Fonctions

''' <summary>
''' The control owns the reservation list, the displayed range and the selection. The inner grid
''' only supplies cell geometry, headers and mouse events.
''' </summary>
Public Class Calendar

#Region "Classes et Enumérations privées"

    ''' <summary>
    ''' Grid used as the drawing surface. Cells are read-only and one cell at a time can be
    ''' selected. Users cannot add, delete, reorder or resize rows and columns, so rows and columns
    ''' keep the sizes this control gives them.
    ''' </summary>
    Private Class CalendarDataGridView
        Inherits DataGridView

        Public Sub New()
            MyBase.New()
            ' Double buffering keeps the items, which are painted over the cells on each Paint,
            ' from flickering during scrolls and repaints.
            DoubleBuffered = True

            ' Supprimer les fonctionnalités de base de la grille
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            AllowUserToOrderColumns = False
            AllowUserToResizeColumns = False
            AllowUserToResizeRows = False
            ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
            RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing
            ' The fixed 50 px row header holds the HH:mm labels that the CellPainting handler
            ' draws in day and week views.
            RowHeadersWidth = 50
            AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            EditMode = DataGridViewEditMode.EditOnEnter
            SelectionMode = DataGridViewSelectionMode.CellSelect
            BorderStyle = BorderStyle.None
            ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
            RowHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
            CellBorderStyle = DataGridViewCellBorderStyle.Single
            BackgroundColor = Color.White
            MultiSelect = False
            Me.ReadOnly = True
        End Sub

    End Class

    ''' <summary>
    ''' Slot data for one visible occurrence in day and week views. NombreItems is how many equal
    ''' boxes share the day column's width, and IndexAffichage is the zero-based box this occurrence
    ''' takes. Entries are matched to occurrences purely by list position.
    ''' </summary>
    Private Class CalendarDateCollision
        Public NombreItems As Integer
        Public IndexAffichage As Integer

        Public Sub New(ByVal NombreItems As Integer, ByVal IndexAffichage As Integer)
            Me.NombreItems = NombreItems
            Me.IndexAffichage = IndexAffichage
        End Sub
    End Class

    ''' <summary>
    ''' Hit-test record pairing a drawn rectangle with the index in Reservations of the item drawn
    ''' in it. One item can own several records, one per day column or month cell it crosses.
    ''' </summary>
    Private Class CalendarRectangleDessin
        Public RectangleDessin As Rectangle
        Public IndexItem As Integer

        Public Sub New(ByVal RectangleDessin As Rectangle, ByVal IndexItem As Integer)
            Me.RectangleDessin = RectangleDessin
            Me.IndexItem = IndexItem
        End Sub
    End Class

#End Region

#Region "Constantes"

    ''' <summary>
    ''' Each row is 30 minutes, so 48 rows make a day.
    ''' </summary>
    Private Const HAUTEUR_LIGNE As Integer = 20
    ''' <summary>
    ''' Pixel gap around and between item boxes. In month view it is also the least space that must
    ''' remain under an item box for that box to be drawn.
    ''' </summary>
    Private Const MARGE_ITEM As Integer = 6
    ''' <summary>
    ''' Pixels kept free in a day column when its width is split between colliding items.
    ''' </summary>
    Private Const MARGE_TEXTE As Integer = 2
    Private Const LARGEUR_TRIANGLE As Integer = 7

#End Region

#Region "Contrôle"

    ''' <summary>
    ''' Declared WithEvents so that its ListChanged event drives the recompute-and-repaint handler.
    ''' The event is raised on adds, on removals and on item property changes.
    ''' </summary>
    Private WithEvents _Reservations As New BindingList(Of CalendarItem)

    ''' <summary>
    ''' Brush and format for the hour labels. Both are rebuilt in the
    ''' RowHeadersDefaultCellStyleChanged handler and read by CellPainting, which relies on that
    ''' handler having run first.
    ''' </summary>
    Private _CouleurColonneHeure As SolidBrush
    Private _FormatColonneHeure As StringFormat

    ''' <summary>
    ''' Raised when IndexSelection changes through a click, an added reservation or a DateAffichee
    ''' change. It is also raised when the selected item's DateFin is pulled up to its DateDebut.
    ''' </summary>
    Public Event SelectionChanged(ByVal Sender As Object, ByVal e As EventArgs)

#End Region

#Region "Propriétés visibles"

    Private _Affichage As EnumAffichage = EnumAffichage.Semaine
    ''' <summary>
    ''' Setting this property always rebuilds the grid, even when the value is unchanged.
    ''' </summary>
    Public Property Affichage() As EnumAffichage
        Get
            Return Me._Affichage
        End Get
        Set(ByVal value As EnumAffichage)
            Me._Affichage = value
            Me.CreerCalendrier()
        End Set
    End Property

    ''' <summary>
    ''' First day of the displayed range; it is set only by CreerCalendrier. It stays Date.MinValue
    ''' until the first rebuild.
    ''' </summary>
    Private _DateDebut As Date = Date.MinValue
    <Browsable(False)>
    Public ReadOnly Property DateDebut() As Date
        Get
            Return Me._DateDebut
        End Get
    End Property

    ''' <summary>
    ''' End of the displayed range, one past its last day: 1, 7 or 42 days after DateDebut. The
    ''' DateAffichee setter treats it as exclusive.
    ''' </summary>
    Private _DateFin As Date = Date.MinValue
    <Browsable(False)>
    Public ReadOnly Property DateFin() As Date
        Get
            Return Me._DateFin
        End Get
    End Property

    ''' <summary>
    ''' Starts as today at midnight, taken when the control is created. Any day inside the displayed
    ''' range can be shown without a rebuild.
    ''' </summary>
    Private _DateAffichee As Date = Date.Now.Date
    <Browsable(False)>
    Public Property DateAffichee() As Date
        Get
            Return Me._DateAffichee
        End Get
        Set(ByVal value As Date)
            ' The old value is kept so the month view can tell whether the month or year changed.
            Dim AncienneDateAffichee As Date = Me._DateAffichee
            Me._DateAffichee = value
            ' Any change of date drops the selection. SelectionChanged is raised only if something
            ' was selected.
            If Me._IndexSelection <> -1 Then
                Me._IndexSelection = -1
                RaiseEvent SelectionChanged(Me, New EventArgs)
            End If
            ' Month view rebuilds only when the month or year changes, and other views only when
            ' the new date leaves DateDebut to DateFin. Example: in a week view running from one
            ' Monday to the next, setting Wednesday keeps the grid, while setting the next Monday
            ' rebuilds it. While DateFin is still Date.MinValue, every date counts as outside, so
            ' the first set in day or week view always rebuilds.
            If Me._Affichage = EnumAffichage.Mois AndAlso
                 (AncienneDateAffichee.Month <> Me._DateAffichee.Month OrElse AncienneDateAffichee.Year <> Me._DateAffichee.Year) Then
                Me.CreerCalendrier()
            ElseIf Me._Affichage <> EnumAffichage.Mois AndAlso
                 (Me._DateAffichee < Me._DateDebut OrElse Me._DateAffichee >= Me._DateFin) Then
                Me.CreerCalendrier()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Follows the Windows Forms designer's ShouldSerialize naming convention. Returning False
    ''' keeps DateAffichee out of designer-generated code, so the date is not frozen to the day of
    ''' design.
    ''' </summary>
    Public Function ShouldSerializeDateAffichee() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Jour shows one column of 48 half-hour rows and Semaine seven such columns. Mois shows six
    ''' weeks of seven day cells.
    ''' </summary>
    Public Enum EnumAffichage
        Jour
        Semaine
        Mois
    End Enum

#End Region

#Region "Propriétés cachées"

    ''' <summary>
    ''' Start of the selected grid cell, or Date.MinValue when no single cell is selected. The
    ''' grid's SelectionChanged handler keeps it up to date.
    ''' </summary>
    Private _DateSelection As Date = Date.MinValue
    <Browsable(False)>
    Public ReadOnly Property DateSelection() As Date
        Get
            Return _DateSelection
        End Get
    End Property

    ''' <summary>
    ''' Exposes the live list. Adds, removals and edits made through it raise ListChanged and are
    ''' recalculated and repainted like those made through this control's methods.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property Reservations() As BindingList(Of CalendarItem)
        Get
            Return Me._Reservations
        End Get
    End Property

    ''' <summary>
    ''' Index of the selected reservation in Reservations, or -1 when none is selected.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property IndexSelection() As Integer
        Get
            Return Me._IndexSelection
        End Get
    End Property

    ''' <summary>
    ''' Hit-test rectangles from the last Paint that ran with _MemoriserRectangleDessin set;
    ''' MouseDown searches them. Every rebuild, list change, scroll and layout sets the flag, and
    ''' the end of Paint clears it, so later repaints reuse the recorded list.
    ''' </summary>
    Private _RectanglesDessin As New List(Of CalendarRectangleDessin)
    Private _MemoriserRectangleDessin As Boolean = True

    ''' <summary>
    ''' Holds one entry per visible occurrence in day and week views, in the order items and their
    ''' occurrences are walked. Paint reads the entries by a running index in that same order.
    ''' </summary>
    Private _DatesCollisions As New List(Of CalendarDateCollision)
    ''' <summary>
    ''' A value of -1 means no reservation is selected. Any other value indexes Reservations.
    ''' </summary>
    Private _IndexSelection As Integer = -1

#End Region

#Region "Propriétés de présentation"

    Private _BorderStyle As System.Windows.Forms.BorderStyle
    ''' <summary>
    ''' The handle must be recreated because CreateParams is read only when the window handle is
    ''' created.
    ''' </summary>
    Public Property BorderStyle() As System.Windows.Forms.BorderStyle
        Get
            Return Me._BorderStyle
        End Get
        Set(ByVal value As System.Windows.Forms.BorderStyle)
            Me._BorderStyle = value
            Me.RecreateHandle()
            Me.Invalidate()
        End Set
    End Property

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim MesParametres As CreateParams = MyBase.CreateParams
            ' FixedSingle and Fixed3D each add their own style bit to the base parameters; None
            ' adds nothing.
            Select Case Me._BorderStyle
                Case Windows.Forms.BorderStyle.FixedSingle
                    MesParametres.Style = MesParametres.Style Or 8388608
                Case Windows.Forms.BorderStyle.Fixed3D
                    MesParametres.ExStyle = MesParametres.ExStyle Or 131072
            End Select
            Return MesParametres
        End Get
    End Property

#End Region

#Region "Méthodes propres au contrôle"

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Rebuilds the grid for the current view and DateAffichee. It sets DateDebut and DateFin, the
    ''' columns, rows, headers and row heights. It then re-expands every item's occurrences for the
    ''' new range and, outside month view, the collision slots. The grid work runs between
    ''' API.SuspendDrawing and API.ResumeDrawing.
    ''' </summary>
    Private Sub CreerCalendrier()
        API.SuspendDrawing(Me.dgvCalendrier)

        ' Styles are reset first so that month-view grey backgrounds do not stay on cells reused
        ' by the next view.
        Me.SupprimerStyleGrille()

        Dim MonIndexCol As Integer
        Dim MonIndexRow As Integer
        Dim MaDate As Date

        ' Month rows are sized to fill the grid, so that view needs no scroll bar; one that comes
        ' and goes would change the height and the layout again at each paint.
        Me.dgvCalendrier.ScrollBars = If(Me._Affichage = EnumAffichage.Mois, ScrollBars.None, ScrollBars.Both)

        Select Case Me._Affichage
            Case EnumAffichage.Jour
                Me.lblTitre.Visible = False

                ' The day view covers DateAffichee up to one day later.
                Me._DateDebut = Me._DateAffichee
                Me._DateFin = Me._DateDebut.AddDays(1)

                Me.dgvCalendrier.ColumnCount = 1
                Me.dgvCalendrier.RowCount = 48
                Me.dgvCalendrier.RowHeadersVisible = True

                With Me.dgvCalendrier.Columns(0)
                    .HeaderText = Me._DateAffichee.ToString("dddd dd MMMM yyyy")
                    .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    .SortMode = DataGridViewColumnSortMode.NotSortable
                End With
            Case EnumAffichage.Semaine
                Me.lblTitre.Visible = False

                MaDate = Me._DateAffichee
                ' Walks back to the culture's first day of the week, taking at most six steps.
                ' Example: with Monday as the first day, a Thursday goes back three days.
                Do While MaDate.DayOfWeek <> My.Application.Culture.DateTimeFormat.FirstDayOfWeek
                    MaDate = MaDate.AddDays(-1)
                Loop

                Me._DateDebut = MaDate
                Me._DateFin = Me._DateDebut.AddDays(7)

                Me.dgvCalendrier.ColumnCount = 7
                Me.dgvCalendrier.RowCount = 48
                Me.dgvCalendrier.RowHeadersVisible = True

                For MonIndexCol = 0 To Me.dgvCalendrier.ColumnCount - 1
                    With Me.dgvCalendrier.Columns(MonIndexCol)
                        ' Each header shows one day, and MaDate advances so the seven columns run
                        ' on from DateDebut.
                        .HeaderText = MaDate.ToString("dddd dd MMMM yyyy")
                        .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                        .SortMode = DataGridViewColumnSortMode.NotSortable
                        MaDate = MaDate.AddDays(1)
                    End With
                Next
            Case EnumAffichage.Mois
                Me.lblTitre.Visible = True
                Me.lblTitre.Text = Me._DateAffichee.ToString("MMMM yyyy")
                Me.lblTitre.SendToBack()

                ' Starts from the first of the month and walks back to the week's first day.
                ' Example: with Monday as the first day, a month that starts on a Wednesday gives
                ' a grid starting two days earlier. The 42 days always fill 6 rows of 7.
                MaDate = New Date(Me._DateAffichee.Year, Me._DateAffichee.Month, 1)
                Do While MaDate.DayOfWeek <> My.Application.Culture.DateTimeFormat.FirstDayOfWeek
                    MaDate = MaDate.AddDays(-1)
                Loop

                Me._DateDebut = MaDate
                Me._DateFin = Me._DateDebut.AddDays(42)

                Me.dgvCalendrier.ColumnCount = 7
                Me.dgvCalendrier.RowCount = 6
                Me.dgvCalendrier.RowHeadersVisible = False

                For MonIndexCol = 0 To Me.dgvCalendrier.ColumnCount - 1
                    With Me.dgvCalendrier.Columns(MonIndexCol)
                        ' Month headers carry only the weekday names.
                        .HeaderText = MaDate.ToString("dddd")
                        .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                        .SortMode = DataGridViewColumnSortMode.NotSortable
                        MaDate = MaDate.AddDays(1)
                    End With
                Next

                ' Cells are walked row by row, with MaDate moving one day per cell. Days outside
                ' the shown month get a WhiteSmoke background.
                MaDate = Me._DateDebut
                For MonIndexRow = 0 To Me.dgvCalendrier.RowCount - 1
                    For MonIndexCol = 0 To Me.dgvCalendrier.ColumnCount - 1
                        If MaDate.Month <> Me._DateAffichee.Month Then
                            Me.dgvCalendrier.Rows(MonIndexRow).Cells(MonIndexCol).Style.BackColor = Color.WhiteSmoke
                        End If
                        MaDate = MaDate.AddDays(1)
                    Next
                Next
        End Select

        ' Row heights are set after RowCount so the month view can split the grid height among the
        ' final rows.
        Me.AppliquerHauteurLigne()

        ' Periodic occurrences are clipped to DateDebut and DateFin, so every item is re-expanded
        ' for the new range.
        For MonIndexCol = 0 To Me._Reservations.Count - 1
            Me.CalculerDateReservation(MonIndexCol)
        Next

        ' Collisions are computed only outside month view, because month view stacks items down
        ' each day cell instead.
        If Me._Affichage <> EnumAffichage.Mois Then Me.CalculerDatesCollisions()

        ' Makes the next Paint re-record hit rectangles for the new layout.
        Me._MemoriserRectangleDessin = True

        API.ResumeDrawing(Me.dgvCalendrier)
    End Sub

    ''' <summary>
    ''' Clears the column default styles and the per-cell styles of the current grid before it is
    ''' reshaped.
    ''' </summary>
    Private Sub SupprimerStyleGrille()
        Dim MonIndexCol As Integer
        Dim MonIndexRow As Integer

        For MonIndexCol = 0 To Me.dgvCalendrier.ColumnCount - 1
            Me.dgvCalendrier.Columns(MonIndexCol).DefaultCellStyle = Nothing
        Next

        For MonIndexRow = 0 To Me.dgvCalendrier.RowCount - 1
            For MonIndexCol = 0 To Me.dgvCalendrier.ColumnCount - 1
                Me.dgvCalendrier.Rows(MonIndexRow).Cells(MonIndexCol).Style = Nothing
            Next
        Next
    End Sub

    ''' <summary>
    ''' Day and week rows are HAUTEUR_LIGNE px high. Month rows split the space under the headers
    ''' evenly, and the last row takes the remainder. Example: a 405 px grid with 22 px headers
    ''' leaves 383 px, so 383 \ 6 = 63 px for five rows and 63 + 383 Mod 6 = 68 px for the last.
    ''' </summary>
    Private Sub AppliquerHauteurLigne()
        Dim MonIndex As Integer
        Dim MaHauteur As Integer
        Dim MaHauteurDerniereLigne As Integer

        If Me._Affichage <> EnumAffichage.Mois Then
            MaHauteur = HAUTEUR_LIGNE
            MaHauteurDerniereLigne = MaHauteur
        Else
            MaHauteur = (Me.dgvCalendrier.Height - Me.dgvCalendrier.ColumnHeadersHeight) \
                            Me.dgvCalendrier.RowCount
            MaHauteurDerniereLigne = MaHauteur + ((Me.dgvCalendrier.Height - Me.dgvCalendrier.ColumnHeadersHeight) Mod Me.dgvCalendrier.RowCount)
        End If

        For MonIndex = 0 To Me.dgvCalendrier.RowCount - 1
            If MonIndex <> Me.dgvCalendrier.RowCount - 1 Then
                Me.dgvCalendrier.Rows(MonIndex).Height = MaHauteur
            Else
                Me.dgvCalendrier.Rows(MonIndex).Height = MaHauteurDerniereLigne
            End If
        Next
    End Sub

    ''' <summary>
    ''' For every occurrence that touches the view, using the same inclusive bounds as Paint, finds
    ''' the items with an occurrence that strictly overlaps it. From these it derives the number of
    ''' boxes to split the column into and the box this occurrence takes, then appends one
    ''' CalendarDateCollision. The loops and the filter must stay identical to those in Paint, which
    ''' reads this list by position.
    ''' </summary>
    Private Sub CalculerDatesCollisions()
        Dim MonIndexItem As Integer
        Dim MonIndex As Integer
        Dim MonIndexCollision As Integer
        Dim MonIndexBoucle As Integer

        Dim MonNombreItems As Integer
        Dim MonIndexAffichage As Integer

        Dim MesCollisions As New List(Of Integer)

        Me._DatesCollisions.Clear()


        For MonIndexItem = 0 To Me._Reservations.Count - 1
            For MonIndex = 0 To Me._Reservations(MonIndexItem).DateDebutCalcule.Count - 1
                If Me._Reservations(MonIndexItem).DateDebutCalcule(MonIndex) <= Me._DateFin AndAlso
                    Me._Reservations(MonIndexItem).DateFinCalcule(MonIndex) >= Me._DateDebut Then

                    ' Recherche de toutes les Collisions
                    MesCollisions.Clear()
                    MonIndexAffichage = 0
                    For MonIndexCollision = 0 To Me._Reservations.Count - 1
                        If MonIndexItem <> MonIndexCollision Then
                            For MonIndexBoucle = 0 To Me._Reservations(MonIndexCollision).DateDebutCalcule.Count - 1
                                ' The comparisons are strict, so two items that only touch, one
                                ' ending as the other starts, do not collide. Each overlapping
                                ' occurrence of an item listed earlier in Reservations moves this
                                ' occurrence one slot to the right.
                                If (Me._Reservations(MonIndexCollision).DateDebutCalcule(MonIndexBoucle) < Me._Reservations(MonIndexItem).DateFinCalcule(MonIndex)) AndAlso
                                    Me._Reservations(MonIndexCollision).DateFinCalcule(MonIndexBoucle) > Me._Reservations(MonIndexItem).DateDebutCalcule(MonIndex) Then
                                    MesCollisions.Add(MonIndexCollision)
                                    If MonIndexCollision < MonIndexItem Then MonIndexAffichage += 1
                                End If
                            Next
                        End If
                    Next

                    ' Calcul du nombre d'Item en même temps
                    If MesCollisions.Count <= 1 Then
                        ' With no collider the item takes the whole width (1 box), and with one
                        ' collider half of it (2 boxes).
                        MonNombreItems = MesCollisions.Count + 1
                    Else
                        ' With several colliders the count starts at 2 and gains one for each pair
                        ' of colliders that overlap each other, compared on their base DateDebut
                        ' and DateFin. Example: if A meets B and C, A gets 3 boxes when B and C
                        ' overlap and 2 boxes otherwise.
                        MonNombreItems = 2
                        For MonIndexCollision = 0 To MesCollisions.Count - 2
                            For MonIndexBoucle = MonIndexCollision + 1 To MesCollisions.Count - 1
                                If (Me._Reservations(MesCollisions(MonIndexCollision)).DateDebut < Me._Reservations(MesCollisions(MonIndexBoucle)).DateFin) AndAlso
                                    Me._Reservations(MesCollisions(MonIndexCollision)).DateFin > Me._Reservations(MesCollisions(MonIndexBoucle)).DateDebut Then
                                    MonNombreItems += 1
                                End If
                            Next
                        Next
                    End If

                    ' Earlier colliders that do not meet each other share a slot, so the slot is
                    ' kept within the count. Example: B 9:00-9:30 and C 10:00-10:30 listed before
                    ' A 9:00-11:00 give A the slot 1 of 2.
                    If MonIndexAffichage > MonNombreItems - 1 Then MonIndexAffichage = MonNombreItems - 1
                    Me._DatesCollisions.Add(New CalendarDateCollision(MonNombreItems, MonIndexAffichage))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds a non-repeating item with the given range, title and colour, then adds it through the
    ''' other overload.
    ''' </summary>
    Public Sub AjouterReservation(ByVal DateDebut As Date, ByVal DateFin As Date, ByVal Titre As String, ByVal Couleur As Color)
        Me.AjouterReservation(New CalendarItem(DateDebut, DateFin, Titre, Couleur))
    End Sub

    ''' <summary>
    ''' The Add raises ListChanged, whose handler recomputes every item and the slots. The new item
    ''' then becomes the selection and SelectionChanged is raised.
    ''' </summary>
    Public Sub AjouterReservation(ByVal MaReservation As CalendarItem)
        Me._Reservations.Add(MaReservation)

        Me._IndexSelection = Me._Reservations.Count - 1
        Me.CalculerDateReservation(Me._IndexSelection)

        RaiseEvent SelectionChanged(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Removes the selected reservation and returns its IdCalendrier, or returns -1 when no valid
    ''' item is selected. The removal raises ListChanged, which recomputes and repaints, and the
    ''' selection is then cleared.
    ''' </summary>
    Public Function SupprimerReservation() As Long
        If Me._IndexSelection <> -1 AndAlso Me._IndexSelection < Me._Reservations.Count Then
            Dim IdCalendrier As Long = Me._Reservations(Me._IndexSelection).IdCalendrier
            Me._Reservations.RemoveAt(Me._IndexSelection)
            Me._IndexSelection = -1
            Return IdCalendrier
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Fills the item's parallel DateDebutCalcule and DateFinCalcule lists with its occurrences. A
    ''' non-repeating item gets its own range whatever the view. A repeating item gets only the
    ''' occurrences that overlap DateDebut to DateFin, so this must run again whenever the view
    ''' range changes.
    ''' </summary>
    Private Sub CalculerDateReservation(ByVal index As Integer)
        Dim MonIndex As Integer
        Dim MaDateDebut As Date
        Dim MaDateFin As Date

        Me._Reservations(index).DateDebutCalcule.Clear()
        Me._Reservations(index).DateFinCalcule.Clear()

        If Me._Reservations(index).Periodicite = CalendarItem.EnumPeriodicite.Aucune Then
            Me._Reservations(index).DateDebutCalcule.Add(Me._Reservations(index).DateDebut)
            Me._Reservations(index).DateFinCalcule.Add(Me._Reservations(index).DateFin)
            Exit Sub
        End If

        ' Occurrences are stepped from the series' own start by its period, so weekly, monthly
        ' and yearly series keep their day and date. Only those that end after the view's start
        ' are kept.
        MaDateDebut = Me._Reservations(index).DateDebut
        ' Each occurrence keeps the series' duration. Example: a series from 9:00 to 10:30 gives
        ' occurrences of 1 h 30 min.
        MaDateFin = MaDateDebut.Add(Me._Reservations(index).DateFin.Subtract(Me._Reservations(index).DateDebut))
        MonIndex = 0
        ' Example: take a weekly 9:00-10:00 series that starts three weeks before a week view. The
        ' first three occurrences end before DateDebut and are skipped, and the fourth is kept.
        ' The fifth starts at DateFin, which ends the loop.
        Do While MaDateDebut < Me._DateFin
            If MaDateFin > Me._DateDebut Then
                Me._Reservations(index).DateDebutCalcule.Add(MaDateDebut)
                Me._Reservations(index).DateFinCalcule.Add(MaDateFin)
            End If

            MonIndex += 1

            ' The four fixed periods step by one unit and stop only at the end of the view. The
            ' NombreFois and DateFin limits are checked only in the Personnaliser branch.
            Select Case Me._Reservations(index).Periodicite
                Case CalendarItem.EnumPeriodicite.TousLesJours
                    MaDateDebut = MaDateDebut.AddDays(1)
                    MaDateFin = MaDateFin.AddDays(1)
                Case CalendarItem.EnumPeriodicite.ToutesLesSemaines
                    MaDateDebut = MaDateDebut.AddDays(7)
                    MaDateFin = MaDateFin.AddDays(7)
                Case CalendarItem.EnumPeriodicite.TousLesMois
                    MaDateDebut = MaDateDebut.AddMonths(1)
                    MaDateFin = MaDateFin.AddMonths(1)
                Case CalendarItem.EnumPeriodicite.TousLesAns
                    MaDateDebut = MaDateDebut.AddYears(1)
                    MaDateFin = MaDateFin.AddYears(1)
                Case CalendarItem.EnumPeriodicite.Personnaliser
                    ' Dates only advance for these four cases with Repeter above zero. A series
                    ' that does not move forward ends after its first occurrence.
                    Select Case Me._Reservations(index).RepeterPeriodicite
                        Case CalendarItem.EnumPeriodicite.TousLesJours
                            MaDateDebut = MaDateDebut.AddDays(Me._Reservations(index).Repeter)
                            MaDateFin = MaDateFin.AddDays(Me._Reservations(index).Repeter)
                        Case CalendarItem.EnumPeriodicite.ToutesLesSemaines
                            MaDateDebut = MaDateDebut.AddDays(7 * Me._Reservations(index).Repeter)
                            MaDateFin = MaDateFin.AddDays(7 * Me._Reservations(index).Repeter)
                        Case CalendarItem.EnumPeriodicite.TousLesMois
                            MaDateDebut = MaDateDebut.AddMonths(Me._Reservations(index).Repeter)
                            MaDateFin = MaDateFin.AddMonths(Me._Reservations(index).Repeter)
                        Case CalendarItem.EnumPeriodicite.TousLesAns
                            MaDateDebut = MaDateDebut.AddYears(Me._Reservations(index).Repeter)
                            MaDateFin = MaDateFin.AddYears(Me._Reservations(index).Repeter)
                    End Select
                    If MaDateDebut <= Me._Reservations(index).DateDebut Then Exit Do

                    ' MonIndex counts from the start of the series, shown or not. The first
                    ' occurrence is always counted before any limit is checked.
                    If Me._Reservations(index).Repetition = CalendarItem.EnumRepetition.NombreFois Then
                        ' With RepetitionNombreFois = 3, three occurrences are counted and then
                        ' generation stops. A value of 0 or less never matches.
                        If MonIndex = Me._Reservations(index).RepetitionNombreFois Then Exit Sub
                    ElseIf Me._Reservations(index).Repetition = CalendarItem.EnumRepetition.DateFin Then
                        ' Compares calendar days only, so an occurrence that starts on the
                        ' RepetitionDateFin day itself is still produced.
                        If MaDateDebut.Date > Me._Reservations(index).RepetitionDateFin.Date Then Exit Do
                    End If
            End Select
        Loop
    End Sub

    ''' <summary>
    ''' Runs on any list or item change. It pulls each DateFin up to its DateDebut when it is
    ''' earlier, re-expands every item, recomputes the slots outside month view and requests a
    ''' repaint that re-records hit rectangles.
    ''' </summary>
    Private Sub _Reservations_ListChanged(sender As Object, e As ComponentModel.ListChangedEventArgs) Handles _Reservations.ListChanged
        Dim MonIndex As Integer

        For MonIndex = 0 To Me._Reservations.Count - 1
            If Me._Reservations(MonIndex).DateDebut > Me._Reservations(MonIndex).DateFin Then
                ' Setting DateFin raises the item's PropertyChanged, which the BindingList turns
                ' into a nested ListChanged. That nested pass finds the dates in order and does
                ' the full recompute before this pass resumes.
                Me._Reservations(MonIndex).DateFin = Me._Reservations(MonIndex).DateDebut
                ' Listeners are told because the selected item's dates have changed.
                If Me._IndexSelection = MonIndex Then
                    RaiseEvent SelectionChanged(Me, New EventArgs)
                End If
            End If
            Me.CalculerDateReservation(MonIndex)
        Next

        If Me._Affichage <> EnumAffichage.Mois Then Me.CalculerDatesCollisions()

        Me._MemoriserRectangleDessin = True

        Me.dgvCalendrier.Invalidate()
    End Sub

    ''' <summary>
    ''' Replaces only the row-header painting. Row r is labelled with midnight plus r × 30 minutes,
    ''' so row 19 reads 09:30. Column headers and cells keep the grid's own painting.
    ''' </summary>
    Private Sub dgvCalendrier_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles dgvCalendrier.CellPainting
        If e.RowIndex <> -1 AndAlso e.ColumnIndex = -1 Then
            ' PaintBackground draws the header background. Handled stops the grid from painting
            ' its own header content over the label.
            e.PaintBackground(e.ClipBounds, False)
            Dim MaDate As Date = Date.Today
            MaDate = MaDate.AddMinutes(e.RowIndex * 30)
            e.Graphics.DrawString(MaDate.ToString("HH:mm"), Me.dgvCalendrier.RowHeadersDefaultCellStyle.Font, Me._CouleurColonneHeure, e.CellBounds, Me._FormatColonneHeure)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Draws all items on top of the grid the DataGridView has already painted. In day and week
    ''' views each visible occurrence is cut into one box per day column it crosses, clipped to the
    ''' scrolled rows and narrowed to its collision slot. In month view items are stacked in each of
    ''' the 42 day cells under a day number. Rectangles are recorded for hit-testing only when
    ''' _MemoriserRectangleDessin is set.
    ''' </summary>
    Private Sub dgvCalendrier_Paint(sender As Object, e As PaintEventArgs) Handles dgvCalendrier.Paint
        Dim MonIndex As Integer
        Dim MonIndexItem As Integer
        Dim MonIndexDate As Integer
        Dim MonIndexRow As Integer
        Dim MonIndexCol As Integer
        Dim MonIndexCollision As Integer
        Dim MonDebutScrollRow As Integer
        Dim MonFinScrollRow As Integer
        Dim MonLargeurCol As Integer
        Dim MonDebutCol As Integer
        Dim MonFinCol As Integer
        Dim MonDebutRow As Integer
        Dim MonFinRow As Integer
        Dim MonGaucheItem As Integer
        Dim MonHautItem As Integer
        Dim MonBasItem As Integer
        Dim MaDateCellule As Date
        Dim MaDateFinCellule As Date
        Dim MonRectangleCellule As Rectangle
        Dim MonRectangleItem As Rectangle
        Dim MonRectangleItemReel As Rectangle
        Dim MaBordureItem As EnumBordureItem
        Dim FormatDateString As StringFormat = Nothing
        Dim MaTailleMois As SizeF
        Dim MaTailleNotes As SizeF
        Dim MonCrayon As Pen = Nothing
        Dim IsOverflow As Boolean

        If Me._MemoriserRectangleDessin Then Me._RectanglesDessin.Clear()

        If Me._Affichage <> EnumAffichage.Mois Then
            ' The visible rows run from the first scrolled row to the ceiling of the visible
            ' height over HAUTEUR_LIGNE, capped at RowCount. Example: with first row 16, a 400 px
            ' grid and 22 px headers, 16 + 378 / 20 = 34.9, giving 35.
            MonDebutScrollRow = Me.dgvCalendrier.FirstDisplayedScrollingRowIndex
            MonFinScrollRow = Math.Ceiling(Me.dgvCalendrier.FirstDisplayedScrollingRowIndex + (Me.dgvCalendrier.Height - Me.dgvCalendrier.ColumnHeadersHeight) / HAUTEUR_LIGNE)
            If MonFinScrollRow > Me.dgvCalendrier.RowCount Then MonFinScrollRow = Me.dgvCalendrier.RowCount

            FormatDateString = New StringFormat
            FormatDateString.Alignment = StringAlignment.Near
            FormatDateString.LineAlignment = StringAlignment.Near
            FormatDateString.Trimming = StringTrimming.EllipsisCharacter

            ' MonIndexCollision advances once for each occurrence that passes the same filter as
            ' CalculerDatesCollisions, drawn or not, so it stays in step with _DatesCollisions.
            MonIndexCollision = 0
            For MonIndexItem = 0 To Me._Reservations.Count - 1
                For MonIndex = 0 To Me._Reservations(MonIndexItem).DateDebutCalcule.Count - 1
                    If Me._Reservations(MonIndexItem).DateDebutCalcule(MonIndex) <= Me._DateFin AndAlso
                        Me._Reservations(MonIndexItem).DateFinCalcule(MonIndex) >= Me._DateDebut Then
                        ' Indexe les cellules devant être découpées
                        If Me._Reservations(MonIndexItem).DateDebutCalcule(MonIndex) >= Me._DateDebut Then
                            ' The start row is the half hour that contains the start, rounded
                            ' down: 9:10 gives 18 + 0.33, so row 18. Starts above the scrolled
                            ' area move to the first visible row. Occurrences that start before
                            ' the view begin at column 0.
                            MonDebutRow = Math.Floor(Me._Reservations(MonIndexItem).DateDebutCalcule(MonIndex).Hour * 2 + Me._Reservations(MonIndexItem).DateDebutCalcule(MonIndex).Minute / 30)
                            If MonDebutRow < MonDebutScrollRow Then MonDebutRow = MonDebutScrollRow
                            MonDebutCol = Me._Reservations(MonIndexItem).DateDebutCalcule(MonIndex).Date.Subtract(Me._DateDebut).TotalDays
                        Else
                            MonDebutRow = MonDebutScrollRow
                            MonDebutCol = 0
                        End If
                        If Me._Reservations(MonIndexItem).DateFinCalcule(MonIndex) <= Me._DateFin Then
                            ' The end row is rounded up and exclusive: 10:15 gives 20.5, so row
                            ' 21. Occurrences that end after the view run to the last column and
                            ' the last visible row.
                            MonFinRow = Math.Ceiling(Me._Reservations(MonIndexItem).DateFinCalcule(MonIndex).Hour * 2 + Me._Reservations(MonIndexItem).DateFinCalcule(MonIndex).Minute / 30)
                            If MonFinRow > MonFinScrollRow Then
                                MonFinRow = MonFinScrollRow
                            End If
                            MonFinCol = Me._Reservations(MonIndexItem).DateFinCalcule(MonIndex).Date.Subtract(Me._DateDebut).TotalDays
                        Else
                            MonFinRow = MonFinScrollRow
                            MonFinCol = Me.dgvCalendrier.ColumnCount - 1
                        End If

                        ' An occurrence shorter than a half hour still spans one row.
                        If MonDebutRow = MonFinRow Then MonFinRow += 1

                        ' Dessine les cellules à découper
                        If MonDebutRow >= MonDebutScrollRow AndAlso MonDebutRow <= MonFinScrollRow OrElse
                            MonFinRow >= MonDebutScrollRow AndAlso MonFinRow <= MonFinScrollRow Then
                            ' Runs only when the start or end row falls within the visible rows.
                            ' In a multi-day occurrence the first column runs from the start row
                            ' down and the last from the top visible row to the end row. Middle
                            ' columns cover all visible rows, and a single-day occurrence runs
                            ' from its start row to its end row. MaDateCellule and
                            ' MaDateFinCellule are set to the time span each box covers.
                            For MonIndexCol = MonDebutCol To MonFinCol
                                MaDateCellule = _DateDebut.AddDays(MonIndexCol)
                                If MonIndexCol = MonDebutCol Then
                                    MonRectangleCellule = Me.dgvCalendrier.GetCellDisplayRectangle(MonIndexCol, MonDebutRow, False)
                                    If MonDebutCol = MonFinCol Then
                                        MonRectangleCellule.Height = (MonFinRow - MonDebutRow) * HAUTEUR_LIGNE
                                        MaDateFinCellule = MaDateCellule.AddMinutes(MonFinRow * 30)
                                        MaDateCellule = MaDateCellule.AddMinutes(MonDebutRow * 30)
                                    Else
                                        MonRectangleCellule.Height = (MonFinScrollRow - MonDebutRow) * HAUTEUR_LIGNE
                                        MaDateFinCellule = MaDateCellule.AddDays(1)
                                        MaDateCellule = MaDateCellule.AddMinutes(MonDebutRow * 30)
                                    End If
                                ElseIf MonIndexCol = MonFinCol Then
                                    MonRectangleCellule = Me.dgvCalendrier.GetCellDisplayRectangle(MonIndexCol, MonDebutScrollRow, False)
                                    MonRectangleCellule.Height = (MonFinRow - MonDebutScrollRow) * HAUTEUR_LIGNE
                                    MaDateFinCellule = MaDateCellule.AddMinutes(MonFinRow * 30)
                                Else
                                    MonRectangleCellule = Me.dgvCalendrier.GetCellDisplayRectangle(MonIndexCol, MonDebutScrollRow, False)
                                    MonRectangleCellule.Height = (MonFinScrollRow - MonDebutScrollRow) * HAUTEUR_LIGNE
                                    MaDateFinCellule = MaDateCellule.AddDays(1)
                                End If
                                MonRectangleCellule.Y -= 1

                                ' Boxes outside the area being repainted are skipped, so they are
                                ' neither drawn nor recorded.
                                If e.ClipRectangle.IntersectsWith(MonRectangleCellule) Then
                                    ' Splits the column into NombreItems boxes. Example: a 150 px
                                    ' column with 2 items gives (150 - 2 - 3 × 6) \ 2 = 65 px per
                                    ' box. Slot 1 then starts 6 + 65 + 6 = 77 px from the cell's
                                    ' left edge.
                                    MonLargeurCol = (MonRectangleCellule.Width - MARGE_TEXTE - (Me._DatesCollisions(MonIndexCollision).NombreItems + 1) * MARGE_ITEM) \ Me._DatesCollisions(MonIndexCollision).NombreItems
                                    MonGaucheItem = MonRectangleCellule.X + MARGE_ITEM + Me._DatesCollisions(MonIndexCollision).IndexAffichage * (MonLargeurCol + MARGE_ITEM)
                                    MonRectangleCellule = New Rectangle(MonGaucheItem, MonRectangleCellule.Y, MonLargeurCol, MonRectangleCellule.Height)

                                    If Me._MemoriserRectangleDessin Then Me._RectanglesDessin.Add(New CalendarRectangleDessin(MonRectangleCellule, MonIndexItem))

                                    MonHautItem = MonRectangleCellule.Top
                                    MonBasItem = MonRectangleCellule.Bottom

                                    ' Side borders are always drawn. Top and bottom borders are
                                    ' drawn only where this box holds the occurrence's real start
                                    ' or end, and only there is the coloured bar cut at that exact
                                    ' time.
                                    MaBordureItem = EnumBordureItem.Gauche Or EnumBordureItem.Droite

                                    If Me._Reservations(MonIndexItem).DateDebutCalcule(MonIndex) >= MaDateCellule Then
                                        MaBordureItem = MaBordureItem Or EnumBordureItem.Haut
                                        ' Converts minutes to pixels at HAUTEUR_LIGNE px per 30-minute row.
                                        ' Example: a start at 9:10 in a cell starting at 9:00
                                        ' gives 10 * 20 / 30 = 6.67, rounded to 7 px.
                                        MonHautItem += CInt(Me._Reservations(MonIndexItem).DateDebutCalcule(MonIndex).Subtract(MaDateCellule).TotalMinutes * HAUTEUR_LIGNE / 30)
                                    End If
                                    ' The same minutes-to-pixels conversion as for the top,
                                    ' counted up from the box's end time.
                                    If Me._Reservations(MonIndexItem).DateFinCalcule(MonIndex) <= MaDateFinCellule Then
                                        MaBordureItem = MaBordureItem Or EnumBordureItem.Bas
                                        MonBasItem -= CInt(MaDateFinCellule.Subtract(Me._Reservations(MonIndexItem).DateFinCalcule(MonIndex)).TotalMinutes * HAUTEUR_LIGNE / 30)
                                    End If

                                    ' The 6 px bar at the left of the box marks the occurrence's
                                    ' actual start and end inside it.
                                    MonRectangleItemReel = New Rectangle(MonRectangleCellule.Left + 1, MonHautItem, 6, MonBasItem - MonHautItem)

                                    Me.DessinerItemCalendrier(e.Graphics, MonRectangleCellule, MonRectangleItemReel, MonIndexItem, MaBordureItem, FormatDateString)
                                End If
                            Next
                        End If

                        MonIndexCollision += 1
                    End If
                Next
            Next
        Else
            ' Dessine le calendrier
            MaTailleMois = e.Graphics.MeasureString("00", Me.dgvCalendrier.ColumnHeadersDefaultCellStyle.Font)
            MaTailleNotes = e.Graphics.MeasureString("Azerty", Me.dgvCalendrier.DefaultCellStyle.Font)

            ' Cells are walked in date order from DateDebut, one day per cell, and the column and
            ' row are advanced by hand further down.
            MaDateCellule = Me._DateDebut
            MaDateFinCellule = MaDateCellule.AddDays(1)

            FormatDateString = New StringFormat
            IsOverflow = False
            MonIndexRow = 0
            MonIndexCol = 0

            For MonIndex = 0 To 41
                IsOverflow = False
                MonRectangleCellule = Me.dgvCalendrier.GetCellDisplayRectangle(MonIndexCol, MonIndexRow, False)
                ' Each item box sits MARGE_ITEM in from the cell's top-left corner and leaves room
                ' on the right for the day-number box. It is 4 px taller than two digits in the
                ' header font.
                MonRectangleItem = New Rectangle(MonRectangleCellule.X + MARGE_ITEM, MonRectangleCellule.Y + MARGE_ITEM,
                                                 MonRectangleCellule.Width - 1 - 2 * MARGE_ITEM - CInt(MaTailleMois.Width) - 4, CInt(MaTailleMois.Height) + 4)

                ' Dessiner les Réservations
                For MonIndexItem = 0 To Me._Reservations.Count - 1
                    For MonIndexDate = 0 To Me._Reservations(MonIndexItem).DateDebutCalcule.Count - 1
                        ' Both ends are inclusive, so an occurrence ending exactly at midnight
                        ' also matches the following day.
                        If Me._Reservations(MonIndexItem).DateDebutCalcule(MonIndexDate) <= MaDateFinCellule AndAlso
                            Me._Reservations(MonIndexItem).DateFinCalcule(MonIndexDate) >= MaDateCellule Then
                            FormatDateString.Alignment = StringAlignment.Near
                            FormatDateString.LineAlignment = StringAlignment.Center
                            FormatDateString.Trimming = StringTrimming.EllipsisCharacter

                            If Me._MemoriserRectangleDessin Then Me._RectanglesDessin.Add(New CalendarRectangleDessin(MonRectangleItem, MonIndexItem))

                            ' An item is drawn only if more than MARGE_ITEM px remain below it in the cell.
                            ' Otherwise the day is marked as overflowing.
                            If MonRectangleCellule.Bottom - MonRectangleItem.Bottom > MARGE_ITEM Then
                                Me.DessinerItemCalendrier(e.Graphics, MonRectangleItem, Nothing, MonIndexItem, EnumBordureItem.Tous, FormatDateString)
                                ' The next item goes one box height plus MARGE_ITEM lower.
                                MonRectangleItem.Offset(0, CInt(MaTailleMois.Height) + 4 + MARGE_ITEM)
                            Else
                                IsOverflow = True
                                ' Exit For leaves only this item's occurrences. Because the box no
                                ' longer moves, later items fail the same check.
                                Exit For
                            End If
                        End If
                    Next
                Next

                ' Day-number box in the cell's top-right corner, bordered on its left and bottom
                ' in the grid colour.
                MonRectangleItem = New Rectangle(MonRectangleCellule.Right - 1 - CInt(MaTailleMois.Width) - 4, MonRectangleCellule.Y, CInt(MaTailleMois.Width) + 4, CInt(MaTailleMois.Height) + 4)

                ' Dessiner l'entête
                If MonCrayon IsNot Nothing Then MonCrayon.Dispose()
                ' A new pen is made for each cell. The previous pen is disposed first, and the
                ' last one at the end of Paint.
                MonCrayon = New Pen(Me.dgvCalendrier.GridColor)
                e.Graphics.DrawLine(MonCrayon, MonRectangleItem.Left, MonRectangleItem.Top, MonRectangleItem.Left, MonRectangleItem.Bottom)
                e.Graphics.DrawLine(MonCrayon, MonRectangleItem.Left, MonRectangleItem.Bottom, MonRectangleItem.Right, MonRectangleItem.Bottom)
                FormatDateString.Alignment = StringAlignment.Center
                FormatDateString.LineAlignment = StringAlignment.Center
                e.Graphics.DrawString(MaDateCellule.Day.ToString, Me.dgvCalendrier.ColumnHeadersDefaultCellStyle.Font, Brushes.Black, MonRectangleItem, FormatDateString)

                If IsOverflow Then
                    ' The overflow mark reuses the day-number box size, moved to the bottom of the
                    ' cell, outlined in red and filled with an ellipsis.
                    MonRectangleItem.Offset(0, MonRectangleCellule.Bottom - MonRectangleItem.Bottom)
                    e.Graphics.DrawRectangle(Pens.Red, MonRectangleItem)
                    FormatDateString.Alignment = StringAlignment.Center
                    FormatDateString.LineAlignment = StringAlignment.Near
                    e.Graphics.DrawString("...", Me.dgvCalendrier.ColumnHeadersDefaultCellStyle.Font, Brushes.Black, MonRectangleItem, FormatDateString)
                End If

                ' After column 6 the walk wraps to the start of the next row.
                If MonIndexCol = 6 Then
                    MonIndexRow += 1
                    MonIndexCol = 0
                Else
                    MonIndexCol += 1
                End If

                MaDateCellule = MaDateCellule.AddDays(1)
                MaDateFinCellule = MaDateFinCellule.AddDays(1)
            Next
        End If

        ' Clearing the flag makes later repaints keep the recorded rectangles until a rebuild,
        ' list change, scroll or layout sets it again.
        Me._MemoriserRectangleDessin = False

        If FormatDateString IsNot Nothing Then FormatDateString.Dispose()
        If MonCrayon IsNot Nothing Then MonCrayon.Dispose()
    End Sub

    ''' <summary>
    ''' Paints one item box: a shadow if it is selected, a fill in the item colour and, in day and
    ''' week views, a darker bar on the left. It adds a loop icon for repeating items, the borders
    ''' chosen by Bordure and the title. Month view passes an empty RectangleItemReel, which that
    ''' view does not use.
    ''' </summary>
    Private Sub DessinerItemCalendrier(ByVal g As Graphics, ByVal RectangleItem As Rectangle, ByVal RectangleItemReel As Rectangle, ByVal IndexItem As Integer, ByVal Bordure As EnumBordureItem, ByVal FormatChaine As StringFormat)
        Dim MonCrayon As Pen
        Dim MonPinceau As SolidBrush
        Dim MonRectangleShadow As Rectangle
        Dim MonRectangleItem As Rectangle
        Dim ColorR As Byte
        Dim ColorG As Byte
        Dim ColorB As Byte
        Dim Triangle(2) As PointF

        ' The shadow is filled before the box, so only its offset edge shows below and to the
        ' right.
        If IndexItem = Me._IndexSelection Then
            MonPinceau = New SolidBrush(Color.Gray)
            MonRectangleShadow = RectangleItem
            MonRectangleShadow.Offset(4, 4)
            g.FillRectangle(MonPinceau, MonRectangleShadow)
            MonPinceau.Dispose()
            ' Pens.Gray and Pens.DarkGray are shared system pens and are not disposed; only the
            ' brushes created here are.
            MonCrayon = Pens.Gray
        Else
            MonCrayon = Pens.DarkGray
        End If
        MonPinceau = New SolidBrush(Me._Reservations(IndexItem).Couleur)
        ' Dessine l'Item de réservation
        g.FillRectangle(MonPinceau, RectangleItem)

        If Me._Affichage <> EnumAffichage.Mois Then
            ' Each channel is darkened by 32 and floored at 0. Byte minus Integer gives an
            ' Integer, so negative results reach the test. Example: (200, 100, 20) becomes (168,
            ' 68, 0).
            If Me._Reservations(IndexItem).Couleur.R - 32 > 0 Then ColorR = Me._Reservations(IndexItem).Couleur.R - 32 Else ColorR = 0
            If Me._Reservations(IndexItem).Couleur.G - 32 > 0 Then ColorG = Me._Reservations(IndexItem).Couleur.G - 32 Else ColorG = 0
            If Me._Reservations(IndexItem).Couleur.B - 32 > 0 Then ColorB = Me._Reservations(IndexItem).Couleur.B - 32 Else ColorB = 0
            MonPinceau.Dispose()
            MonPinceau = New SolidBrush(Color.FromArgb(ColorR, ColorG, ColorB))

            g.FillRectangle(MonPinceau, RectangleItemReel)

            ' The text starts 2 px to the right of the bar and stays 2 px inside the box.
            MonRectangleItem = New Rectangle(RectangleItemReel.Right + 2, RectangleItem.Top + 2,
                                                 RectangleItem.Right - RectangleItemReel.Right - 4, RectangleItem.Height - 4)
        Else
            MonRectangleItem = New Rectangle(RectangleItem.Left + 2, RectangleItem.Top + 2,
                                                 RectangleItem.Width - 4, RectangleItem.Height - 4)
        End If
        ' Titre de l'Item
        If Me._Reservations(IndexItem).Periodicite <> CalendarItem.EnumPeriodicite.Aucune Then
            ' Boucle
            Triangle(0) = New PointF(MonRectangleItem.X, MonRectangleItem.Y + 9)
            ' Two filled arrowheads with short arcs draw a small loop icon at the text's top-left.
            Triangle(1) = New PointF(MonRectangleItem.X + 3, MonRectangleItem.Y + 5)
            Triangle(2) = New PointF(MonRectangleItem.X + 6, MonRectangleItem.Y + 9)
            g.FillPolygon(Brushes.Black, Triangle)
            g.DrawArc(Pens.Black, MonRectangleItem.X + 3, MonRectangleItem.Y + 6, 6, 6, 45, 135)

            Triangle(0) = New PointF(MonRectangleItem.X + 9, MonRectangleItem.Y + 6)
            Triangle(1) = New PointF(MonRectangleItem.X + 11, MonRectangleItem.Y + 9)
            Triangle(2) = New PointF(MonRectangleItem.X + 14, MonRectangleItem.Y + 6)
            g.FillPolygon(Brushes.Black, Triangle)
            g.DrawArc(Pens.Black, MonRectangleItem.X + 5, MonRectangleItem.Y + 2, 6, 6, 225, 135)
            ' The icon takes 14 px, so the text rectangle is moved right and narrowed by that
            ' amount.
            MonRectangleItem.X += 14
            MonRectangleItem.Width -= 14

        End If

        ' Bordures de l'Item
        If (Bordure And EnumBordureItem.Gauche) = EnumBordureItem.Gauche Then
            g.DrawLine(MonCrayon, RectangleItem.Left, RectangleItem.Top, RectangleItem.Left, RectangleItem.Bottom)
        End If
        If (Bordure And EnumBordureItem.Droite) = EnumBordureItem.Droite Then
            g.DrawLine(MonCrayon, RectangleItem.Right, RectangleItem.Top, RectangleItem.Right, RectangleItem.Bottom)
        End If
        ' Only the box holding the occurrence's start shows the plain title. Continuation boxes,
        ' such as the second day of a two-day booking, show it in parentheses.
        If (Bordure And EnumBordureItem.Haut) = EnumBordureItem.Haut Then
            g.DrawLine(MonCrayon, RectangleItem.Left, RectangleItem.Top, RectangleItem.Right, RectangleItem.Top)
            g.DrawString(Me._Reservations(IndexItem).Titre, Me.dgvCalendrier.DefaultCellStyle.Font, Brushes.Black, MonRectangleItem, FormatChaine)
        Else
            g.DrawString("(" & Me._Reservations(IndexItem).Titre & ")", Me.dgvCalendrier.DefaultCellStyle.Font, Brushes.Black, MonRectangleItem, FormatChaine)
        End If
        If (Bordure And EnumBordureItem.Bas) = EnumBordureItem.Bas Then
            g.DrawLine(MonCrayon, RectangleItem.Left, RectangleItem.Bottom, RectangleItem.Right, RectangleItem.Bottom)
        End If

        MonPinceau.Dispose()
    End Sub

    ''' <summary>
    ''' Rebuilds the hour-label brush and format from the row-header style. Each of the nine
    ''' DataGridViewContentAlignment values maps to a pair of horizontal and vertical
    ''' StringAlignment values, and any other value maps to top-left. NoClip lets a label draw past
    ''' the header cell's bounds.
    ''' </summary>
    Private Sub dgvCalendrier_RowHeadersDefaultCellStyleChanged(sender As Object, e As EventArgs) Handles dgvCalendrier.RowHeadersDefaultCellStyleChanged
        Dim MonAlignement As StringAlignment
        Dim MaLigneAlignement As StringAlignment

        Me._CouleurColonneHeure = New SolidBrush(Me.dgvCalendrier.RowHeadersDefaultCellStyle.ForeColor)

        Me._FormatColonneHeure = New StringFormat(StringFormatFlags.NoClip)
        Select Case Me.dgvCalendrier.RowHeadersDefaultCellStyle.Alignment
            Case DataGridViewContentAlignment.TopLeft
                MonAlignement = StringAlignment.Near
                MaLigneAlignement = StringAlignment.Near
            Case DataGridViewContentAlignment.TopCenter
                MonAlignement = StringAlignment.Center
                MaLigneAlignement = StringAlignment.Near
            Case DataGridViewContentAlignment.TopRight
                MonAlignement = StringAlignment.Far
                MaLigneAlignement = StringAlignment.Near
            Case DataGridViewContentAlignment.MiddleLeft
                MonAlignement = StringAlignment.Near
                MaLigneAlignement = StringAlignment.Center
            Case DataGridViewContentAlignment.MiddleCenter
                MonAlignement = StringAlignment.Center
                MaLigneAlignement = StringAlignment.Center
            Case DataGridViewContentAlignment.MiddleRight
                MonAlignement = StringAlignment.Far
                MaLigneAlignement = StringAlignment.Center
            Case DataGridViewContentAlignment.BottomLeft
                MonAlignement = StringAlignment.Near
                MaLigneAlignement = StringAlignment.Far
            Case DataGridViewContentAlignment.BottomCenter
                MonAlignement = StringAlignment.Center
                MaLigneAlignement = StringAlignment.Far
            Case DataGridViewContentAlignment.BottomRight
                MonAlignement = StringAlignment.Far
                MaLigneAlignement = StringAlignment.Far
            Case Else
                MonAlignement = StringAlignment.Near
                MaLigneAlignement = StringAlignment.Near
        End Select
        Me._FormatColonneHeure.Alignment = MonAlignement
        Me._FormatColonneHeure.LineAlignment = MaLigneAlignement
        Me._FormatColonneHeure.Trimming = StringTrimming.Character
    End Sub

    ''' <summary>
    ''' Scrolling moves the row positions, so the rectangles are re-recorded on the next paint.
    ''' </summary>
    Private Sub dgvCalendrier_Scroll(sender As Object, e As ScrollEventArgs) Handles dgvCalendrier.Scroll
        Me._MemoriserRectangleDessin = True
        Me.dgvCalendrier.Invalidate()
    End Sub

    ''' <summary>
    ''' Hit-tests the recorded rectangles. The first match in recording order wins, and a click on
    ''' empty space gives -1, which clears the selection.
    ''' </summary>
    Private Sub dgvCalendrier_MouseDown(sender As Object, e As MouseEventArgs) Handles dgvCalendrier.MouseDown
        Dim MonIndex As Integer
        Dim NouvelIndexSelection As Integer = -1

        ' Recherche si l'utilisateur a cliqué sur une Réservation
        For MonIndex = 0 To Me._RectanglesDessin.Count - 1
            If Me._RectanglesDessin(MonIndex).RectangleDessin.Contains(e.Location) Then
                NouvelIndexSelection = Me._RectanglesDessin(MonIndex).IndexItem
                Exit For
            End If
        Next

        ' Only single clicks change the selection, so the second press of a double click keeps it.
        ' The sender given to listeners here is the inner grid.
        If e.Clicks = 1 AndAlso Me._IndexSelection <> NouvelIndexSelection Then
            Me._IndexSelection = NouvelIndexSelection

            ' L'utilisateur à sélectionner une cellule et cliqué sur une réservation
            RaiseEvent SelectionChanged(sender, New EventArgs)
        End If

        ' Permet de rafraichir le tracé des réservations
        Me.dgvCalendrier.Invalidate()
    End Sub

    ''' <summary>
    ''' Re-raises a double click on a data cell as this control's MouseDoubleClick, in this
    ''' control's coordinates. Double clicks on headers are ignored.
    ''' </summary>
    Private Sub dgvCalendrier_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvCalendrier.CellMouseDoubleClick
        ' Redirige le DoubleClick de la DataGrid sur le Control
        If e.RowIndex <> -1 AndAlso e.ColumnIndex <> -1 Then
            ' e.Location is relative to the cell, so the cell's place in the grid is added.
            Dim MaCellule As Rectangle = Me.dgvCalendrier.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, False)
            ' Grid coordinates go through screen coordinates to reach this control's client
            ' coordinates.
            Dim MonPoint As Point = Me.PointToClient(Me.dgvCalendrier.PointToScreen(New Point(MaCellule.X + e.X, MaCellule.Y + e.Y)))
            MyBase.OnMouseDoubleClick(New MouseEventArgs(e.Button, e.Clicks, MonPoint.X, MonPoint.Y, e.Delta))
        End If
    End Sub

    ''' <summary>
    ''' Month rows are resized whenever the grid lays out, since its size may have changed. Any
    ''' layout also invalidates the recorded rectangles.
    ''' </summary>
    Private Sub dgvCalendrier_Layout(sender As Object, e As LayoutEventArgs) Handles dgvCalendrier.Layout
        If Me._Affichage = EnumAffichage.Mois Then Me.AppliquerHauteurLigne()

        Me._MemoriserRectangleDessin = True

        Me.dgvCalendrier.Invalidate()
    End Sub

    ''' <summary>
    ''' Keeps DateSelection matched to the selected cell. In day and week views it is DateDebut plus
    ''' the column in days and the row in half hours, so column 2, row 19 is the third day at 09:30.
    ''' In month view it is DateDebut plus row × 7 + column days, so row 1, column 3 is DateDebut
    ''' plus 10 days.
    ''' </summary>
    Private Sub dgvCalendrier_SelectionChanged(sender As Object, e As EventArgs) Handles dgvCalendrier.SelectionChanged
        If Me.dgvCalendrier.SelectedCells.Count = 1 Then
            If Me._Affichage <> EnumAffichage.Mois Then
                Me._DateSelection = Me._DateDebut.AddDays(Me.dgvCalendrier.SelectedCells(0).ColumnIndex).
                                                    AddMinutes(Me.dgvCalendrier.SelectedCells(0).RowIndex * 30)
            Else
                Me._DateSelection = Me._DateDebut.AddDays(Me.dgvCalendrier.SelectedCells(0).RowIndex * 7 +
                                                    Me.dgvCalendrier.SelectedCells(0).ColumnIndex)
            End If
        Else
            Me._DateSelection = Date.MinValue
        End If
    End Sub

#End Region

#Region "Class CalendarItem"

    ''' <summary>
    ''' One reservation. Every setter except IdCalendrier raises PropertyChanged, which the
    ''' control's BindingList relays as ListChanged so the control recomputes and repaints. The
    ''' constructor that takes arguments fills the fields directly and raises nothing.
    ''' </summary>
    Public Class CalendarItem
        Implements System.ComponentModel.INotifyPropertyChanged

#Region "Propriétés"

        ''' <summary>
        ''' Carried for the caller and returned by SupprimerReservation; no other shown code reads
        ''' it.
        ''' </summary>
        Private _IdCalendrier As Long
        Public Property IdCalendrier() As Long
            Get
                Return Me._IdCalendrier
            End Get
            Set(ByVal value As Long)
                Me._IdCalendrier = value
            End Set
        End Property

        ''' <summary>
        ''' DateDebut and DateFin define the first occurrence, and later occurrences keep the same
        ''' duration. The control pulls DateFin up to DateDebut when it is earlier.
        ''' </summary>
        Private _DateDebut As Date = Date.Today
        Public Property DateDebut() As Date
            Get
                Return Me._DateDebut
            End Get
            Set(ByVal value As Date)
                Me._DateDebut = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("DateDebut"))
            End Set
        End Property

        Private _DateFin As Date = Date.Today
        Public Property DateFin() As Date
            Get
                Return Me._DateFin
            End Get
            Set(ByVal value As Date)
                Me._DateFin = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("DateFin"))
            End Set
        End Property

        ''' <summary>
        ''' The values after TousLesJours follow on as 2 to 5. Personnaliser steps by Repeter units
        ''' of RepeterPeriodicite, and only the four stepping values move such a series forward.
        ''' </summary>
        Public Enum EnumPeriodicite
            Aucune = 0          ' Aucune périodicité (ne se répète qu'une seule fois)
            TousLesJours = 1    ' Tous les jours à la même heure entre la DateDebut et DateFin
            ToutesLesSemaines   ' Toutes les semaines (jour, dates et heures identiques entre la DateDebut et DateFin
            TousLesMois         ' Tous les Mois (jour, dates et heures identiques entre la DateDebut et DateFin
            TousLesAns          ' Tous les Ans (jour, dates et heures identiques entre la DateDebut et DateFin
            Personnaliser
        End Enum

        Private _Periodicite As EnumPeriodicite = EnumPeriodicite.Aucune
        Public Property Periodicite() As EnumPeriodicite
            Get
                Return Me._Periodicite
            End Get
            Set(ByVal value As EnumPeriodicite)
                Me._Periodicite = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Periodicite"))
            End Set
        End Property

        ''' <summary>
        ''' Number of RepeterPeriodicite units between occurrences of a Personnaliser series.
        ''' Example: 2 with ToutesLesSemaines means one occurrence every 14 days.
        ''' </summary>
        Private _Repeter As Integer = 1
        Public Property Repeter() As Integer
            Get
                Return Me._Repeter
            End Get
            Set(value As Integer)
                Me._Repeter = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Repeter"))
            End Set
        End Property

        Private _RepeterPeriodicite As EnumPeriodicite = EnumPeriodicite.TousLesJours
        Public Property RepeterPeriodicite() As EnumPeriodicite
            Get
                Return Me._RepeterPeriodicite
            End Get
            Set(value As EnumPeriodicite)
                Me._RepeterPeriodicite = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("RepeterPeriodicite"))
            End Set
        End Property

        ''' <summary>
        ''' Toujours sets no limit. NombreFois stops after RepetitionNombreFois occurrences, and
        ''' DateFin stops after the last start on the RepetitionDateFin day. These limits are read
        ''' only for Personnaliser series.
        ''' </summary>
        Public Enum EnumRepetition
            Toujours
            NombreFois
            DateFin
        End Enum

        Private _Repetition As EnumRepetition = EnumRepetition.Toujours
        Public Property Repetition() As EnumRepetition
            Get
                Return Me._Repetition
            End Get
            Set(ByVal value As EnumRepetition)
                Me._Repetition = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Repetition"))
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 10 occurrences and is used only when Repetition is NombreFois.
        ''' </summary>
        Private _RepetitionNombreFois As Integer = 10
        Public Property RepetitionNombreFois() As Integer
            Get
                Return Me._RepetitionNombreFois
            End Get
            Set(ByVal value As Integer)
                Me._RepetitionNombreFois = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("RepetitionNombreFois"))
            End Set
        End Property

        Private _RepetitionDateFin As Date = Date.Today
        Public Property RepetitionDateFin() As Date
            Get
                Return Me._RepetitionDateFin
            End Get
            Set(ByVal value As Date)
                Me._RepetitionDateFin = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("RepetitionDateFin"))
            End Set
        End Property

        Private _Titre As String = ""
        Public Property Titre() As String
            Get
                Return Me._Titre
            End Get
            Set(ByVal value As String)
                Me._Titre = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Titre"))
            End Set
        End Property

        Private _Couleur As Color = Color.Black
        Public Property Couleur() As Color
            Get
                Return Me._Couleur
            End Get
            Set(ByVal value As Color)
                Me._Couleur = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Couleur"))
            End Set
        End Property

        Private _Notes As String = ""
        Public Property Notes() As String
            Get
                Return Me._Notes
            End Get
            Set(ByVal value As String)
                Me._Notes = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Notes"))
            End Set
        End Property

        ''' <summary>
        ''' The control fills this list with occurrence starts. DateFinCalcule holds the matching
        ''' ends at the same index, and the control clears and refills both lists together.
        ''' </summary>
        Private _DateDebutCalcule As List(Of Date)
        Public ReadOnly Property DateDebutCalcule() As List(Of Date)
            Get
                Return Me._DateDebutCalcule
            End Get
        End Property

        Private _DateFinCalcule As List(Of Date)
        Public ReadOnly Property DateFinCalcule() As List(Of Date)
            Get
                Return Me._DateFinCalcule
            End Get
        End Property

        Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) _
                                Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Both occurrence lists are created here. The constructor with arguments chains to this
        ''' one, so the lists are never Nothing.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me._DateDebutCalcule = New List(Of Date)
            Me._DateFinCalcule = New List(Of Date)
        End Sub

        Public Sub New(ByVal DateDebut As Date, ByVal DateFin As Date, ByVal Titre As String, ByVal Couleur As Color)
            Me.New()
            Me._DateDebut = DateDebut
            Me._DateFin = DateFin
            Me._Titre = Titre
            Me._Couleur = Couleur
        End Sub

#End Region

    End Class

#End Region

#Region "Enumération publiques"

    ''' <summary>
    ''' Bit flags combined with Or and tested with And. Tous is 1 + 2 + 4 + 8, meaning all four
    ''' sides.
    ''' </summary>
    Public Enum EnumBordureItem
        Gauche = 1
        Haut = 2
        Droite = 4
        Bas = 8
        Tous = 15
    End Enum

#End Region

End Class
