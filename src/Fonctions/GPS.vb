' Turns latitude and longitude text in several notations into signed decimal degrees, then
' provides shared functions for distance, bearing, midpoint, intermediate point, destination point
' and Mercator projection. It covers both great-circle and rhumb-line geometry. Every shared
' function takes and returns degrees and converts through the two private helpers. Distances are
' in metres on a sphere whose radius is the semi-major axis; only the ellipsoidal Mercator pair
' also uses the eccentricity. The class keeps no instance state, only read-only shared constants,
' and these are initialized in declaration order, so RATIO must come before ECCENT and COM.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Globalization
Imports System.Math

Namespace Fonctions
Public Class GPS

#Region " Constantes "
    ''' <summary>
    ''' Equatorial radius of the WGS 84 ellipsoid, in metres. Every spherical formula below uses it
    ''' as the sphere radius.
    ''' </summary>
    Public Shared ReadOnly RAYON_SEMI_MAJOR As Double = 6378137.0
    Private Shared ReadOnly RAYON_SEMI_MINOR As Double = 6356752.314245
    ''' <summary>
    ''' Polar-to-equatorial axis ratio. It depends on both radii above, so it must stay declared
    ''' after them.
    ''' </summary>
    Private Shared ReadOnly RATIO As Double = RAYON_SEMI_MINOR / RAYON_SEMI_MAJOR
    ''' <summary>
    ''' First eccentricity, about 0.0818, computed as e = √(1 − (b/a)²).
    ''' </summary>
    Private Shared ReadOnly ECCENT As Double = Sqrt(1.0 - (RATIO * RATIO))
    ''' <summary>
    ''' Half the eccentricity. Both ellipsoidal Mercator functions use it as the exponent of the (1
    ''' − e·sinφ)/(1 + e·sinφ) factor.
    ''' </summary>
    Private Shared ReadOnly COM As Double = 0.5 * ECCENT
    Private Shared ReadOnly PI_2 As Double = PI / 2.0
#End Region

#Region " Structures "

    ''' <summary>
    ''' A geographic position in decimal degrees, with south latitudes and west longitudes negative.
    ''' </summary>
    Public Structure CoordonneeLatLon
        Dim Latitude As Double
        Dim Longitude As Double

#Region " Constructeurs "
        Public Sub New(ByVal Latitude As Double, ByVal Longitude As Double)
            Me.Latitude = Latitude
            Me.Longitude = Longitude
        End Sub

        ''' <summary>
        ''' Parses each value separately with the same rules. A parse failure leaves that value at 0
        ''' instead of raising. A Nothing string fails at the Length check, and Throw rethrows that
        ''' exception with its stack intact.
        ''' </summary>
        Public Sub New(ByVal Latitude As String, ByVal Longitude As String)
            Try
                Me.Latitude = ConvertirEnDegresDecimal(Latitude)
                Me.Longitude = ConvertirEnDegresDecimal(Longitude)
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' The first comma separates latitude from longitude, so the latitude text must not contain
        ''' a comma. With no comma at all, both fields keep their default of 0.
        ''' </summary>
        Public Sub New(ByVal Chaine As String)
            Dim Pos As Integer

            Try
                Pos = Chaine.IndexOf(","c)

                If Pos <> -1 Then
                    Me.Latitude = ConvertirEnDegresDecimal(Chaine.Substring(0, Pos))
                    Me.Longitude = ConvertirEnDegresDecimal(Chaine.Substring(Pos + 1))
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub
#End Region

#Region " Fonction à la con "
        ''' <summary>
        ''' The sign comes either from a leading + or − or from an S or W anywhere in the text. The
        ''' magnitude comes from one, two or three numeric pieces, read as degrees, minutes and
        ''' seconds. Unparsable pieces count as 0.
        ''' </summary>
        Private Function ConvertirEnDegresDecimal(ByVal Coordonnees As String) As Double
            Dim Index As Integer
            Dim Debut As Integer
            Dim Elements() As String
            Dim Partie1 As Double
            Dim Partie2 As Double
            Dim Partie3 As Double
            Dim MoinsDevant As Boolean

            Index = 0
            Partie1 = 0.0
            Partie2 = 0.0
            Partie3 = 0.0
            MoinsDevant = False

            ' An empty string gives 0 before Chars(0) is read, which would otherwise throw.
            If Coordonnees.Length = 0 Then Return (0.0)

            ' Commas become decimal points. The degree, minute and second marks, spaces and
            ' hemisphere letters all act as separators, so "48°51'24\"N" gives three pieces: 48,
            ' 51 and 24.
            Elements = Coordonnees.Replace(","c, "."c).Split(New Char() {"°"c, "'"c, """"c, " "c, "N"c, "S"c, "E"c, "W"c}, StringSplitOptions.RemoveEmptyEntries)

            If (Coordonnees.Chars(0) = "+"c) OrElse (Coordonnees.Chars(0) = "-"c) Then
                Debut = 1
                ' A leading minus applies to the whole value, minutes and seconds included.
                MoinsDevant = (Coordonnees.Chars(0) = "-"c)
            Else
                Debut = 0
                ' With no sign character, the hemisphere letter decides the sign. N and E are
                ' positive.
                If Coordonnees.IndexOfAny(New Char() {"S"c, "W"c}) <> -1 Then MoinsDevant = True Else MoinsDevant = False
            End If

            ' Four or more pieces match no case, so all parts stay 0 and the result is 0.
            Select Case Elements.Length
                Case 1
                    'Reconnaissance format 1
                    Index = Elements(0).IndexOf("."c)

                    ' Up to three integer digits before the point, plus the sign if there is one,
                    ' is read as plain decimal degrees. So is text with no point, where Index is
                    ' −1.
                    If Index <= (3 + Debut) Then
                        Double.TryParse(Elements(0), NumberStyles.Float, CultureInfo.InvariantCulture, Partie1)
                    Else
                        ' Packed degrees-minutes, as in "4851.40": the point is at index 4, so
                        ' "48" becomes the degrees and "51.40" the minutes. That gives 48 +
                        ' 51.40/60 = 48.8567. A leading sign stays on the degree part, and Abs
                        ' below removes it.
                        Double.TryParse(Elements(0).Substring(0, Index - 2), NumberStyles.Integer, CultureInfo.InvariantCulture, Partie1)
                        Double.TryParse(Elements(0).Substring(Index - 2), NumberStyles.Float, CultureInfo.InvariantCulture, Partie2)
                    End If
                ' Two pieces are degrees and decimal minutes, for example "48 51.4".
                Case 2
                    'Reconnaissance format 2
                    Double.TryParse(Elements(0), NumberStyles.Float, CultureInfo.InvariantCulture, Partie1)
                    Double.TryParse(Elements(1), NumberStyles.Float, CultureInfo.InvariantCulture, Partie2)
                ' Three pieces are degrees, minutes and seconds.
                Case 3
                    Double.TryParse(Elements(0), NumberStyles.Float, CultureInfo.InvariantCulture, Partie1)
                    Double.TryParse(Elements(1), NumberStyles.Float, CultureInfo.InvariantCulture, Partie2)
                    Double.TryParse(Elements(2), NumberStyles.Float, CultureInfo.InvariantCulture, Partie3)
            End Select

            ' 48, 51, 24 gives 48 + 0.85 + 0.00667 = 48.8567; the sign is applied below.
            Partie1 = Abs(Partie1) + (Partie2 / 60.0) + (Partie3 / 3600.0)

            If MoinsDevant Then
                Partie1 = -Partie1
            End If

            Return (Partie1)
        End Function
#End Region

#Region " Fonctions Membres "
        ''' <summary>
        ''' Uses the invariant culture, so the decimal separator is always a point and the comma
        ''' separates the two values. This matches the separator the one-string constructor splits
        ''' on.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return (Latitude.ToString(CultureInfo.InvariantCulture) & "," & Longitude.ToString(CultureInfo.InvariantCulture))
        End Function

        ''' <summary>
        ''' The same numeric format string is applied to both values, for example "F6" for six
        ''' decimals each.
        ''' </summary>
        Public Overloads Function ToString(ByVal Format As String) As String
            Return (Latitude.ToString(Format, CultureInfo.InvariantCulture) & "," & Longitude.ToString(Format, CultureInfo.InvariantCulture))
        End Function
#End Region

    End Structure

    ''' <summary>
    ''' A projected position in metres, as produced and read by the Mercator functions below.
    ''' </summary>
    Public Structure CoordonneeXY
        Dim X As Double
        Dim Y As Double

#Region " Constructeurs "
        Public Sub New(ByVal X As Double, ByVal Y As Double)
            Me.X = X
            Me.Y = Y
        End Sub
#End Region

#Region " Fonctions Membres "
        Public Overrides Function ToString() As String
            Return (X.ToString(CultureInfo.InvariantCulture) & "," & Y.ToString(CultureInfo.InvariantCulture))
        End Function
#End Region

    End Structure

#End Region

#Region " Fonctions Statiques"
#Region " Distance "
    ' Haversine - Rayon moyen --> Valeur moyenne
    Public Shared Function DistanceHaversine(ByVal Coordonnee1 As CoordonneeLatLon, ByVal Coordonnee2 As CoordonneeLatLon) As Double
        ' Haversine great-circle distance, which stays accurate for very short distances. From (0,
        ' 0) to (0, 1), a = sin²(0.5°) ≈ 7.6e−5 and the central angle is 0.017453 rad, giving
        ' about 111319 m.
        Dim dLat1 As Double
        Dim dLat2 As Double
        Dim dLat As Double
        Dim a As Double

        dLat1 = ConvertirEnRadian(Coordonnee1.Latitude)
        dLat2 = ConvertirEnRadian(Coordonnee2.Latitude)
        ' dLat holds half the latitude difference and dLon half the longitude difference. Both
        ' values are in radians.
        dLat = ConvertirEnRadian(Coordonnee2.Latitude - Coordonnee1.Latitude) / 2.0
        Dim dLon As Double = ConvertirEnRadian(Coordonnee2.Longitude - Coordonnee1.Longitude) / 2.0

        a = (Sin(dLat) * Sin(dLat)) + (Cos(dLat1) * Cos(dLat2) * Sin(dLon) * Sin(dLon))

        ' Atan2 of √a and √(1 − a) gives half the central angle. Multiplying by 2 and the radius
        ' turns it into an arc length in metres.
        Return (RAYON_SEMI_MAJOR * 2.0 * Atan2(Sqrt(a), Sqrt(1.0 - a)))
    End Function

    ' Loi des cosinus sphériques Rayon Moyen --> Valeur Minimum
    Public Shared Function DistanceLoiCosinus(ByVal Coordonnee1 As CoordonneeLatLon, ByVal Coordonnee2 As CoordonneeLatLon) As Double
        ' Spherical law of cosines: the central angle is the arccosine of sinφ1·sinφ2 +
        ' cosφ1·cosφ2·cosΔλ, times the radius.
        Dim dLat1 As Double
        Dim dLat2 As Double
        Dim dLon As Double

        dLat1 = ConvertirEnRadian(Coordonnee1.Latitude)
        dLat2 = ConvertirEnRadian(Coordonnee2.Latitude)
        dLon = ConvertirEnRadian(Coordonnee2.Longitude - Coordonnee1.Longitude)

        ' Rounding can take the cosine just past 1 for two equal points; it is kept within [-1, 1].
        Return (RAYON_SEMI_MAJOR * Acos(Max(-1.0, Min(1.0, Sin(dLat1) * Sin(dLat2) + Cos(dLat1) * Cos(dLat2) * Cos(dLon)))))
    End Function

    ' Pythagore Rayon Moyen --> Longues distances
    Public Shared Function DistancePythagore(ByVal Coordonnee1 As CoordonneeLatLon, ByVal Coordonnee2 As CoordonneeLatLon) As Double
        Dim dLat1 As Double
        Dim dLon1 As Double
        Dim dLat2 As Double
        Dim dLon2 As Double
        Dim x As Double
        Dim y As Double

        dLat1 = ConvertirEnRadian(Coordonnee1.Latitude)
        dLon1 = ConvertirEnRadian(Coordonnee1.Longitude)
        dLat2 = ConvertirEnRadian(Coordonnee2.Latitude)
        dLon2 = ConvertirEnRadian(Coordonnee2.Longitude)

        ' Equirectangular approximation: the longitude gap is scaled by the cosine of the mean
        ' latitude, then combined with the latitude gap by Pythagoras.
        x = (dLon2 - dLon1) * Cos((dLat1 + dLat2) / 2)
        y = dLat2 - dLat1

        Return (Sqrt(x ^ 2 + y ^ 2) * RAYON_SEMI_MAJOR)
    End Function

    ' Distance loxodromique Rayon Moyen --> Cas intermediaires
    Public Shared Function DistanceLoxodromique(ByVal Coordonnee1 As CoordonneeLatLon, ByVal Coordonnee2 As CoordonneeLatLon) As Double
        Dim DeltaGamma As Double
        Dim Lat1 As Double
        Dim Lat2 As Double
        Dim DeltaLat As Double
        Dim DeltaLon As Double

        Lat1 = ConvertirEnRadian(Coordonnee1.Latitude)
        Lat2 = ConvertirEnRadian(Coordonnee2.Latitude)
        DeltaLat = ConvertirEnRadian(Coordonnee2.Latitude - Coordonnee1.Latitude)
        DeltaLon = ConvertirEnRadian(Coordonnee2.Longitude - Coordonnee1.Longitude)

        ' Si on passe par la zone critique --> +/ PI
        If Abs(DeltaLon) > PI Then
            ' Takes the shorter way across the ±180° meridian. From 170° to −170°, Δλ = −340°
            ' becomes 2π − 340° = 20°.
            If DeltaLon > 0 Then DeltaLon = -(2.0 * PI - DeltaLon) Else DeltaLon = (2.0 * PI + DeltaLon)
        End If

        ' Calcul de DeltaPhi
        Dim Phi As Double = Log(Tan(Lat2 / 2.0 + PI / 4.0) / Tan(Lat1 / 2.0 + PI / 4.0))

        ' Phi is the difference in Mercator latitude. On a nearly east-west course it approaches
        ' 0, and dividing by it becomes unstable. In that case the ratio is replaced by its limit,
        ' the cosine of the start latitude.
        If Abs(Phi) > (10.0 * Exp(-12)) Then
            ' Proche des zones critique
            DeltaGamma = DeltaLat / Phi
        Else
            ' Pythagore, etc
            DeltaGamma = Cos(Lat1)
        End If

        ' Calcul de la distance
        Return (RAYON_SEMI_MAJOR * Sqrt(DeltaLat * DeltaLat + DeltaGamma * DeltaGamma * DeltaLon * DeltaLon))
    End Function
#End Region

#Region " Point de milieu "
    ' Point de Milieu (Vincenty inverse)
    Public Shared Function PointMilieu(ByVal Coordonnee1 As CoordonneeLatLon, ByVal Coordonnee2 As CoordonneeLatLon) As CoordonneeLatLon
        Dim dLon As Double
        Dim bx As Double
        Dim by As Double
        Dim Lat_Moyen As Double
        Dim Long_Moyen As Double
        Dim dLat1 As Double
        Dim dLon1 As Double
        Dim dLat2 As Double
        Dim dLon2 As Double

        'Conversion des degrés en radians
        dLat1 = ConvertirEnRadian(Coordonnee1.Latitude)
        dLon1 = ConvertirEnRadian(Coordonnee1.Longitude)
        dLat2 = ConvertirEnRadian(Coordonnee2.Latitude)
        dLon2 = ConvertirEnRadian(Coordonnee2.Longitude)
        dLon = ConvertirEnRadian(Coordonnee2.Longitude - Coordonnee1.Longitude)

        ' bx and by are the components of the second point's direction, rotated into the first
        ' point's meridian.
        bx = Cos(dLat2) * Cos(dLon)
        by = Cos(dLat2) * Sin(dLon)
        ' Mean latitude of the great-circle midpoint, from summing the two positions as vectors.
        Lat_Moyen = Atan2(Sin(dLat1) + Sin(dLat2), Sqrt(((Cos(dLat1) + bx) * (Cos(dLat1) + bx)) + (by * by)))
        Long_Moyen = dLon1 + Atan2(by, Cos(dLat1) + bx)

        ' Adding 540, taking Mod 360 and subtracting 180 wraps the longitude into [−180, 180). For
        ' example, 190 gives 730 Mod 360 = 10, then −170.
        Return (New CoordonneeLatLon(ConvertirEnDegres(Lat_Moyen), (ConvertirEnDegres(Long_Moyen) + 540.0) Mod 360.0 - 180.0))
    End Function

    ' Point Intermediaire (Vincenty inverse)
    Public Shared Function PointIntermediaire(ByVal Coordonnee1 As CoordonneeLatLon, ByVal Coordonnee2 As CoordonneeLatLon, ByVal Fraction As Double) As CoordonneeLatLon
        Dim dLat1 As Double
        Dim dLon1 As Double
        Dim dLat2 As Double
        Dim dLon2 As Double
        Dim Lat As Double
        Dim Lon As Double
        Dim DistanceAngulaire As Double
        Dim SinDistanceAngulaire As Double
        Dim A As Double
        Dim B As Double
        Dim x As Double
        Dim y As Double
        Dim z As Double

        'Conversion des degrés en radians
        dLat1 = ConvertirEnRadian(Coordonnee1.Latitude)
        dLon1 = ConvertirEnRadian(Coordonnee1.Longitude)
        dLat2 = ConvertirEnRadian(Coordonnee2.Latitude)
        dLon2 = ConvertirEnRadian(Coordonnee2.Longitude)

        Dim SinLat1 As Double = Sin(dLat1)
        Dim CosLat1 As Double = Cos(dLat1)

        Dim SinLon1 As Double = Sin(dLon1)
        Dim CosLon1 As Double = Cos(dLon1)

        Dim SinLat2 As Double = Sin(dLat2)
        Dim CosLat2 As Double = Cos(dLat2)

        Dim SinLon2 As Double = Sin(dLon2)
        Dim CosLon2 As Double = Cos(dLon2)

        ' Angular distance in radians. It must not be 0 or π, because identical or antipodal
        ' points make SinDistanceAngulaire zero and A and B divide by it.
        DistanceAngulaire = DistanceHaversine(Coordonnee1, Coordonnee2) / RAYON_SEMI_MAJOR
        SinDistanceAngulaire = Sin(DistanceAngulaire)

        ' Spherical interpolation weights. Fraction 0 gives A = 1 and B = 0, which is the first
        ' point; Fraction 1 gives the second point; 0.5 gives the midpoint.
        A = Sin((1.0 - Fraction) * DistanceAngulaire) / SinDistanceAngulaire
        B = Sin(Fraction * DistanceAngulaire) / SinDistanceAngulaire

        ' Both points are turned into unit vectors, summed with the weights A and B, and turned
        ' back into latitude and longitude by the two Atan2 calls below.
        x = A * CosLat1 * CosLon1 + B * CosLat2 * CosLon2
        y = A * CosLat1 * SinLon1 + B * CosLat2 * SinLon2
        z = A * SinLat1 + B * SinLat2

        Lat = Atan2(z, Sqrt(x * x + y * y))
        Lon = Atan2(y, x)

        Return (New CoordonneeLatLon(ConvertirEnDegres(Lat), (ConvertirEnDegres(Lon) + 540.0) Mod 360.0 - 180.0))
    End Function

    ' Point d'intermédiaire Loxodromique
    Public Shared Function PointMilieuLoxodromique(ByVal Coordonnee1 As CoordonneeLatLon, ByVal Coordonnee2 As CoordonneeLatLon) As CoordonneeLatLon
        Dim dLat1 As Double
        Dim dLon1 As Double
        Dim dLat2 As Double
        Dim dLon2 As Double
        Dim dLon As Double
        Dim Lat_Moyen As Double
        Dim Long_Moyen As Double
        Dim Tan1 As Double
        Dim Tan2 As Double
        Dim TanMoyen As Double

        'Conversion des degrés en radians
        dLat1 = ConvertirEnRadian(Coordonnee1.Latitude)
        dLon1 = ConvertirEnRadian(Coordonnee1.Longitude)
        dLat2 = ConvertirEnRadian(Coordonnee2.Latitude)
        dLon2 = ConvertirEnRadian(Coordonnee2.Longitude)
        dLon = ConvertirEnRadian(Coordonnee2.Longitude - Coordonnee1.Longitude)

        ' Shifts the first longitude by a full turn so that dLon spans the shorter way across the
        ' ±180° meridian. The final wrap brings the result back into range.
        If Abs(dLon) > PI Then
            dLon1 = dLon1 + Sign(dLon) * 2.0 * PI
            dLon = dLon2 - dLon1
        End If
        Lat_Moyen = (dLat1 + dLat2) / 2

        Tan1 = Tan(PI / 4.0 + dLat1 / 2.0)
        Tan2 = Tan(PI / 4.0 + dLat2 / 2.0)
        TanMoyen = Tan(PI / 4.0 + Lat_Moyen / 2.0)
        ' Equal Mercator latitudes make Log(Tan2 / Tan1) zero, so the plain mean longitude is used
        ' instead.
        If Tan2 = Tan1 Then
            Long_Moyen = dLon1 + dLon / 2.0
        Else
            ' Interpolates longitude linearly in Mercator latitude. On a rhumb line, longitude
            ' changes in proportion to ln tan(π/4 + φ/2), evaluated here at the mean latitude.
            Long_Moyen = (dLon * Log(TanMoyen) + dLon1 * Log(Tan2) - dLon2 * Log(Tan1)) / Log(Tan2 / Tan1)
        End If

        Return (New CoordonneeLatLon(ConvertirEnDegres(Lat_Moyen), (ConvertirEnDegres(Long_Moyen) + 540.0) Mod 360.0 - 180.0))
    End Function
#End Region

#Region " Point de destination "
    ' Calcul d'un point de destination (Vincenty)
    Public Shared Function PointDestination(ByVal Coordonnee1 As CoordonneeLatLon, ByVal Distance As Double, ByVal Angle As Double) As CoordonneeLatLon
        Dim dLat1 As Double
        Dim dLon1 As Double
        Dim Lat As Double
        Dim Lon As Double
        Dim DeltaSigma As Double
        Dim sinDeltaSigma As Double
        Dim cosDeltaSigma As Double
        Dim sinLat As Double
        Dim cosLat As Double

        dLat1 = ConvertirEnRadian(Coordonnee1.Latitude)
        dLon1 = ConvertirEnRadian(Coordonnee1.Longitude)
        ' Distance in metres over the radius gives the angular distance in radians. Angle is a
        ' bearing in degrees, clockwise from north.
        DeltaSigma = Distance / RAYON_SEMI_MAJOR
        sinDeltaSigma = Sin(DeltaSigma)
        cosDeltaSigma = Cos(DeltaSigma)
        sinLat = Sin(dLat1)
        cosLat = Cos(dLat1)

        Dim Azimut As Double = ConvertirEnRadian(Angle)

        ' Great-circle destination formula: the new latitude comes from the start latitude, the
        ' angular distance and the bearing.
        Lat = Asin(sinLat * cosDeltaSigma + cosLat * sinDeltaSigma * Cos(Azimut))
        Lon = dLon1 + Atan2(Sin(Azimut) * sinDeltaSigma * cosLat, cosDeltaSigma - sinLat * Sin(Lat))

        ' The longitude is returned without wrapping, so it can fall outside [−180, 180].
        Return (New CoordonneeLatLon(ConvertirEnDegres(Lat), ConvertirEnDegres(Lon)))
    End Function

    ' Calcul d'un point de destination (Loxodromique)
    Public Shared Function PointDestinationLoxodromique(ByVal Coordonnee1 As CoordonneeLatLon, ByVal Distance As Double, ByVal Angle As Double) As CoordonneeLatLon
        Dim dLat1 As Double
        Dim dLon1 As Double
        Dim Lat As Double
        Dim Lon As Double
        Dim DeltaPsi As Double
        Dim DeltaLon As Double
        Dim DeltaSigma As Double
        Dim Azimut As Double
        Dim DeltaPhi As Double
        Dim DeltaGamma As Double

        dLat1 = ConvertirEnRadian(Coordonnee1.Latitude)
        dLon1 = ConvertirEnRadian(Coordonnee1.Longitude)
        DeltaSigma = Distance / RAYON_SEMI_MAJOR
        Azimut = ConvertirEnRadian(Angle)

        ' On a rhumb line, the latitude change is the angular distance times the cosine of the
        ' bearing.
        DeltaPhi = DeltaSigma * Cos(Azimut)
        Lat = dLat1 + DeltaPhi

        ' A latitude past a pole is reflected back. Pi/2 + 0.1 rad becomes π/2 − 0.1.
        If Abs(Lat) > PI / 2 Then
            ' Va passer par un pôle
            If Lat > 0 Then Lat = PI - Lat Else Lat = -PI - Lat
        End If

        DeltaPsi = Log(Tan(Lat / 2.0 + PI / 4.0) / Tan(dLat1 / 2.0 + PI / 4.0))

        ' On a nearly east-west course the Mercator latitude difference vanishes, so the cosine of
        ' the start latitude stands in for the ratio.
        If Abs(DeltaPsi) > 10.0 ^ -11 Then
            DeltaGamma = DeltaPhi / DeltaPsi
        Else
            DeltaGamma = Cos(dLat1)
        End If

        ' The longitude change is the east component of the angular distance divided by the ratio.
        ' Like PointDestination, this longitude is not wrapped.
        DeltaLon = DeltaSigma * Sin(Azimut) / DeltaGamma
        Lon = dLon1 + DeltaLon

        Return (New CoordonneeLatLon(ConvertirEnDegres(Lat), ConvertirEnDegres(Lon)))
    End Function
#End Region

#Region " Angle "
    Public Shared Function Angle(ByVal Coordonnee1 As CoordonneeLatLon, ByVal Coordonnee2 As CoordonneeLatLon) As Double
        Dim dLon As Double
        Dim y As Double
        Dim x As Double
        Dim dLat1 As Double
        Dim dLat2 As Double

        'Conversion des degrés en radians
        dLat1 = ConvertirEnRadian(Coordonnee1.Latitude)
        dLat2 = ConvertirEnRadian(Coordonnee2.Latitude)
        dLon = ConvertirEnRadian(Coordonnee2.Longitude - Coordonnee1.Longitude)
        y = Sin(dLon) * Cos(dLat2)
        ' y and x are the east and north components of the initial great-circle direction.
        x = Cos(dLat1) * Sin(dLat2) - Sin(dLat1) * Cos(dLat2) * Cos(dLon)

        ' Atan2 returns −180..180. Adding 360 and taking Mod 360 gives a bearing in [0, 360): −90
        ' becomes 270. From (0, 0) to (0, 1) the result is 90.
        Return ((ConvertirEnDegres(Atan2(y, x)) + 360.0) Mod 360.0)
    End Function

    Public Shared Function AngleLoxodromique(ByVal Coordonnee1 As CoordonneeLatLon, ByVal Coordonnee2 As CoordonneeLatLon) As Double
        Dim dLat1 As Double
        Dim dLat2 As Double
        Dim PhiIntermediaire As Double

        dLat1 = ConvertirEnRadian(Coordonnee1.Latitude)
        dLat2 = ConvertirEnRadian(Coordonnee2.Latitude)
        Dim dLon As Double = ConvertirEnRadian(Coordonnee2.Longitude - Coordonnee1.Longitude)

        ' Same shorter-way fold across the ±180° meridian as in DistanceLoxodromique.
        If Abs(dLon) > PI Then
            If dLon > 0 Then
                dLon = -(2.0 * PI - dLon)
            Else
                dLon = (2.0 * PI + dLon)
            End If
        End If

        PhiIntermediaire = Log(Tan((dLat2 / 2.0) + (PI / 4.0)) / Tan((dLat1 / 2.0) + (PI / 4.0)))

        ' The constant rhumb-line bearing is the angle of the vector (Δλ, Δψ) in the Mercator
        ' plane, normalized to [0, 360).
        Return ((ConvertirEnDegres(Atan2(dLon, PhiIntermediaire)) + 360.0) Mod 360.0)
    End Function
#End Region

#Region " Projection "
    ' Projection Sphérique Mercator
    Public Shared Function CoordonneesSphereMercator(ByVal Coordonnee As CoordonneeXY) As CoordonneeLatLon
        Dim Lat As Double
        Dim Lon As Double

        ' The latitude comes from the inverse Gudermannian of Y / radius.
        Lat = ConvertirEnDegres((2.0 * Atan(Exp(Coordonnee.Y / RAYON_SEMI_MAJOR))) - PI_2)
        Lon = ConvertirEnDegres(Coordonnee.X / RAYON_SEMI_MAJOR)

        Return (New CoordonneeLatLon(Lat, Lon))
    End Function

    Public Shared Function CoordonneesSphereMercator(ByVal Coordonnee As CoordonneeLatLon) As CoordonneeXY
        Dim x As Double
        Dim y As Double

        ' Spherical Mercator forward projection: x = R·λ and y = R·ln tan(π/4 + φ/2). Longitude
        ' 180 gives x ≈ 20037508 m, and the equator gives y = 0. At ±90° latitude y is unbounded.
        x = ConvertirEnRadian(Coordonnee.Longitude) * RAYON_SEMI_MAJOR
        y = Log(Tan(PI / 4 + ConvertirEnRadian(Coordonnee.Latitude) / 2)) * RAYON_SEMI_MAJOR

        Return (New CoordonneeXY(x, y))
    End Function

    ' Projection Elliptique Mercator
    Public Shared Function CoordonneesEllipseMercator(ByVal Coordonnee As CoordonneeXY) As CoordonneeLatLon
        Dim Lat As Double
        Dim Lon As Double
        Dim i As Integer
        Dim dPhi As Double
        Dim Con As Double
        Dim PhiAncien As Double
        Dim PhiActuel As Double

        i = 0
        dPhi = 1.0
        ' Starts from the spherical inverse. The loop below then corrects the latitude for the
        ' ellipsoid's eccentricity.
        PhiAncien = Exp(-Coordonnee.Y / RAYON_SEMI_MAJOR)
        PhiActuel = PI_2 - 2.0 * Atan(PhiAncien)

        ' Stops once a correction is under 1e−9 rad or after 15 passes, whichever comes first.
        While Abs(dPhi) > 0.000000001 AndAlso i < 15
            Con = ECCENT * Sin(PhiActuel)
            ' Fixed-point step: φ = π/2 − 2·atan(t·((1 − e·sinφ)/(1 + e·sinφ))^(e/2)), where t =
            ' exp(−y/R). dPhi holds the change from the previous estimate.
            dPhi = PI_2 - 2.0 * Atan(PhiAncien * ((1.0 - Con) / (1.0 + Con)) ^ COM) - PhiActuel
            PhiActuel += dPhi
            i += 1
        End While

        Lat = ConvertirEnDegres(PhiActuel)
        ' Converting X to degrees and then dividing by the radius equals converting X / R to
        ' degrees.
        Lon = ConvertirEnDegres(Coordonnee.X) / RAYON_SEMI_MAJOR

        Return (New CoordonneeLatLon(Lat, Lon))
    End Function

    Public Shared Function CoordonneesEllipseMercator(ByVal Coordonnee As CoordonneeLatLon) As CoordonneeXY
        Dim x As Double
        Dim y As Double
        Dim Phi As Double
        Dim Con As Double
        Dim dblTs As Double

        x = RAYON_SEMI_MAJOR * ConvertirEnRadian(Coordonnee.Longitude)

        ' The latitude is clamped to ±89.5° because y grows without bound toward the poles.
        Phi = ConvertirEnRadian(Min(89.5, Max(Coordonnee.Latitude, -89.5)))
        Con = ECCENT * Sin(Phi)
        ' At latitude 0, Con is 0 and the tangent is tan(π/4) = 1, so dblTs = 1 and y = 0.
        dblTs = Tan(0.5 * (PI_2 - Phi)) / ((1.0 - Con) / (1.0 + Con)) ^ COM

        y = -RAYON_SEMI_MAJOR * Log(dblTs)

        Return (New CoordonneeXY(x, y))
    End Function
#End Region

#End Region

#Region " Fonctions privées "
    ''' <summary>
    ''' Degrees to radians. ConvertirEnDegres below is its inverse.
    ''' </summary>
    Private Shared Function ConvertirEnRadian(ByVal Valeur As Double) As Double
        Return (Valeur * PI / 180.0)
    End Function

    Private Shared Function ConvertirEnDegres(ByVal Valeur As Double) As Double
        Return (Valeur * 180.0 / PI)
    End Function
#End Region

End Class
End Namespace
