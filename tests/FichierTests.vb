' Checks the two logging paths and the file helpers. The trace logger is driven through its level
' filter and exception formatting, then read back from the day file its text listener holds open;
' the instance log is opened, closed and reopened to show appending, timestamps and writes ignored
' outside an open period. The rest appends text, cleans a file name and sorts three files whose
' dates are set by hand.
Imports System.Text
Imports Syvivex.Fonctions

Public Class FichierTests

    <Fact>
    Public Sub TraceWritesLevelledLinesAndExceptionsToTheDayFile()
        ' A fresh GUID keeps these lines apart from anything written earlier to the shared day
        ' file.
        Dim Marque As String = Guid.NewGuid.ToString("N")
        TraceApp.Ecrire(TraceLevel.Info, "info " & Marque)
        ' Verbose is below the listener's level and must not reach the file.
        TraceApp.Ecrire(TraceLevel.Verbose, "détail " & Marque)
        Try
            Throw New InvalidOperationException("panne " & Marque, New IOException("cause " & Marque))
        Catch ex As Exception
            TraceApp.Ecrire(ex)
        End Try

        ' Exactly one text listener is expected; the file under its writer gives the log path.
        Dim Ecrivain = Trace.Listeners.OfType(Of TextWriterTraceListener)().Single()
        Dim Journal As String = CType(CType(Ecrivain.Writer, StreamWriter).BaseStream, FileStream).Name
        Assert.Equal(Date.Now.ToString("yyyy-MM-dd") & ".txt", Path.GetFileName(Journal))
        Assert.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Journal)
        Dim Contenu As String
        ' FileShare.ReadWrite is needed because the listener still has the file open for writing.
        Using Lecteur As New StreamReader(New FileStream(Journal, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Contenu = Lecteur.ReadToEnd()
        End Using
        Assert.Matches("\d\d:\d\d:\d\d\.\d{3}\tinfo " & Marque, Contenu)
        Assert.DoesNotContain("détail " & Marque, Contenu)
        Assert.Contains("Message : panne " & Marque, Contenu)
        Assert.Contains("Inner Message : cause " & Marque, Contenu)
        Assert.Contains("Stack Trace : ", Contenu)
    End Sub

    <Fact>
    Public Sub LogTextNamesDataFolderAndSorts()
        Dim Dossier As String = DossierTemporaire()
        Dim Journal As String = Path.Combine(Dossier, "sous", "journal.log")
        Dim Log As New Fichier
        ' A write before the log is opened is dropped without error.
        Log.EcrireFichierLog("avant ouverture")
        ' Opening creates the missing sous folder; with False the line gets no timestamp and no
        ' line break of its own, so the caller supplies vbCrLf.
        Log.OuvrirFichierLog(Journal, False)
        Log.EcrireFichierLog("ligne 1" & vbCrLf)
        Log.FermerFichierLog()
        ' Reopening appends after ligne 1, and True adds the hh:mm:ss.fff and tab prefix.
        Log.OuvrirFichierLog(Journal, True)
        Log.EcrireFichierLog("ligne 2")
        Log.FermerFichierLog()
        Log.EcrireFichierLog("après fermeture")
        ' The UTF-8 byte order mark is stripped before splitting.
        Dim Lignes As String() = File.ReadAllText(Journal).TrimStart(ChrW(&HFEFF)).Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal("ligne 1", Lignes(0))
        Assert.Matches("^\d\d:\d\d:\d\d\.\d{3}\tligne 2$", Lignes(1))

        Dim Texte As String = Path.Combine(Dossier, "texte.txt")
        Fichier.EcrireTexte(Texte, "é1", Encoding.UTF8)
        ' EcrireTexte appends rather than replacing, giving é1é2.
        Fichier.EcrireTexte(Texte, "é2", Encoding.UTF8)
        Assert.Equal("é1é2", Fichier.LireTexte(Texte, Encoding.UTF8))
        ' A text that cannot be written is an error for the caller.
        Assert.ThrowsAny(Of IOException)(Sub() Fichier.EcrireTexte(Path.Combine(Dossier, "absent", "texte.txt"), "perdu", Encoding.UTF8))

        ' The slash and the NUL character are dropped, not replaced.
        Assert.Equal("ab.txt", Fichier.ObtenirNomFichierValide("a/b" & ChrW(0) & ".txt"))
        Assert.True(Directory.Exists(Fichier.ObtenirRepertoireData()))
        Assert.Equal(GetType(Fichier).Assembly.GetName().Version.ToString(2), Fichier.ObtenirVersionFichier(GetType(Fichier).Assembly.Location, 2))

        Dim Fichiers As String() = {"b.txt", "C.txt", "a.txt"}.Select(Function(n) Path.Combine(Dossier, n)).ToArray()
        For i = 0 To 2
            File.WriteAllText(Fichiers(i), "")
            ' Modification dates run 3, 2, 1 January for b, C, a and access dates 1, 2, 3 January,
            ' so each sort below has one right order.
            File.SetLastWriteTime(Fichiers(i), New Date(2020, 1, 3 - i))
            File.SetLastAccessTime(Fichiers(i), New Date(2021, 1, 1 + i))
        Next
        Dim Nom As Func(Of String(), String()) = Function(f) f.Select(AddressOf Path.GetFileName).ToArray()
        ' Name order ignores case, a, b, C, where an ordinal comparison would put C first.
        Assert.Equal({"a.txt", "b.txt", "C.txt"}, Nom(Fichier.TrierFichiersParNom(Fichiers.ToArray(), True)))
        Assert.Equal({"C.txt", "b.txt", "a.txt"}, Nom(Fichier.TrierFichiersParNom(Fichiers.ToArray(), False)))
        Assert.Equal({"a.txt", "C.txt", "b.txt"}, Nom(Fichier.TrierFichiersParDateModification(Fichiers.ToArray(), True)))
        ' Descending access date: a on the 3rd, C on the 2nd, b on the 1st.
        Assert.Equal({"a.txt", "C.txt", "b.txt"}, Nom(Fichier.TrierFichiersParDateAcces(Fichiers.ToArray(), False)))
        ' The three creation times are nearly equal, so only the count is checked.
        Assert.Equal(3, Fichier.TrierFichiersParDateCreation(Fichiers.ToArray(), True).Length)
    End Sub

End Class
