' Checks the screen helpers and the GPS calculations against fixed expectations. The screen test
' places a manually positioned form past the edges of the primary screen's working area, checks
' where each helper puts it back, then compares the maximal form size with the system's
' maximised-window size. The GPS tests take one known pair of points and check distances, bearings
' and intermediate points against published figures scaled to the code's radius, then run the
' Mercator projections forward and back.
Imports Syvivex.Fonctions
Imports Coordonnee = Syvivex.Fonctions.GPS.CoordonneeLatLon

Public Class EcranTests

    <Fact>
    Public Sub FormsAreBroughtInsideTheWorkingArea()
        FilUI.Executer(Sub()
            Dim Ecran As Screen = Screen.PrimaryScreen
            Dim Zone As Rectangle = Ecran.WorkingArea
            Using Fenetre As New Form With {.StartPosition = FormStartPosition.Manual}
                ' The form starts 40 px left of and 30 px above the working area; FormVisible only
                ' moves it here, so the 200 by 150 size is kept.
                Fenetre.Bounds = New Rectangle(Zone.X - 40, Zone.Y - 30, 200, 150)
                Fonctions.Ecran.FormVisible(Ecran, Fenetre)
                Assert.Equal(New Rectangle(Zone.X, Zone.Y, 200, 150), Fenetre.Bounds)

                ' Past the right edge the width is cut to fit; centring then places it.
                Fenetre.Bounds = New Rectangle(Zone.Right - 150, Zone.Y + 10, 300, 150)
                Fonctions.Ecran.FormVisible(Ecran, Fenetre, True)
                ' At 150 px before the right edge only 150 of the 300 px fit, so the width becomes
                ' 150; centring then uses the working area's width and height, e.g. a 1920 by 1040
                ' area gives (885, 445).
                Assert.Equal(New Rectangle((Zone.Width - 150) \ 2, (Zone.Height - 150) \ 2, 150, 150), Fenetre.Bounds)

                Fenetre.Bounds = New Rectangle(Zone.Right - 50, Zone.Bottom - 20, 200, 150)
                Fonctions.Ecran.FormInterieurEcran(Ecran, Fenetre)
                ' FormInterieurEcran keeps the size and slides the form back so its right and
                ' bottom edges meet those of the working area.
                Assert.Equal(New Rectangle(Zone.Right - 200, Zone.Bottom - 150, 200, 150), Fenetre.Bounds)
            End Using

            Dim Maximale As Rectangle = Fonctions.Ecran.ObtenirTailleMaximaleForm({0})
            Dim Surplus As Size = Size.Subtract(SystemInformation.PrimaryMonitorMaximizedWindowSize, SystemInformation.WorkingArea.Size)
            ' Width gains half the border surplus on each side, halved first so an odd surplus
            ' loses a pixel, while height gains only one half; a 16 by 16 surplus adds 16 to width
            ' and 8 to height.
            Assert.Equal(Zone.Width + 2 * (Surplus.Width \ 2), Maximale.Width)
            Assert.Equal(Zone.Height + Surplus.Height \ 2, Maximale.Height)
            ' An index equal to the screen count is one past the last screen and gives an empty
            ' rectangle instead of an exception.
            Assert.Equal(Rectangle.Empty, Fonctions.Ecran.ObtenirTailleMaximaleForm({Screen.AllScreens.Length}))
        End Sub)
    End Sub

End Class

Public Class GPSTests

    ' The standard example pair (50°03'59"N 5°42'53"W to 58°38'38"N 3°04'12"W): published
    ' figures for a 6371 km sphere, scaled to the semi-major axis the code uses.
    Private Shared ReadOnly Depart As New Coordonnee(50.0664, -5.7147)
    Private Shared ReadOnly Arrivee As New Coordonnee(58.6439, -3.07)
    ''' <summary>
    ''' Converts the figures published for a 6371 km sphere to the radius the code uses, so the
    ''' bounds follow that radius.
    ''' </summary>
    Private Shared ReadOnly Echelle As Double = GPS.RAYON_SEMI_MAJOR / 6371000.0

    ''' <summary>
    ''' Compares latitude and longitude separately within a tolerance in degrees, 0.001 by default.
    ''' </summary>
    Private Shared Sub Proche(Attendu As Coordonnee, Obtenu As Coordonnee, Optional Ecart As Double = 0.001)
        Assert.InRange(Obtenu.Latitude, Attendu.Latitude - Ecart, Attendu.Latitude + Ecart)
        Assert.InRange(Obtenu.Longitude, Attendu.Longitude - Ecart, Attendu.Longitude + Ecart)
    End Sub

    <Fact>
    Public Sub DistancesBearingsAndPoints()
        Assert.InRange(GPS.DistanceHaversine(Depart, Arrivee), 968800 * Echelle, 968950 * Echelle)
        Assert.InRange(GPS.DistanceLoiCosinus(Depart, Arrivee), 968800 * Echelle, 968950 * Echelle)
        ' The rhumb distance is checked in metres without the scale factor, to within one metre.
        Assert.InRange(GPS.DistanceLoxodromique(Depart, Arrivee), 969995 - 1, 969995 + 1)
        ' The flat Pythagoras approximation gets a wider band, about 0.4% either side of the
        ' great-circle figure.
        Assert.InRange(GPS.DistancePythagore(Depart, Arrivee), 965000 * Echelle, 972000 * Echelle)
        Assert.Equal(0.0, GPS.DistanceLoiCosinus(New Coordonnee(0.08, 1), New Coordonnee(0.08, 1)))
        ' A leading minus covers the minutes and seconds.
        Proche(New Coordonnee(-48.8567, -2.5), New Coordonnee("-48°51'24""", "-2°30'"), 0.0001)
        ' Degrees and decimal minutes packed together: 4807.038 is 48° 07.038', so 48 + 7.038/60 =
        ' 48.1173, and the sign applies to the whole value.
        Proche(New Coordonnee(-48.1173, 0), New Coordonnee("-4807.038", "0"), 0.0001)

        Assert.InRange(GPS.Angle(Depart, Arrivee), 9.1197, 9.1199)
        Assert.InRange(GPS.AngleLoxodromique(Depart, Arrivee), 10.1405, 10.1407)
        ' Going from longitude 10 to 5 along the equator heads due west, 270°, to six decimals.
        Assert.Equal(270.0, GPS.Angle(New Coordonnee(0, 10), New Coordonnee(0, 5)), 6)

        Proche(New Coordonnee(54.3622, -4.5306), GPS.PointMilieu(Depart, Arrivee))
        Proche(GPS.PointMilieu(Depart, Arrivee), GPS.PointIntermediaire(Depart, Arrivee, 0.5), 0.000001)
        Proche(Depart, GPS.PointIntermediaire(Depart, Arrivee, 0), 0.000001)
        ' The rhumb midpoint keeps the average latitude, 20, but its longitude, 29.6797, differs
        ' from the plain average 30 because the line is straight on a Mercator chart.
        Proche(New Coordonnee(20, 29.6797), GPS.PointMilieuLoxodromique(New Coordonnee(10, 20), New Coordonnee(30, 40)))
        ' Across the 180th meridian, both ways, and along one parallel.
        Proche(New Coordonnee(20, 179.68), GPS.PointMilieuLoxodromique(New Coordonnee(10, 170), New Coordonnee(30, -170)))
        Proche(New Coordonnee(20, 179.68), GPS.PointMilieuLoxodromique(New Coordonnee(30, -170), New Coordonnee(10, 170)))
        Proche(New Coordonnee(20, 20), GPS.PointMilieuLoxodromique(New Coordonnee(20, 10), New Coordonnee(20, 30)))

        ' Travelling the great-circle distance on the initial bearing from the start must land on
        ' the arrival point within 0.00001°.
        Proche(Arrivee, GPS.PointDestination(Depart, GPS.DistanceHaversine(Depart, Arrivee), GPS.Angle(Depart, Arrivee)), 0.00001)
        Proche(Arrivee, GPS.PointDestinationLoxodromique(Depart, GPS.DistanceLoxodromique(Depart, Arrivee), GPS.AngleLoxodromique(Depart, Arrivee)), 0.00001)
    End Sub

    <Fact>
    Public Sub MercatorProjections()
        Dim Sphere As GPS.CoordonneeXY = GPS.CoordonneesSphereMercator(New Coordonnee(45, 180))
        ' X is R times the longitude in radians: π × 6378137 ≈ 20037508.34 at 180°.
        Assert.Equal(20037508.34, Sphere.X, 2)
        ' Y is R × ln(tan(45° + φ/2)); at 45° that is 6378137 × 0.881374 ≈ 5621521.49.
        Assert.Equal(5621521.49, Sphere.Y, 2)
        Proche(New Coordonnee(45, 180), GPS.CoordonneesSphereMercator(Sphere), 0.0000001)

        Dim Ellipse As GPS.CoordonneeXY = GPS.CoordonneesEllipseMercator(New Coordonnee(45, 90))
        ' The ellipsoidal Y at 45° is below the spherical one, 5591295.92 against 5621521.49,
        ' since Y does not depend on longitude.
        Assert.Equal(5591295.92, Ellipse.Y, 2)
        Proche(New Coordonnee(45, 90), GPS.CoordonneesEllipseMercator(Ellipse), 0.0000001)
        ' Latitude is capped, so the pole projects to the same finite Y as 89.5° instead of to
        ' infinity.
        Assert.Equal(GPS.CoordonneesEllipseMercator(New Coordonnee(89.5, 0)).Y, GPS.CoordonneesEllipseMercator(New Coordonnee(90, 0)).Y)
    End Sub

End Class
