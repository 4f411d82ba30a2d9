Namespace Fonctions
Public Class FtpInfoFichier

#Region " Déclarations de Variables "
    Private _NomFichier As String
    Private _Repertoire As String
    Private _FichierComplet As String
    Private _Taille As Long
#End Region

#Region " Déclarations de Propriétés "
    Public ReadOnly Property NomFichier() As String
        Get
            Return (_NomFichier)
        End Get
    End Property
    Public ReadOnly Property Repertoire() As String
        Get
            Return (_Repertoire)
        End Get
    End Property
    Public ReadOnly Property FichierComplet() As String
        Get
            Return (_FichierComplet)
        End Get
    End Property
    Public ReadOnly Property Taille() As Long
        Get
            Return (_Taille)
        End Get
    End Property
#End Region

#Region " Constructeur "
    ''' <summary>
    ''' Unix-style long listings have over eight fields: size is field 4, the name the fields from
    ''' 8 on. Otherwise the whole line is the name. Names keep single spaces between their words.
    ''' Taille stays 0 when missing or not a number.
    ''' </summary>
    Public Sub New(ByVal RepertoireDistant As String, ByVal ReponseServeur As String)
        Dim ListeElements() As String

        ListeElements = ReponseServeur.Split(New String() {" ", ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)

        If ListeElements.Length > 8 Then
            Long.TryParse(ListeElements(4), _Taille)
            _NomFichier = String.Join(" ", ListeElements, 8, ListeElements.Length - 8)
        Else
            _NomFichier = String.Join(" ", ListeElements)
        End If

        ' Adds the slash only when missing, so "/pub" and "/pub/" both give "/pub/a.txt".
        If Not (RepertoireDistant.EndsWith("/")) Then
            _Repertoire = RepertoireDistant & "/"
        Else
            _Repertoire = RepertoireDistant
        End If

        _FichierComplet = _Repertoire & _NomFichier
    End Sub
#End Region

End Class
End Namespace
