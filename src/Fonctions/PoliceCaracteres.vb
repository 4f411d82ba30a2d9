Imports System.Drawing
Imports System.Xml.Serialization

Imports Syvivex.Fonctions

Namespace Fonctions
''' <summary>
''' Classe réprésentant les propriétés d'une police de caractères pour un texte composé de une ou plusieurs lignes.
''' </summary>
<Serializable()>
Public Class PoliceCaracteres
  ''' <summary>
  ''' Colors are serialized through the ARGB integer properties, because XmlSerializer cannot write
  ''' Color directly.
  ''' </summary>
  Public Nom As String = "Microsoft Sans Serif"
  Public Taille As Single = 10
  Public Style As FontStyle = FontStyle.Regular
  Private _CouleurPremierPlan As Color = Color.Black
  Private _CouleurArrierePlan As Color = Color.Transparent

  ''' <summary>
  ''' Constructeur par défaut.
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Constructeur par défaut avec initialisation.
  ''' </summary>
  Public Sub New(ByVal Nom As String,
                 ByVal Taille As Single,
                 ByVal Style As System.Drawing.FontStyle,
                 ByVal CouleurPremierPlan As Color,
                 ByVal CouleurArrierePlan As Color)
    Me.Nom = Nom
    Me.Taille = Taille
    Me.Style = Style
    _CouleurPremierPlan = CouleurPremierPlan
    _CouleurArrierePlan = CouleurArrierePlan
  End Sub

  ''' <summary>
  ''' Constructeur par défaut avec copie d'une autre police de caractère.
  ''' </summary>
  Public Sub New(ByVal PoliceCaracteres As PoliceCaracteres, ByVal Taille As Single)
    Nom = PoliceCaracteres.Nom
    Me.Taille = Taille
    Style = PoliceCaracteres.Style
    _CouleurPremierPlan = PoliceCaracteres.CouleurPremierPlan
    _CouleurArrierePlan = PoliceCaracteres.CouleurArrierePlan
  End Sub


#Region "Proprietes"

  ''' <summary>
  ''' Couleur au premier plan pour le remplissage du texte.
  ''' </summary>
  <XmlIgnore()>
  Public Property CouleurPremierPlan As Color
    Get
      Return _CouleurPremierPlan
    End Get
    Set(value As Color)
      _CouleurPremierPlan = value
    End Set
  End Property

  ''' <summary>
  ''' Couleur au premier plan du texte en Argb, uniquement utilisé lors de la sauvegarde de la configuration.
  ''' </summary>
  <XmlElement("CouleurPremierPlan")>
  Public Property CouleurPremierPlanArgb As Integer
    Get
      Return _CouleurPremierPlan.ToArgb()
    End Get
    Set(value As Integer)
      _CouleurPremierPlan = Color.FromArgb(value)
    End Set
  End Property

  <XmlIgnore()>
  Public Property CouleurArrierePlan As Color
    Get
      Return _CouleurArrierePlan
    End Get
    Set(value As Color)
      _CouleurArrierePlan = value
    End Set
  End Property

  <XmlElement("CouleurArrierePlan")>
  Public Property CouleurArrierePlanArgb As Integer
    Get
      Return _CouleurArrierePlan.ToArgb()
    End Get
    Set(value As Integer)
      _CouleurArrierePlan = Color.FromArgb(value)
    End Set
  End Property

#End Region


  ''' <summary>
  ''' A shallow copy is enough because every field is a value type or an immutable string.
  ''' </summary>
  Public Function Clone() As PoliceCaracteres
    Return DirectCast(MemberwiseClone(), PoliceCaracteres)
  End Function

  ''' <summary>
  ''' Calcule la meilleure taille de police de caractères par rapport à la page avant d'exécuter le traitement.
  ''' Pendant l'aperçu j'avais 0.43994 et 0.4379 et à l'impression 0.441208 0.43964.
  ''' </summary>
  Public Shared Function CalculerMeilleurPoliceCaracteres(ByVal g As Graphics, ByVal Texte As String, ByVal TailleMax As SizeF, ByRef PoliceCaractere As Font) As SizeF
    Dim TailleTexteEnPixel As SizeF
    Dim PoliceTemp As Font

    ' Copie la police de caractère pour ne pas endommager celle passée en paramètre si au final elle est trop grosse.
    PoliceTemp = DirectCast(PoliceCaractere.Clone(), Font)
    Dim TaillePolice As Single = PoliceCaractere.Size

    ' Calcule la taille du texte en pixel en prenant comme base le nombre de caractères par ligne de la police de caractères.
    Do
      TailleTexteEnPixel = g.MeasureString(Texte, PoliceTemp)

      ' Vérifie si la police est trop grosse.
      If (TailleTexteEnPixel.Height > TailleMax.Height) OrElse (TailleTexteEnPixel.Width > TailleMax.Width) Then
        PoliceTemp.Dispose()

        ' Diminue la taille de la police d'une étape.
        TaillePolice = CSng(TaillePolice * 0.9)
        ' Keeps the family, style and unit of the original font and changes only the size.
        PoliceTemp = New Font(PoliceCaractere.FontFamily, TaillePolice, PoliceCaractere.Style, PoliceCaractere.Unit)
      End If
    Loop While (TailleTexteEnPixel.Height > TailleMax.Height) OrElse (TailleTexteEnPixel.Width > TailleMax.Width)

    ' Attention : La police ne doit pas être disposée ici si à la base elle provient du bordereau.
    PoliceCaractere.Dispose()


    PoliceCaractere = PoliceTemp
    Return TailleTexteEnPixel
  End Function
End Class
End Namespace
