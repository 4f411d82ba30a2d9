<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers shared by the tests: the repository's folders, a scratch folder, waiting.
''' </summary>
Friend Module Commun

    Friend Function DossierDepot() As String
        Dim Dossier As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(Dossier, "stubs"))
            Dossier = Path.GetDirectoryName(Dossier.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return Dossier
    End Function

    Friend Function DossierTemporaire() As String
        Dim Dossier As String = Path.Combine(Path.GetTempPath(), "syvivex-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Dossier)
        Return Dossier
    End Function

    Friend Function Attendre(Condition As Func(Of Boolean), Optional Secondes As Integer = 10) As Boolean
        Dim Limite As Date = Date.Now.AddSeconds(Secondes)
        While Not Condition() AndAlso Date.Now < Limite
            Threading.Thread.Sleep(20)
            Application.DoEvents()
        End While
        Return Condition()
    End Function

End Module
