' Looks up localized strings in the resource set named after the assembly plus ".lang", falling
' back to a default culture ("en" unless one is given) and then to an empty string, so callers
' never receive Nothing.
Option Strict On

Imports System.Globalization
Imports System.Resources
Imports System.Reflection

Namespace Fonctions
Public Class Resources
  Private _Assembly As Assembly
  Private _ResourceManager As ResourceManager
  Private _CultureDefaut As CultureInfo

  Public Sub New(ByVal Assembly As System.Reflection.Assembly, Optional ByVal CultureDefaut As String = "en")
    _Assembly = Assembly
    _ResourceManager = New ResourceManager(_Assembly.GetName.Name & ".lang", _Assembly)
    _CultureDefaut = New CultureInfo(CultureDefaut)
  End Sub

  Public Function ObtenirTexte(ByVal Nom As String, ByVal Culture As CultureInfo) As System.String
    Dim Resultat As String
    Resultat = _ResourceManager.GetString(Nom, Culture)

    ' A name missing from the requested culture is retried in the default culture before an empty
    ' string is returned.
    If Resultat Is Nothing Then
      Resultat = _ResourceManager.GetString(Nom, _CultureDefaut)

      If Resultat Is Nothing Then
        Resultat = ""
      End If
    End If

    Return Resultat
  End Function

End Class
End Namespace
