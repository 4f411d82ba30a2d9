' Checks the image helpers and the language helpers against known inputs. The image test draws one
' 40×20 bitmap filled with (200,100,50), with a 10×10 blue square at the top left, and writes it
' to a PNG. It reads the file back and passes that copy through byte conversion, cropping, a
' Base64 round trip, resizing and grey conversion, so each later step depends on the read
' succeeding. The print-size checks use plain numbers instead. The font test checks the size
' search, and the language test checks culture lists, flag names and resource fallback.
Imports System.Drawing.Imaging
Imports System.Globalization
Imports Syvivex.Fonctions

Public Class ImageTests

    Private Shared Function Mire() As Bitmap
        Dim Bmp As New Bitmap(40, 20, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(Bmp)
            g.Clear(Color.FromArgb(200, 100, 50))
            g.FillRectangle(Brushes.Blue, 0, 0, 10, 10)
        End Using
        Return Bmp
    End Function

    <Fact>
    Public Sub ReadWriteConvertResizeGreyAndSizes()
        Dim Fichier As String = Path.Combine(DossierTemporaire(), "mire.png")
        Fonctions.Image.Ecrire(Fichier, Mire(), ImageFormat.Png)
        Dim Lue As Bitmap = Fonctions.Image.Lire(Fichier)
        Assert.Equal(New Size(40, 20), Lue.Size)
        ' Pixel (2,2) lies inside the blue square, while (30,15), used further down, reads the
        ' background colour.
        Assert.Equal(Color.Blue.ToArgb, Lue.GetPixel(2, 2).ToArgb)
        ' The copy keeps the resolution read from the file.
        Using Original As New Bitmap(Fichier)
            Assert.Equal(Original.HorizontalResolution, Lue.HorizontalResolution)
        End Using
        File.Delete(Fichier)
        ' Once the file is gone, Lire returns Nothing rather than throwing.
        Assert.Null(Fonctions.Image.Lire(Fichier))

        Dim Octets As Byte() = Fonctions.Image.ConvertirByte(Lue, ImageFormat.Png)
        Assert.Equal(Color.FromArgb(200, 100, 50).ToArgb, Fonctions.Image.ConvertirBitmap(Octets).GetPixel(30, 15).ToArgb)
        ' The 10×10 crop at the origin is exactly the blue square, so its far corner (9,9) is
        ' still blue.
        Dim Morceau As Bitmap = Fonctions.Image.ConvertirBitmapClone(Octets, New Rectangle(0, 0, 10, 10))
        Assert.Equal(New Size(10, 10), Morceau.Size)
        Assert.Equal(Color.Blue.ToArgb, Morceau.GetPixel(9, 9).ToArgb)
        ' An empty byte array gives Nothing, not an exception.
        Assert.Null(Fonctions.Image.ConvertirBitmap(New Byte() {}))

        Dim Vignette As New Fonctions.Image With {.Bitmap = Lue}
        ' Copie is built only from the Base64 text of Vignette, so a matching Taille shows that
        ' the encoding round-trips the bitmap's size.
        Dim Copie As New Fonctions.Image With {.BitmapBase64 = Vignette.BitmapBase64}
        Assert.Equal(New Size(40, 20), Copie.Taille)

        ' The ratio is kept by default: 40×20 into 20×20 scales by min(20/40, 20/20) = 0.5, giving
        ' 20×10. Into 100×100 it stays 40×20, so it is not enlarged, while passing False returns
        ' exactly the requested 100×100.
        Assert.Equal(New Size(20, 10), Fonctions.Image.Redimensionner(Lue, New Size(20, 20)).Size)
        Assert.Equal(New Size(40, 20), Fonctions.Image.Redimensionner(Lue, New Size(100, 100)).Size)
        Assert.Equal(New Size(100, 100), Fonctions.Image.Redimensionner(Lue, New Size(100, 100), False).Size)
        ' An indexed image, as a GIF is, is resized too.
        Assert.Equal(New Size(20, 10), Fonctions.Image.Redimensionner(New Bitmap(40, 20, PixelFormat.Format8bppIndexed), New Size(20, 20)).Size)

        Dim Gris As Color = Fonctions.Image.ConvertirNiveauGris(Lue).GetPixel(30, 15)
        ' The range 123–126 leaves room for weighting and rounding: with weights 0.299, 0.587 and
        ' 0.114, the background 200,100,50 gives 59.8 + 58.7 + 5.7 ≈ 124.
        Assert.InRange(CInt(Gris.R), 123, 126)
        Assert.Equal(Gris.R, Gris.G)
        Assert.Equal(Gris.G, Gris.B)

        Assert.True(Fonctions.Image.CouleurContrasteEstBlanche(Color.Navy))
        Assert.False(Fonctions.Image.CouleurContrasteEstBlanche(Color.LightYellow))

        ' With True the size is in centimetres: 10 / 2.54 × 300 = 1181.1 → 1181 and 15 / 2.54 ×
        ' 300 = 1771.65 → 1772, so values round to nearest. With False it is inches: 3 × 100 =
        ' 300.
        Assert.Equal(New Size(1181, 1772), Fonctions.Image.ObtenirTaillePixel(300, New SizeF(10, 15), True))
        Assert.Equal(New Size(300, 600), Fonctions.Image.ObtenirTaillePixel(100, New SizeF(3, 6), False))
        ' The reverse: 1000 px / 254 dpi = 3.937 in = 10 cm, checked to 3 decimals.
        ' ObtenirResolution goes back from 1181 px over 10 cm, 1181 / 3.937 ≈ 300.
        Assert.Equal(10.0F, Fonctions.Image.ObtenirTailleImpression(254, New Size(1000, 500), True).Width, 3)
        Assert.Equal(300, Fonctions.Image.ObtenirResolution(New Size(1181, 1772), New SizeF(10, 15), True))
    End Sub

    <Fact>
    Public Sub BestFontSizeFitsTheBox()
        Using Bmp As New Bitmap(10, 10), g As Graphics = Graphics.FromImage(Bmp)
            Dim Police As New Font(FontFamily.GenericSansSerif, 72)
            Dim Boite As New SizeF(200, 40)
            ' A Font's size cannot change, so the smaller size found comes back by replacing
            ' Police itself, which the asserts read after the call.
            Dim Taille As SizeF = PoliceCaracteres.CalculerMeilleurPoliceCaracteres(g, "Syvivex au mieux", Boite, Police)
            Assert.True(Police.Size < 72)
            Assert.True(Taille.Width <= Boite.Width AndAlso Taille.Height <= Boite.Height)
            Assert.Equal(g.MeasureString("Syvivex au mieux", Police), Taille)
            ' One step above the result, the size divided by 0.9, must no longer fit, so the
            ' result is the largest size on that 0.9 scale that fits the box.
            Using PlusGrande As New Font(Police.FontFamily, Police.Size / 0.9F)
                Dim Mesure As SizeF = g.MeasureString("Syvivex au mieux", PlusGrande)
                Assert.True(Mesure.Width > Boite.Width OrElse Mesure.Height > Boite.Height)
            End Using
        End Using
    End Sub

End Class

Public Class LangueTests

    <Fact>
    Public Sub CulturesNamesFlagsAndTexts()
        Dim Langues As String() = Langue.ObtenirLangues()
        Assert.Contains("en", Langues)
        Assert.Contains("fr", Langues)
        ' Culture codes come back sorted by the current culture's string order.
        Assert.Equal(Langues.OrderBy(Function(l) l, StringComparer.CurrentCulture), Langues)
        ' Names run parallel to the codes, index for index, and are native names such as Français.
        Dim Noms As String() = Langue.ObtenirNomLangues()
        Assert.Equal(Langues.Length, Noms.Length)
        Assert.Equal("Français", Noms(Array.IndexOf(Langues, "fr")))
        ' The flag file name replaces the hyphen with an underscore, between the Langue_ prefix
        ' and the 16x16 suffix.
        Assert.Equal("Langue_fr_CA16x16", Langue.ObtenirNomFichierDrapeau("fr-CA"))

        Dim Textes As New Fonctions.Resources(GetType(LangueTests).Assembly)
        ' Lookups fall back: fr-CA finds the fr text, and de, which has no text of its own, gets
        ' the neutral Hello. A key that exists only in the neutral set gives its English text
        ' under fr, and an unknown key gives an empty string, not Nothing.
        Assert.Equal("Bonjour", Textes.ObtenirTexte("Bonjour", New CultureInfo("fr-CA")))
        Assert.Equal("Hello", Textes.ObtenirTexte("Bonjour", New CultureInfo("de")))
        Assert.Equal("English only", Textes.ObtenirTexte("Anglais", New CultureInfo("fr")))
        Assert.Equal("", Textes.ObtenirTexte("Absent", New CultureInfo("fr")))
    End Sub

End Class
