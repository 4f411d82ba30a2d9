' Lists the culture codes of the languages the program ships by scanning the application folder
' for satellite resource assemblies, with "en" always included, then derives display names and
' flag resource names from those codes. ObtenirNomLangues calls ObtenirLangues, so both arrays
' share the same sorted order and can be matched by index.
Imports System.IO

Namespace Fonctions
Public Class Langue
  ''' <summary>
  ''' Retourne la liste des sigles des cultures des langues supportées par le programme.
  ''' </summary>
  Public Shared Function ObtenirLangues() As String()
    Dim lList As New List(Of String)
    lList.Add("en")

    ' Each satellite assembly sits in a folder named after its culture, so that folder name is
    ' taken as the code; a culture with several assemblies is added once.
    Dim lFiles As String() = Directory.GetFiles(My.Application.Info.DirectoryPath, "*.resources.dll", SearchOption.AllDirectories)
    For lIndex = 0 To lFiles.Length - 1
      Dim lDirName As String = Path.GetFileName(Path.GetDirectoryName(lFiles(lIndex)))
      If Not lList.Contains(lDirName) Then
        lList.Add(lDirName)
      End If
    Next

    lList.Sort()
    Return lList.ToArray()
  End Function

  Public Shared Function ObtenirNomLangues() As String()
    Dim lList As New List(Of String)
    Dim lLangues As String() = ObtenirLangues()

    For lIndex = 0 To lLangues.Length - 1
      lList.Add(System.Globalization.CultureInfo.InvariantCulture.TextInfo.ToTitleCase(Globalization.CultureInfo.GetCultureInfo(lLangues(lIndex)).NativeName))
    Next

    Return lList.ToArray()
  End Function

  Public Shared Function ObtenirNomFichierDrapeau(Langue As String) As String
    ' For example, "pt-BR" gives "Langue_pt_BR16x16".
    Return "Langue_" & Langue.Replace("-", "_") & "16x16"
  End Function

End Class
End Namespace
