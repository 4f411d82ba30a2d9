' Groups file helpers. An instance log writer keeps one file open for appending: call
' OuvrirFichierLog, then EcrireFichierLog as often as needed, then FermerFichierLog. The shared
' helpers build the application data directory, strip invalid name characters, append or read
' text, format version numbers, and sort path arrays by name or by timestamp. The sort helpers
' reorder the array they are given and return that same array.
Imports System.Text
Imports System.IO

Namespace Fonctions

  Public Class Fichier

#Region "Declaration des variables"

    ''' <summary>
    ''' Nothing while the log is closed; EcrireFichierLog only writes when the writer is set.
    ''' </summary>
    Dim _fsFichierLog As FileStream = Nothing
    Dim _swFichierLog As StreamWriter = Nothing
    ''' <summary>
    ''' When True, each write gets a time prefix.
    ''' </summary>
    Dim _Horodatage As Boolean = False

#End Region


#Region "Fonction Publique"

    ''' <summary>
    ''' Creates the missing directory first. OpenOrCreate keeps the existing content, and
    ''' FileShare.ReadWrite lets other readers and writers use the file while it is open. Errors are
    ''' passed to the caller unchanged.
    ''' </summary>
    Public Sub OuvrirFichierLog(Fichier As String, Horodatage As Boolean)
      Try
        _Horodatage = Horodatage
        Dim RepertoireFichier As String = Path.GetDirectoryName(Fichier)
        If (Directory.Exists(RepertoireFichier) = False) Then
          Directory.CreateDirectory(RepertoireFichier)
        End If
        _fsFichierLog = New FileStream(Fichier, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.ReadWrite, System.IO.FileShare.ReadWrite)
        _swFichierLog = New StreamWriter(_fsFichierLog, Encoding.UTF8)
        ' Each Write reaches the file at once, so nothing is lost if FermerFichierLog is never
        ' called.
        _swFichierLog.AutoFlush = True
      Catch ex As Exception
        Throw
      End Try
    End Sub

    ''' <summary>
    ''' Closes the writer before the stream and sets both to Nothing. Later writes are then ignored,
    ''' and the log can be reopened.
    ''' </summary>
    Public Sub FermerFichierLog()
      Try
        If (Not _swFichierLog Is Nothing) Then
          _swFichierLog.Close()
          _swFichierLog = Nothing
        End If
        If (Not _fsFichierLog Is Nothing) Then
          _fsFichierLog.Close()
          _fsFichierLog = Nothing
        End If
      Catch ex As Exception
        Throw
      End Try
    End Sub

    ''' <summary>
    ''' No line break is added, so callers supply their own. Empty text is ignored. Moving to the
    ''' end before each write appends after anything another writer added through the shared access.
    ''' </summary>
    Public Sub EcrireFichierLog(Texte As String)
      If (Not _swFichierLog Is Nothing AndAlso Texte <> "") Then
        _fsFichierLog.Position = _fsFichierLog.Length
        If (_Horodatage = True) Then
          ' For example "14:03:07.125" followed by a tab.
          _swFichierLog.Write(DateTime.Now.ToString("HH:mm:ss.fff") & vbTab)
        End If
        _swFichierLog.Write(Texte)
      End If
    End Sub

    ''' <summary>
    ''' The path is built from the common application data folder, the assembly's company name and
    ''' the assembly name. If creating the directory fails, the error is traced and the path is
    ''' still returned.
    ''' </summary>
    Public Shared Function ObtenirRepertoireData() As String
      Dim repertoire As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & My.Application.Info.CompanyName & "\" & My.Application.Info.AssemblyName
      Try
        If (Directory.Exists(repertoire) = False) Then
          Directory.CreateDirectory(repertoire)
        End If
      Catch ex As Exception
        TraceApp.Ecrire(ex)
      End Try
      Return repertoire
    End Function

    Public Shared Function ObtenirNomFichierValide(NomFichier As String) As String
      Dim i As Integer = 0
      Dim listeCaracteresInvalides As Char() = Path.GetInvalidFileNameChars()
      Dim sbFichier As New System.Text.StringBuilder(NomFichier)
      ' Scans from the end so that Remove does not shift characters still to be checked. For
      ' example, "a:b?.txt" becomes "ab.txt"; '/' and '\' are removed as well.
      For i = sbFichier.Length - 1 To 0 Step -1
        If (listeCaracteresInvalides.Contains(sbFichier(i))) Then
          sbFichier.Remove(i, 1)
        End If
      Next
      Return sbFichier.ToString
    End Function

    ''' <summary>
    ''' Appends to the file, creating it if needed; the text is written exactly as given.
    ''' </summary>
    Public Shared Sub EcrireTexte(Fichier As String, Texte As String, Encodage As Encoding)
      Dim fsFichier As FileStream = Nothing
      Dim swFichier As StreamWriter = Nothing
      Try
        fsFichier = New FileStream(Fichier, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write, System.IO.FileShare.Read)
        fsFichier.Seek(0, SeekOrigin.End)
        swFichier = New StreamWriter(fsFichier, Encodage)
        swFichier.Write(Texte)
      Catch ex As Exception
        ' The error is logged and then passed on to the caller: the text was not written.
        TraceApp.Ecrire(ex)
        Throw
      Finally
        ' Closing the writer flushes it and closes the underlying stream too; the second Close
        ' does no harm.
        If Not swFichier Is Nothing Then swFichier.Close()
        If Not fsFichier Is Nothing Then fsFichier.Close()
      End Try
    End Sub

    ''' <summary>
    ''' Returns "" when the file is missing or on any error, which is swallowed. The ReadWrite share
    ''' lets it read a file that is still open for writing, such as the log.
    ''' </summary>
    Public Shared Function LireTexte(Fichier As String, Encodage As Encoding) As String
      Dim fsFichier As FileStream = Nothing
      Dim srFichier As StreamReader = Nothing
      Dim strTexte As String = ""
      Try
        If (File.Exists(Fichier) = True) Then
          fsFichier = New FileStream(Fichier, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
          srFichier = New StreamReader(fsFichier, Encodage)
          strTexte = srFichier.ReadToEnd()
        End If
      Catch ex As Exception
      Finally
        If Not srFichier Is Nothing Then srFichier.Close()
        If Not fsFichier Is Nothing Then fsFichier.Close()
      End Try
      Return strTexte
    End Function

    Public Shared Function ObtenirVersionFichier(Fichier As String, NombreNumero As Integer) As String
      Try
        Dim InfoVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(Fichier)
        ' With major 2, minor 5 and build 31: 1 gives "2", 2 gives "2.5", 3 gives "2.5.31", and
        ' any other value gives the raw FileVersion string. Errors give "".
        Select Case NombreNumero
          Case 1
            Return InfoVersion.FileMajorPart.ToString()
          Case 2
            Return InfoVersion.FileMajorPart.ToString() & "." & InfoVersion.FileMinorPart.ToString()
          Case 3
            Return InfoVersion.FileMajorPart.ToString() & "." & InfoVersion.FileMinorPart.ToString() & "." & InfoVersion.FileBuildPart.ToString()
          Case Else
            Return InfoVersion.FileVersion
        End Select
      Catch ex As Exception
        TraceApp.Ecrire(ex)
      End Try
      Return ""
    End Function

    ''' <summary>
    ''' Exchange sort on the caller's array, ignoring case, with n² comparisons. Descending order is
    ''' the ascending result reversed. Nothing is returned as it is.
    ''' </summary>
    Public Shared Function TrierFichiersParNom(Fichiers As String(), TriAscendant As Boolean) As String()
      If Not Fichiers Is Nothing Then
        For i = 0 To Fichiers.Length - 2
          For e = i + 1 To Fichiers.Length - 1
            If (String.Compare(Fichiers(i), Fichiers(e), True) > 0) Then
              Dim Tmp As String = Fichiers(i)
              Fichiers(i) = Fichiers(e)
              Fichiers(e) = Tmp
            End If
          Next
        Next
        If (TriAscendant = False) Then
          Array.Reverse(Fichiers)
        End If
      End If
      Return Fichiers
    End Function

    ''' <summary>
    ''' Same pattern as the other date sorts; only the timestamp read for each path differs.
    ''' </summary>
    Public Shared Function TrierFichiersParDateCreation(Fichiers As String(), TriAscendant As Boolean) As String()
      If Not Fichiers Is Nothing Then
        Dim Dates(Fichiers.Length - 1) As DateTime
        For i = 0 To Fichiers.Length - 1
          Dates(i) = File.GetCreationTime(Fichiers(i))
        Next
        TrierDateFichier(Fichiers, Dates)
        If (TriAscendant = False) Then
          Array.Reverse(Fichiers)
        End If
      End If
      Return Fichiers
    End Function

    Public Shared Function TrierFichiersParDateModification(Fichiers As String(), TriAscendant As Boolean) As String()
      If Not Fichiers Is Nothing Then
        Dim Dates(Fichiers.Length - 1) As DateTime
        For i = 0 To Fichiers.Length - 1
          Dates(i) = File.GetLastWriteTime(Fichiers(i))
        Next
        TrierDateFichier(Fichiers, Dates)
        If (TriAscendant = False) Then
          Array.Reverse(Fichiers)
        End If
      End If
      Return Fichiers
    End Function

    Public Shared Function TrierFichiersParDateAcces(Fichiers As String(), TriAscendant As Boolean) As String()
      If Not Fichiers Is Nothing Then
        Dim Dates(Fichiers.Length - 1) As DateTime
        For i = 0 To Fichiers.Length - 1
          Dates(i) = File.GetLastAccessTime(Fichiers(i))
        Next
        TrierDateFichier(Fichiers, Dates)
        If (TriAscendant = False) Then
          Array.Reverse(Fichiers)
        End If
      End If
      Return Fichiers
    End Function

    ''' <summary>
    ''' Swaps paths and dates together so each path keeps its own date. For example, dates t3, t1,
    ''' t2 leave the paths ordered by t1, t2, t3.
    ''' </summary>
    Private Shared Sub TrierDateFichier(ByRef Fichiers As String(), ByRef DatesFichiers As DateTime())
      For i = 0 To DatesFichiers.Length - 2
        For e = i + 1 To DatesFichiers.Length - 1
          If (DateTime.Compare(DatesFichiers(i), DatesFichiers(e)) > 0) Then
            Dim TmpF As String = Fichiers(i)
            Dim TmpD As DateTime = DatesFichiers(i)
            DatesFichiers(i) = DatesFichiers(e)
            Fichiers(i) = Fichiers(e)
            DatesFichiers(e) = TmpD
            Fichiers(e) = TmpF
          End If
        Next
      Next
    End Sub

#End Region

  End Class


End Namespace
