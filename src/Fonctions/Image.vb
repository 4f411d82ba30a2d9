Option Strict On

Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Xml.Serialization

Namespace Fonctions
''' <summary>
''' The Bitmap is excluded from XML. BitmapBase64 carries it as PNG instead, with Taille and
''' Resolution as plain fields.
''' </summary>
<Serializable()>
Public Class Image

  Private _Bitmap As Bitmap

  ''' <summary>
  ''' Image représentant la vignette du site.
  ''' </summary>
  <XmlIgnore()>
  Public Property Bitmap As Bitmap
    Get
      Return _Bitmap
    End Get
    Set(ByVal Value As Bitmap)
      ' Every assignment refreshes Taille and Resolution. Assigning Nothing also clears Chemin.
      _Bitmap = Value
      MemoriserInfoBitmap()
    End Set
  End Property

  ''' <summary>
  ''' Coordonnees de la vignette ou de l'image lorsqu'elle est appliquée à une grille.
  ''' </summary>
  Public Coordonnees As PointF

  ''' <summary>
  ''' Taille de la vignette originelle.
  ''' </summary>
  Public Taille As Size

  ''' <summary>
  ''' Résolution de la vignette originelle.
  ''' </summary>
  Public Resolution As Integer

  ''' <summary>
  ''' Mode de redimentionnement de la vignette.
  ''' </summary>
  Public ModeImage As Integer

  ''' <summary>
  ''' Chemin de l'image utilisé pour la recharger une fois désérialisée par la base.
  ''' </summary>
  Public Chemin As String

  ''' <summary>
  ''' Constructeur par défaut.
  ''' </summary>
  Public Sub New()
    ' The Bitmap assignment clears Chemin, so Chemin must be set after it.
    Bitmap = Nothing
    Chemin = ""
    ModeImage = 4
    Coordonnees = PointF.Empty
  End Sub

  ''' <summary>
  ''' Constructeur par défaut avec lecture de l'image.
  ''' </summary>
  Public Sub New(ByVal Fichier As String)
    Me.New()
    Bitmap = Lire(Fichier)
    ' Chemin is kept only when the file was read, so an unreadable path is not stored.
    If Bitmap IsNot Nothing Then Chemin = Fichier
  End Sub

  ''' <summary>
  ''' Libère les données de l'image.
  ''' </summary>
  Public Sub LibererRessource()
    If Bitmap IsNot Nothing Then
      Bitmap.Dispose()
      Bitmap = Nothing
    End If
  End Sub


#Region "Propriétés avant d'être sauvegardée et par la base"

  Private Sub MemoriserInfoBitmap()
    If Bitmap IsNot Nothing Then
      Me.Taille = Bitmap.Size
      Me.Resolution = CInt(Bitmap.HorizontalResolution)
    Else
      Me.Taille = Size.Empty
      ' 96 DPI is used when there is no image.
      Me.Resolution = 96
      Me.Chemin = ""
    End If
  End Sub

  ''' <summary>
  ''' Image au format bitmap avant la soumission du site à la base de données.
  ''' </summary>
  Public Property BitmapBase64 As String
    Get
      Try
        ' A missing Bitmap makes the conversion throw, which returns Nothing instead of a string.
        Return Convert.ToBase64String(ConvertirByte(Bitmap, ImageFormat.Png))
      Catch Ex As Exception
        Return Nothing
      End Try
    End Get
    Set(ByVal Value As String)
      Dim BitmapTemp As Bitmap = Nothing

      Try
        ' Invalid Base64 or undecodable bytes leave Bitmap set to Nothing. An empty string gives
        ' an empty array and also Nothing.
        BitmapTemp = ConvertirBitmap(Convert.FromBase64String(Value))
        If BitmapTemp IsNot Nothing Then
          ' The copy is detached from BitmapTemp, so BitmapTemp can be disposed in Finally.
          Bitmap = New Bitmap(BitmapTemp)
        Else
          Bitmap = Nothing
        End If
      Catch Ex As Exception
        Bitmap = Nothing
      Finally
        ' Libère le clone durant la sauvegarde de la base.
        If BitmapTemp IsNot Nothing Then
          BitmapTemp.Dispose()
        End If
      End Try
    End Set
  End Property

#End Region


#Region "Clonage et ressource"

  ''' <summary>
  ''' Duplique l'objet en contenu et en structure, puis retourne le résultat. 
  ''' </summary>
  Public Function Clone() As Image
    Clone = DirectCast(MemberwiseClone(), Image)
    ' The copy needs its own bitmap: MemberwiseClone alone would share it, and disposing one
    ' object would break the other. Requires a non-null Bitmap. Assigning through the property
    ' also refreshes Taille and Resolution.
    Clone.Bitmap = DirectCast(Bitmap.Clone, Bitmap)
  End Function

#End Region


  ''' <summary>
  ''' Any unknown extension, or no extension, falls back to PNG.
  ''' </summary>
  Private Function ObtenirFormatImage(ByVal Fichier As String) As ImageFormat
    Select Case IO.Path.GetExtension(Fichier).ToLowerInvariant()
      Case ".jpg", ".jpeg"
        Return ImageFormat.Jpeg
      Case ".bmp"
        Return ImageFormat.Bmp
      Case ".gif"
        Return ImageFormat.Gif
      Case Else
        Return ImageFormat.Png
    End Select
  End Function

  ''' <summary>
  ''' A missing image gives Nothing, not an empty array.
  ''' </summary>
  Public Shared Function ConvertirByte(ByVal Image As Bitmap, ByVal FormatImage As ImageFormat) As Byte()
    If Image IsNot Nothing Then
      Using ImageMemoire As New MemoryStream
        Image.Save(ImageMemoire, FormatImage)
        Return ImageMemoire.ToArray()
      End Using
    Else
      Return Nothing
    End If
  End Function

  Public Shared Function ConvertirBitmap(ByVal Octets As Byte()) As Bitmap
    Dim BitmapTemp As Bitmap
    Dim BitmapClone As Bitmap = Nothing

    Try
      ' An empty array returns Nothing. A null array throws inside Try and also returns Nothing.
      If Octets.Length <> 0 Then
        Using ImageMemoire As New MemoryStream(Octets)
          BitmapTemp = New Bitmap(ImageMemoire)
          ' GDI+ needs the source stream for the whole life of a bitmap loaded from it. Copying
          ' into a new Bitmap removes that dependency, so the MemoryStream can be disposed.
          BitmapClone = New Bitmap(BitmapTemp)
          ' The copy takes the resolution of the image read, not the screen's.
          BitmapClone.SetResolution(BitmapTemp.HorizontalResolution, BitmapTemp.VerticalResolution)
          BitmapTemp.Dispose()
        End Using
      End If
    Catch Ex As Exception
    End Try

    Return BitmapClone
  End Function

  Public Shared Function ConvertirBitmapClone(ByVal Octets() As Byte, Optional ByVal RectangleImage As Rectangle = Nothing) As Bitmap
    Dim BitmapTemp As Bitmap = Nothing
    Dim Image As Bitmap = Nothing

    Try
      If Octets.Length <> 0 Then
        Using ImageMemoire As New MemoryStream(Octets)
          ' Charge le bitmap temporaire depuis le stream.
          BitmapTemp = New Bitmap(ImageMemoire)

          ' Clone la zone visible de l'image.
          If (RectangleImage = Nothing) OrElse (RectangleImage.Width = 0) OrElse (RectangleImage.Height = 0) Then
            RectangleImage = New Rectangle(0, 0, BitmapTemp.Width, BitmapTemp.Height)
          End If
          ' A rectangle outside the image makes Clone throw, and the function then returns
          ' Nothing.
          Image = BitmapTemp.Clone(RectangleImage, BitmapTemp.PixelFormat)

          ' Libère le clone durant la sauvegarde de la base.
          BitmapTemp.Dispose()
        End Using
      End If
    Catch Ex As Exception

    Finally
      If BitmapTemp IsNot Nothing Then BitmapTemp.Dispose()
    End Try

    Return Image
  End Function

  Public Shared Sub Ecrire(ByVal Fichier As String, ByVal Image As Bitmap, ByVal FormatImage As ImageFormat)
    ' A missing image writes nothing. The format is given explicitly and is not inferred from the
    ' extension.
    If Image IsNot Nothing Then Image.Save(Fichier, FormatImage)
  End Sub

  Public Shared Function Lire(ByVal Fichier As String) As Bitmap
    Dim ImageTemp As Bitmap = Nothing
    Dim Image As Bitmap = Nothing

    Try
      If File.Exists(Fichier) Then
        ' A Bitmap loaded from a file keeps the file locked. The copy below lets the file be
        ' released when ImageTemp is disposed.
        ImageTemp = New Bitmap(Fichier) ' Utiliser Image.FromFile(Me.Image) provoque un deadlock.
        Image = New Bitmap(ImageTemp)
        ' The copy takes the resolution of the file, not the screen's.
        Image.SetResolution(ImageTemp.HorizontalResolution, ImageTemp.VerticalResolution)
      End If
    Catch Ex As Exception
      ' Read errors are traced and give Nothing. A missing file gives Nothing without a trace.
      TraceApp.Ecrire(Ex)
    Finally
      If ImageTemp IsNot Nothing Then
        ImageTemp.Dispose()
      End If
    End Try
    Return Image
  End Function


#Region "Methodes"

  ''' <summary>
  ''' Retourne à partir de la résolution, une taille en pixel de l'image.
  ''' La taille d'impression sera convertie au centimètre dans le cas où l'unité du module Impression serait en mode Centimètre.
  ''' </summary>
  ''' <param name="Resolution">Résolution en DPI de l'image.</param>
  ''' <param name="TailleImpression">Taille d'impression de l'image.</param>
  ''' <param name="UniteCm">Indique si la taille d'impression est en centimètre.</param>
  ''' <returns>Taille de l'image en pixel.</returns>
  Public Shared Function ObtenirTaillePixel(ByVal Resolution As Integer, ByVal TailleImpression As SizeF, ByVal UniteCm As Boolean) As Size
    ' For example, 300 DPI and 10 x 15 cm give 3.937 x 5.906 inches, that is 1181 x 1772 pixels.
    Dim Diviseur As Single

    ' Converti la taille d'impression en centimètre.
    If UniteCm = True Then
      Diviseur = 2.54F ' 1 pouce = 2.54F cm
    Else
      Diviseur = 1.0F
    End If

    Return New Size(CInt(Resolution * (TailleImpression.Width / Diviseur)),
                    CInt(Resolution * (TailleImpression.Height / Diviseur)))
  End Function

  ''' <summary>
  ''' Retourne à partir de la résolution, une taille d'impression de l'image.
  ''' La résultante sera convertie au centimètre dans le cas où l'unité du module Impression serait en mode Centimètre.
  ''' </summary>
  ''' <param name="Resolution">Résolution en DPI de l'image.</param>
  ''' <param name="TaillePixel">Taille de l'image en pixel.</param>
  ''' <param name="UniteCm">Indique si la taille d'impression doit-être en centimètre.</param>
  Public Shared Function ObtenirTailleImpression(ByVal Resolution As Integer, ByVal TaillePixel As Size, ByVal UniteCm As Boolean) As SizeF
    Dim Diviseur As Single

    ' Converti la taille d'impression en centimètre.
    If UniteCm = True Then
      Diviseur = 2.54F ' 1 pouce = 2.54F cm
    Else
      Diviseur = 1.0F
    End If

    ' For example, 1181 pixels at 300 DPI give 3.937 inches, that is 10.0 cm.
    Return New SizeF(CSng(TaillePixel.Width / Resolution * Diviseur),
                     CSng(TaillePixel.Height / Resolution * Diviseur))
  End Function

  Public Shared Function ObtenirResolution(ByVal TaillePixel As Size, ByVal TailleImpression As SizeF, ByVal UniteCm As Boolean) As Integer
    Dim Diviseur As Single

    ' Converti la taille d'impression en centimètre.
    If UniteCm = True Then
      Diviseur = 2.54F ' 1 pouce = 2.54F cm
    Else
      Diviseur = 1.0F
    End If

    ' Uses the width only, so the same resolution is assumed on both axes. For example, 1181
    ' pixels over 10 cm give 300 DPI.
    Return CInt(TaillePixel.Width / (TailleImpression.Width / Diviseur))
  End Function

  ''' <summary>
  ''' Retourne une image redimentionnée avec ou sans respect de ses proportions.
  ''' </summary>
  ''' <param name="Bitmap">Image à redimensionner.</param>
  ''' <param name="Dimension">Largeur et hauteur de l'image.</param>
  ''' <param name="ConserverProportions">Conserver les proportions de l'image.</param>
  ''' <param name="Interpolation">Type d'interpolation.</param>
  ''' <returns>Image redimensionnée.</returns>
  Public Shared Function Redimensionner(ByVal Bitmap As Bitmap,
                                       ByVal Dimension As Size,
                                       Optional ByVal ConserverProportions As Boolean = True,
                                       Optional ByVal Interpolation As Drawing2D.InterpolationMode = Drawing2D.InterpolationMode.Default) As Bitmap
    Dim Graphique As Graphics
    Dim BitmapRedimensionne As Bitmap
    Dim FacteurEchelleW As Single
    Dim FacteurEchelleH As Single

    ' Keeps the proportions and only shrinks, never enlarges. The larger factor decides. For
    ' example, 1600 x 900 into 800 x 800 gives factors 2 and 1.125, so the result is 800 x 450.
    ' Without proportions the image is stretched exactly to Dimension.
    If ConserverProportions = True Then
      ' Calcule les facteurs d'échelle.
      FacteurEchelleW = CSng(Bitmap.Width / Dimension.Width)
      FacteurEchelleH = CSng(Bitmap.Height / Dimension.Height)

      If (FacteurEchelleW > 1.0F) OrElse (FacteurEchelleH > 1.0F) Then
        ' Réévalue la taille avec l'échelle la plus grande.
        If FacteurEchelleW >= FacteurEchelleH Then
          Dimension.Width = CInt(Bitmap.Width / FacteurEchelleW)
          Dimension.Height = CInt(Bitmap.Height / FacteurEchelleW)
        Else
          Dimension.Width = CInt(Bitmap.Width / FacteurEchelleH)
          Dimension.Height = CInt(Bitmap.Height / FacteurEchelleH)
        End If
      Else
        ' Conserver les proportions et la taille.
        Dimension = Bitmap.Size
      End If
    End If

    ' Créer un bitmap vierge avec la bonne échelle au même format de pixel. An indexed format, such
    ' as a GIF's, cannot be drawn on, so its copy is made in 32 bits.
    If (Bitmap.PixelFormat And PixelFormat.Indexed) = PixelFormat.Indexed Then
      BitmapRedimensionne = New Bitmap(Dimension.Width, Dimension.Height, PixelFormat.Format32bppArgb)
    Else
      BitmapRedimensionne = New Bitmap(Dimension.Width, Dimension.Height, Bitmap.PixelFormat)
    End If

    ' Attribue la couleur de transparence si le bitmap originel est sur 32 bits.
    If System.Drawing.Image.GetPixelFormatSize(Bitmap.PixelFormat) = 32 Then
      ' Only 32-bit formats carry alpha, so transparency is applied only to them.
      BitmapRedimensionne.MakeTransparent()
    End If

    ' Crée le graphique.
    Graphique = Graphics.FromImage(BitmapRedimensionne)

    ' Défini l'interpolation 
    Graphique.InterpolationMode = Interpolation

    ' Dessine l'image redimensionnée avec Gdi+
    Graphique.DrawImage(Bitmap, 0, 0, BitmapRedimensionne.Width, BitmapRedimensionne.Height)
    Graphique.Dispose()

    Return BitmapRedimensionne
  End Function

  ''' <summary>
  ''' Indique si la couleur est suffisament sombre pour supporter un fond ou un texte de couleur blanche afin que l'image reste visible.
  ''' </summary>
  ''' <param name="Couleur">Couleur à tester.</param>
  ''' <returns>Si la couleur est suffisament sombre pour un contraste blanc.</returns>
  Public Shared Function CouleurContrasteEstBlanche(ByVal Couleur As Color) As Boolean
    ' The weights add up to 1.0, so the luminance stays within 0 to 255. For example, pure red
    ' gives 76.5 and mid grey (128,128,128) gives 128; both return True.
    If (Couleur.R * 0.3 + Couleur.G * 0.59 + Couleur.B * 0.11) <= 128 Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Convertit une image en niveau de gris.
  ''' </summary>
  ''' <param name="Image">Image à convertir.</param>
  ''' <returns>Image convertie en niveau de gris.</returns>
  Public Shared Function ConvertirNiveauGris(ByVal Image As System.Drawing.Image) As Bitmap
    ' The new Bitmap is 32-bit ARGB, whatever the source format, so the alpha channel is kept.
    Dim Bitmap As New Bitmap(Image.Width, Image.Height)
    Dim g As Graphics = Graphics.FromImage(Bitmap)
    ' Each column repeats the same weights, so R, G and B all receive the same luminance. For
    ' example, (200,100,50) gives 124.5 on all three channels. Alpha passes through unchanged.
    Dim Matrice As New ColorMatrix(New Single()() {
      New Single() {0.3F, 0.3F, 0.3F, 0, 0},
      New Single() {0.59F, 0.59F, 0.59F, 0, 0},
      New Single() {0.11F, 0.11F, 0.11F, 0, 0},
      New Single() {0, 0, 0, 1, 0},
      New Single() {0, 0, 0, 0, 1}
    })
    Dim Attribute As New ImageAttributes()

    Attribute.SetColorMatrix(Matrice)
    ' The source rectangle is given in pixels, so the source DPI does not rescale the drawing.
    g.DrawImage(Image, New Rectangle(0, 0, Image.Width, Image.Height), 0, 0, Image.Width, Image.Height, GraphicsUnit.Pixel, Attribute)
    Attribute.Dispose()
    g.Dispose()

    Return Bitmap
  End Function

#End Region

End Class
End Namespace
