' Drives Calendar on the single UI thread through FilUI.SurFormulaire. The tests check how the
' week, day and month views set DateDebut and DateFin around DateAffichee, and how recurring
' reservations expand into DateDebutCalcule for the range shown. They also check that selection
' and deletion follow clicks on the calendar's inner DataGridView, reached by reflection. The
' second test sets the thread's culture to fr-FR and restores it in Finally, because FilUI runs
' every test on the same thread.
Imports System.Reflection

Public Class CalendarTests

    <Fact>
    Public Sub ReservationsShownInEachViewSelectedAndRemoved()
        FilUI.SurFormulaire(Sub(Fenetre)
            Dim Agenda As New Calendar With {.Size = New Size(800, 1200), .Affichage = Calendar.EnumAffichage.Semaine}
            Dim Selections As Integer = 0
            AddHandler Agenda.SelectionChanged, Sub() Selections += 1
            Afficher(Fenetre, Agenda)
            ' The week view shown for Wednesday 15 May 2024 spans seven days that contain that
            ' date.
            Agenda.DateAffichee = New Date(2024, 5, 15)
            Assert.Equal(7, (Agenda.DateFin - Agenda.DateDebut).TotalDays)
            Assert.InRange(New Date(2024, 5, 15), Agenda.DateDebut, Agenda.DateFin)

            Agenda.AjouterReservation(New Date(2024, 5, 15, 9, 0, 0), New Date(2024, 5, 15, 10, 0, 0), "Réunion", Color.Blue)
            ' A newly added reservation becomes the selection, here index 0 as the first in
            ' Reservations.
            Assert.Equal(0, Agenda.IndexSelection)
            Assert.Equal(1, Selections)

            ' A daily series begun earlier fills every day of the week; a custom one every
            ' two days stops after three occurrences.
            Dim Quotidien As New Calendar.CalendarItem(New Date(2024, 5, 1, 8, 0, 0), New Date(2024, 5, 1, 8, 30, 0), "Café", Color.Brown) With {.Periodicite = Calendar.CalendarItem.EnumPeriodicite.TousLesJours}
            ' The series starts on 1 May, before the week shown, yet it still yields one
            ' occurrence for each of the seven visible days.
            Agenda.AjouterReservation(Quotidien)
            Assert.Equal(7, Quotidien.DateDebutCalcule.Count)
            ' The first occurrence is 8:00 on the first visible day, so occurrences are placed by
            ' time of day and not copied from the series' own start date.
            Assert.Equal(Agenda.DateDebut.AddHours(8), Quotidien.DateDebutCalcule(0))
            Dim Serie As New Calendar.CalendarItem(Agenda.DateDebut.AddHours(12), Agenda.DateDebut.AddHours(13), "Sport", Color.Green) With {
                .Periodicite = Calendar.CalendarItem.EnumPeriodicite.Personnaliser, .Repeter = 2,
                .Repetition = Calendar.CalendarItem.EnumRepetition.NombreFois, .RepetitionNombreFois = 3}
            Agenda.AjouterReservation(Serie)
            ' Repeter = 2 steps 48 hours at a time: 12 h, 12 + 48 = 60 h, 60 + 48 = 108 h. A
            ' fourth occurrence at 156 h would still fall inside the 168-hour week, so the stop
            ' comes from RepetitionNombreFois = 3.
            Assert.Equal({Agenda.DateDebut.AddHours(12), Agenda.DateDebut.AddHours(60), Agenda.DateDebut.AddHours(108)}, Serie.DateDebutCalcule)

            Agenda.Affichage = Calendar.EnumAffichage.Jour
            ' The day view narrows the range to midnight on 15 May up to midnight on 16 May.
            Assert.Equal(New Date(2024, 5, 15), Agenda.DateDebut)
            Assert.Equal(New Date(2024, 5, 16), Agenda.DateFin)
            ' Changing Affichage recomputes the occurrences: the daily series now has just the 15
            ' May one.
            Assert.Single(Quotidien.DateDebutCalcule)

            ' A click on the reservation's cell selects it, a click on an empty cell clears it.
            Dim Grille As DataGridView = Agenda.Controls.OfType(Of DataGridView)().Single()
            ' Repaints the grid in day view so the display rectangles below match the rows now
            ' shown.
            Grille.Refresh()
            ' Rows 18 and 19 both fall on the 9:00–10:00 meeting, while row 4 holds nothing, so
            ' clicking it clears the selection.
            Cliquer(Grille, Grille.GetCellDisplayRectangle(0, 19, False))
            Assert.Equal(0, Agenda.IndexSelection)
            Cliquer(Grille, Grille.GetCellDisplayRectangle(0, 4, False))
            Assert.Equal(-1, Agenda.IndexSelection)
            Cliquer(Grille, Grille.GetCellDisplayRectangle(0, 18, False))
            Assert.Equal(0, Agenda.IndexSelection)
            ' Clicking row 18 gives DateSelection 9:00, the start of the meeting that was clicked.
            Assert.Equal(New Date(2024, 5, 15, 9, 0, 0), Agenda.DateSelection)

            Agenda.Reservations(0).IdCalendrier = 42
            ' SupprimerReservation removes the selected reservation and returns its IdCalendrier.
            ' It also clears the selection, which leaves two of the three reservations.
            Assert.Equal(42, Agenda.SupprimerReservation())
            Assert.Equal(-1, Agenda.IndexSelection)
            Assert.Equal(2, Agenda.Reservations.Count)
            ' With nothing selected, it removes nothing and returns -1.
            Assert.Equal(-1, Agenda.SupprimerReservation())

            Agenda.Affichage = Calendar.EnumAffichage.Mois
            ' The month view spans 42 days, six whole weeks, starting on or before 1 May and
            ' ending after 31 May.
            Assert.Equal(42, (Agenda.DateFin - Agenda.DateDebut).TotalDays)
            Assert.True(Agenda.DateDebut <= New Date(2024, 5, 1) AndAlso Agenda.DateFin > New Date(2024, 5, 31))
            ' Paints the month grid with the remaining items. Only the absence of an exception is
            ' checked.
            Grille.Refresh()
        End Sub)
    End Sub

    <Fact>
    Public Sub SeriesKeepTheirDayAndMonthViewOpensAfterDayView()
        FilUI.SurFormulaire(Sub(Fenetre)
            Dim Culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            ' fr-FR weeks start on Monday, which every expected DateDebut below relies on.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
            Try
                Dim Agenda As New Calendar With {.Size = New Size(860, 660), .Affichage = Calendar.EnumAffichage.Semaine}
                Afficher(Fenetre, Agenda)
                Agenda.DateAffichee = New Date(2025, 3, 12)
                ' 12 March 2025 is a Wednesday, so its week starts on Monday the 10th.
                Assert.Equal(New Date(2025, 3, 10), Agenda.DateDebut)
                Agenda.AjouterReservation(New Calendar.CalendarItem(New Date(2025, 3, 1, 8, 0, 0), New Date(2025, 3, 1, 9, 0, 0), "Café", Color.Brown) With {.Periodicite = Calendar.CalendarItem.EnumPeriodicite.TousLesJours})
                Dim Hebdomadaire As New Calendar.CalendarItem(New Date(2025, 3, 5, 10, 0, 0), New Date(2025, 3, 5, 11, 0, 0), "Cours", Color.Green) With {.Periodicite = Calendar.CalendarItem.EnumPeriodicite.ToutesLesSemaines}
                Dim Mensuel As New Calendar.CalendarItem(New Date(2025, 1, 15, 10, 0, 0), New Date(2025, 1, 15, 11, 0, 0), "Loyer", Color.Red) With {.Periodicite = Calendar.CalendarItem.EnumPeriodicite.TousLesMois}
                ' Three occurrences counted from the series' start on 8 March: only the 10th is shown.
                Dim Limitee As New Calendar.CalendarItem(New Date(2025, 3, 8, 12, 0, 0), New Date(2025, 3, 8, 13, 0, 0), "Stage", Color.Blue) With {
                    .Periodicite = Calendar.CalendarItem.EnumPeriodicite.Personnaliser,
                    .Repetition = Calendar.CalendarItem.EnumRepetition.NombreFois, .RepetitionNombreFois = 3}
                Agenda.AjouterReservation(Hebdomadaire)
                Agenda.AjouterReservation(Mensuel)
                Agenda.AjouterReservation(Limitee)
                ' The weekly series began on Wednesday 5 March, so its only occurrence in the week
                ' of the 10th is Wednesday the 12th.
                Assert.Equal({New Date(2025, 3, 12, 10, 0, 0)}, Hebdomadaire.DateDebutCalcule)
                ' DateFinCalcule runs parallel to DateDebutCalcule: each end keeps the series'
                ' one-hour length.
                Assert.Equal({New Date(2025, 3, 12, 11, 0, 0)}, Hebdomadaire.DateFinCalcule)
                ' The earlier occurrences of the limited series fall before Monday the 10th, so
                ' the week shows only one.
                Assert.Equal({New Date(2025, 3, 10, 12, 0, 0)}, Limitee.DateDebutCalcule)
                ' Two short items that do not meet, then a long one over both: the long one takes
                ' the second of two slots.
                Agenda.AjouterReservation(New Date(2025, 3, 14, 9, 0, 0), New Date(2025, 3, 14, 9, 30, 0), "B", Color.Gray)
                Agenda.AjouterReservation(New Date(2025, 3, 14, 10, 0, 0), New Date(2025, 3, 14, 10, 30, 0), "C", Color.Gray)
                Agenda.AjouterReservation(New Date(2025, 3, 14, 9, 0, 0), New Date(2025, 3, 14, 11, 0, 0), "A", Color.Gray)
                ' Reads the private _DatesCollisions list by reflection. Its entries expose public
                ' fields that are read by name on the next line.
                Dim Collisions As Collections.IList = CType(GetType(Calendar).GetField("_DatesCollisions", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Agenda), Collections.IList)
                Dim Emplacement = Function(c As Object, Nom As String) CInt(c.GetType().GetField(Nom).GetValue(c))
                ' The layout uses two slots and not three because B (9:00–9:30) and C
                ' (10:00–10:30) never overlap, so they share one slot beside A.
                Assert.Equal({1, 2}, {Emplacement(Collisions(Collisions.Count - 1), "IndexAffichage"), Emplacement(Collisions(Collisions.Count - 1), "NombreItems")})

                Agenda.Affichage = Calendar.EnumAffichage.Jour
                ' DoEvents lets the day view finish its work before the switch to month, which is
                ' the order under test.
                Application.DoEvents()
                Agenda.Affichage = Calendar.EnumAffichage.Mois
                Application.DoEvents()
                ' 1 March 2025 is a Saturday, so the six-week month grid opens on Monday 24
                ' February and runs to 7 April.
                Assert.Equal(New Date(2025, 2, 24), Agenda.DateDebut)
                ' Of the monthly dates, only 15 March falls in the 24 February to 7 April range;
                ' 15 February and 15 April fall outside it.
                Assert.Equal({New Date(2025, 3, 15, 10, 0, 0)}, Mensuel.DateDebutCalcule)
                ' The weekly series begins on 5 March, so nothing appears before that date. The
                ' occurrence of 9 April would fall after the 7 April end.
                Assert.Equal({New Date(2025, 3, 5, 10, 0, 0), New Date(2025, 3, 12, 10, 0, 0), New Date(2025, 3, 19, 10, 0, 0), New Date(2025, 3, 26, 10, 0, 0), New Date(2025, 4, 2, 10, 0, 0)}, Hebdomadaire.DateDebutCalcule)

                ' The same month of another year is shown; a custom yearly series with no limit
                ' comes back each year, and one that never moves forward shows once.
                Agenda.DateAffichee = New Date(2026, 3, 12)
                ' 1 March 2026 is a Sunday, so the grid for March 2026 opens on Monday 23
                ' February.
                Assert.Equal(New Date(2026, 2, 23), Agenda.DateDebut)
                Dim Annuel As New Calendar.CalendarItem(New Date(2025, 3, 15, 9, 0, 0), New Date(2025, 3, 15, 10, 0, 0), "Bilan", Color.Gray) With {
                    .Periodicite = Calendar.CalendarItem.EnumPeriodicite.Personnaliser, .RepeterPeriodicite = Calendar.CalendarItem.EnumPeriodicite.TousLesAns}
                Dim Immobile As New Calendar.CalendarItem(New Date(2026, 3, 2, 9, 0, 0), New Date(2026, 3, 2, 10, 0, 0), "Fixe", Color.Gray) With {
                    .Periodicite = Calendar.CalendarItem.EnumPeriodicite.Personnaliser, .Repeter = 0}
                Agenda.AjouterReservation(Annuel)
                Agenda.AjouterReservation(Immobile)
                ' The custom yearly series from 15 March 2025 returns on 15 March 2026.
                Assert.Equal({New Date(2026, 3, 15, 9, 0, 0)}, Annuel.DateDebutCalcule)
                ' Repeter = 0 never moves forward, so the series shows once, on its own date.
                Assert.Equal({New Date(2026, 3, 2, 9, 0, 0)}, Immobile.DateDebutCalcule)
            Finally
                ' Restores the saved culture even when an assertion fails, so later tests on the
                ' shared thread are unaffected.
                Threading.Thread.CurrentThread.CurrentCulture = Culture
            End Try
        End Sub)
    End Sub

    ''' <summary>
    ''' Simulates a left click at the centre of a cell. It sets CurrentCell from a hit test, then
    ''' calls the protected OnMouseDown, because no real mouse input reaches the grid.
    ''' </summary>
    Private Shared Sub Cliquer(Grille As DataGridView, Cellule As Rectangle)
        Dim Centre As New Point(Cellule.X + Cellule.Width \ 2, Cellule.Y + Cellule.Height \ 2)
        ' The hit test at the centre gives the column and row whose cell becomes current before
        ' the mouse-down is handled.
        Grille.CurrentCell = Grille(Grille.HitTest(Centre.X, Centre.Y).ColumnIndex, Grille.HitTest(Centre.X, Centre.Y).RowIndex)
        Appeler(Grille, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, Centre.X, Centre.Y, 0))
        ' Repaints so the calendar's reaction to the click is drawn before the next assertion.
        Grille.Refresh()
    End Sub

End Class
