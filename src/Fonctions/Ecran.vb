Namespace Fonctions

''' <summary>
''' Fonction de gestion des écrans
''' </summary>
Public Class Ecran

    ''' <summary>
    ''' Corrige la position d'une form visible sur un écran
    ''' </summary>
    ''' <param name="Ecran"></param>
    ''' <param name="frm"></param>
    ''' <param name="Centrer"></param>
    ''' <remarks></remarks>
    Public Shared Sub FormVisible(ByVal Ecran As System.Windows.Forms.Screen, ByVal frm As System.Windows.Forms.Form, Optional ByVal Centrer As Boolean = False)

        ' Rectangle is a structure, so the clamping below works on a copy of frm.Bounds, applied at the end.
        Dim BoundsOriginal As Rectangle = frm.Bounds

        'Si la forme est partiellement en dehors de l'écran
        If BoundsOriginal.X < Ecran.WorkingArea.X Then BoundsOriginal.X = Ecran.WorkingArea.X
        If BoundsOriginal.Y < Ecran.WorkingArea.Y Then BoundsOriginal.Y = Ecran.WorkingArea.Y
        If BoundsOriginal.Right > Ecran.WorkingArea.Right Then BoundsOriginal.Width = Ecran.WorkingArea.Right - BoundsOriginal.X
        If BoundsOriginal.Bottom > Ecran.WorkingArea.Bottom Then BoundsOriginal.Height = Ecran.WorkingArea.Bottom - BoundsOriginal.Y

        'Centrer la form
        If Centrer Then
            BoundsOriginal.X = Ecran.WorkingArea.X + (Ecran.WorkingArea.Width - BoundsOriginal.Width) \ 2
            BoundsOriginal.Y = Ecran.WorkingArea.Y + (Ecran.WorkingArea.Height - BoundsOriginal.Height) \ 2
        End If

        frm.Bounds = BoundsOriginal

    End Sub

    ''' <summary>
    ''' Replace une form dans l'écran
    ''' </summary>
    ''' <param name="Ecran"></param>
    ''' <param name="frm"></param>
    ''' <remarks></remarks>
    Public Shared Sub FormInterieurEcran(ByVal Ecran As System.Windows.Forms.Screen, ByVal frm As System.Windows.Forms.Form)

        Dim BoundsOriginal As Rectangle = frm.Bounds
        Dim Deplace As Boolean = False

        ' Left and top are clamped first, and the right and bottom tests can then shift the form
        ' back. A form wider or taller than the working area ends with its right or bottom edge
        ' aligned and its left or top edge outside. The size is never changed.
        If BoundsOriginal.X < Ecran.WorkingArea.X Then BoundsOriginal.X = Ecran.WorkingArea.X : Deplace = True
        If BoundsOriginal.Y < Ecran.WorkingArea.Y Then BoundsOriginal.Y = Ecran.WorkingArea.Y : Deplace = True
        ' Example: with a working area from 0 to 1920 and a form at X 1800 with width 400, Right
        ' is 2200, so X becomes 1800 - 280 = 1520.
        If BoundsOriginal.Right > Ecran.WorkingArea.Right Then BoundsOriginal.X = BoundsOriginal.X - (BoundsOriginal.Right - Ecran.WorkingArea.Right) : Deplace = True
        If BoundsOriginal.Bottom > Ecran.WorkingArea.Bottom Then BoundsOriginal.Y = BoundsOriginal.Y - (BoundsOriginal.Bottom - Ecran.WorkingArea.Bottom) : Deplace = True

        ' Bounds are written back only when a side was moved.
        If Deplace Then frm.Bounds = BoundsOriginal

    End Sub

    ''' <summary>
    ''' Retourne la position des écrans à partir du plus gauche/haut en positif
    ''' </summary>
    ''' <param name="Ecrans">Liste des écrans à concidérer [0,1...]</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Shared Function ObtenirTailleMaximaleForm(ByVal Ecrans() As Integer) As Rectangle

        Dim Index As Integer
        ' Rectangle.Empty marks that no screen has been added yet. Indexes at or above the screen
        ' count are skipped, and if none is valid Rectangle.Empty is returned. The union is a
        ' bounding box, so it includes gaps between screens that do not touch.
        Dim Ecran As Rectangle = Rectangle.Empty

        'Pour tout les écrans
        For Index = 0 To Ecrans.Length - 1

            'Si l'écran est valide
            If Ecrans(Index) < Screen.AllScreens.Length Then

                'Si c'est le premier
                If Ecran = Rectangle.Empty Then
                    'Utiliser pour base
                    Ecran = Screen.AllScreens(Ecrans(Index)).WorkingArea
                Else
                    'Aggréger les autres écrans
                    Ecran = Rectangle.Union(Ecran, Screen.AllScreens(Ecrans(Index)).WorkingArea)
                End If

            End If

        Next

        'Ajout de l'overflow pour avoir les dimensions de l'impression d'écran
        If Ecran <> Rectangle.Empty Then
            Dim SystemSize As Size
            SystemSize = Size.Subtract(SystemInformation.PrimaryMonitorMaximizedWindowSize, SystemInformation.WorkingArea.Size)

            ' Half the difference goes on each side, so the width grows by the full difference and
            ' the height by half, downward only. Example: a 1936x1056 maximized size with a
            ' 1920x1040 working area gives X - 8, width + 16 and height + 8.
            Ecran.Inflate(SystemSize.Width \ 2, 0)
            Ecran.Height += SystemSize.Height \ 2
        End If
        Return Ecran

    End Function

End Class

End Namespace
