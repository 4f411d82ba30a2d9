Namespace Fonctions
Public Class Chaine
    ''' <summary>
    ''' Obtenir la valeur d'un champ désigné par son nom entre les caractères 'CaractereDebut' et 'CaractereFin'
    ''' </summary>
    ''' <param name="Texte">Texte dans lequel chercher</param>
    ''' <param name="IndexDebut">Position dans le texte à partir de laquelle commencer la recherche</param>
    ''' <param name="Champ">Nom du champ dont il faut extraire la valeur</param>
    ''' <param name="CaractereDebut">Caractère qui détermine le début de la valeur</param>
    ''' <param name="CaractereFin">Caractère qui détermine la fin de la valeur</param>
    Public Shared Function ObtenirValeurChamp(ByVal Texte As String, ByVal IndexDebut As Int32, ByVal Champ As String, ByVal CaractereDebut As String, ByVal CaractereFin As String) As String
        ' Every miss returns "" rather than Nothing, the same as an empty value between the
        ' markers.
        Dim PositionDebut As Int32, PositionFin As Int32, Valeur As String = ""

        ' An empty Texte or an IndexDebut outside it returns "". A Nothing Texte throws here.
        If IndexDebut >= 0 AndAlso IndexDebut <= Texte.Length - 1 Then
            'Positionnement au début
            PositionDebut = Texte.IndexOf(Champ, IndexDebut)
            ' Only the first Champ at or after IndexDebut counts, and other text may lie between
            ' it and CaractereDebut.
            If PositionDebut <> -1 Then
                'Déplacement après
                PositionDebut += Champ.Length
                'Décalage sur le caractère de début
                PositionDebut = Texte.IndexOf(CaractereDebut, PositionDebut)
                If PositionDebut <> -1 Then
                    'On se positionne après le caractère de début
                    PositionDebut += CaractereDebut.Length

                    'Fin
                    PositionFin = Texte.IndexOf(CaractereFin, PositionDebut)
                    ' Example: Texte "Nom=[Paul]", Champ "Nom" and markers "[" and "]" give
                    ' "Paul". Markers may be several characters long.
                    If PositionFin <> -1 Then
                        'Lecture de la valeur
                        Valeur = Texte.Substring(PositionDebut, PositionFin - PositionDebut)
                    End If
                End If
            End If
        End If

        'Retour
        Return Valeur
    End Function
End Class
End Namespace
