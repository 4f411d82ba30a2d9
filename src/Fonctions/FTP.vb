' Runs FTP uploads, downloads and a connection test on a background thread with FtpWebRequest, and
' reports back through the Progression and ResultatCommande events. Each public entry point stores
' its arguments in fields, clears the cancel flag, sets ConnexionEnCours and starts a new thread.
' The thread method reads those shared fields while it runs. Uploads go to a ".tmp" name and are
' renamed afterwards, after the destination directories are listed so existing files can be
' deleted first. FermerConnexion raises the cancel flag, waits two seconds, then aborts the
' thread; a cancelled run raises no ResultatCommande.
Imports System
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Namespace Fonctions
Public Class FTP

#Region "Declaration des variables"

  ''' <summary>
  ''' Holds the most recently started worker thread; FermerConnexion only waits for and aborts this
  ''' one.
  ''' </summary>
  Dim _MonThreadFtp As Thread
  Dim _Hote As String
  Dim _Port As Integer
  Dim _Utilisateur As String
  Dim _MotPasse As String
  Dim _TempsAttente As Integer
  Dim _ModePassif As Boolean
  ''' <summary>
  ''' Parallel to _FichierDestination: entry x of one pairs with entry x of the other. The loops
  ''' size themselves on _FichierSource.Length, so _FichierDestination needs at least as many
  ''' entries.
  ''' </summary>
  Dim _FichierSource As String()
  Dim _FichierDestination As String()
  ''' <summary>
  ''' Set only by TesterConnexion and read only by ThreadTesterConnexion.
  ''' </summary>
  Dim _RepertoireDistant As String
  Dim _AfficherProgression As Boolean
  ''' <summary>
  ''' Polled by the copy loops after each buffer and by ListerFichiers. When it is True at the end
  ''' of a transfer thread, ResultatCommande is not raised.
  ''' </summary>
  Dim _AnnulerTransfert As Boolean
  ''' <summary>
  ''' True from the start call until the worker thread has finished its cleanup.
  ''' </summary>
  Dim _ConnexionEnCours As Boolean

  ''' <summary>
  ''' Built once in the constructor and attached to every request created by CreerConnexion.
  ''' </summary>
  Dim _MonNetworkCredential As NetworkCredential

#End Region

#Region "Propriétés"

  Public ReadOnly Property Hote As String
    Get
      Return _Hote
    End Get
  End Property
  Public ReadOnly Property Port As Integer
    Get
      Return _Port
    End Get
  End Property
  Public ReadOnly Property Utilisateur As String
    Get
      Return _Utilisateur
    End Get
  End Property
  Public ReadOnly Property MotPasse As String
    Get
      Return _MotPasse
    End Get
  End Property
  Public ReadOnly Property TempsAttente As Integer
    Get
      Return _TempsAttente
    End Get
  End Property
  Public ReadOnly Property ModePassif As Boolean
    Get
      Return _ModePassif
    End Get
  End Property
  Public ReadOnly Property ConnexionEnCours As Boolean
    Get
      Return _ConnexionEnCours
    End Get
  End Property

  ''' <summary>
  ''' When False, no byte total is computed, and for downloads no detailed listing is requested;
  ''' Progression is then never raised.
  ''' </summary>
  Public Property AfficherProgression As Boolean
    Get
      Return _AfficherProgression
    End Get
    Set(value As Boolean)
      _AfficherProgression = value
    End Set
  End Property

#End Region

#Region "Constructeur"

  ''' <summary>
  ''' TempsAttente is in seconds and is converted to milliseconds per request. No connection is
  ''' opened here.
  ''' </summary>
  Public Sub New(Hote As String, Port As Integer, Utilisateur As String, MotPasse As String,
                 TempsAttente As Integer, ModePassif As Boolean)
    _Hote = Hote
    _Port = Port
    _Utilisateur = Utilisateur
    _MotPasse = MotPasse
    _TempsAttente = TempsAttente
    _ModePassif = ModePassif
    _MonNetworkCredential = New NetworkCredential(Utilisateur, MotPasse)
    _AnnulerTransfert = False
    _AfficherProgression = False
    _ConnexionEnCours = False
  End Sub

#End Region

#Region "Evènement"

  ''' <summary>
  ''' Raised on the worker thread, so handlers run there. It is sent only when the whole-batch
  ''' percentage changes, and at most once every 500 ms.
  ''' </summary>
  Public Event Progression(Pourcentage As Integer)
  ''' <summary>
  ''' CodeRetour is the status code of the last command, or -1 after an exception. For transfers,
  ''' ReponseServeur holds one line per command in the form "[code] Method &gt; path".
  ''' </summary>
  Public Event ResultatCommande(CodeRetour As Integer, ReponseServeur As String)

#End Region

#Region "Constante"

  ''' <summary>
  ''' Size of the chunks used for every stream copy and for reading listings.
  ''' </summary>
  Const TAILLE_BUFFER As Integer = 2048

#End Region

#Region "Fonction Publique"

  ''' <summary>
  ''' Returns at once; the outcome arrives later through ResultatCommande on the worker thread.
  ''' </summary>
  Public Sub EnvoyerFichiers(FichierSource As String(), FichierDestination As String())
    _FichierSource = FichierSource
    _FichierDestination = FichierDestination
    _AnnulerTransfert = False
    _ConnexionEnCours = True
    _MonThreadFtp = New Thread(AddressOf ThreadEnvoyerFichiers)
    _MonThreadFtp.Start()
  End Sub

  ''' <summary>
  ''' Wraps the single pair in one-element arrays so both overloads share one code path.
  ''' </summary>
  Public Sub EnvoyerFichiers(FichierSource As String, FichierDestination As String)
    EnvoyerFichiers({FichierSource}, {FichierDestination})
  End Sub

  Public Sub TelechargerFichiers(FichierSource As String(), FichierDestination As String())
    _FichierSource = FichierSource
    _FichierDestination = FichierDestination
    _AnnulerTransfert = False
    _ConnexionEnCours = True
    _MonThreadFtp = New Thread(AddressOf ThreadTelechargerFichiers)
    _MonThreadFtp.Start()
  End Sub

  Public Sub TelechargerFichiers(FichierSource As String, FichierDestination As String)
    TelechargerFichiers({FichierSource}, {FichierDestination})
  End Sub

  ''' <summary>
  ''' A path with no '.' is taken as a directory. Otherwise it is cut just after its last '/':
  ''' "/data/in/report.csv" gives "/data/in/". "/v1.2/dir" gives "/v1.2/" as well, because any dot
  ''' triggers the cut.
  ''' </summary>
  Public Sub TesterConnexion(RepertoireDistant As String)
    If (RepertoireDistant.LastIndexOf("."c) = -1) Then
      _RepertoireDistant = RepertoireDistant
    Else
      _RepertoireDistant = RepertoireDistant.Substring(0, RepertoireDistant.LastIndexOf("/"c) + 1)
    End If
    _AnnulerTransfert = False
    _ConnexionEnCours = True
    _MonThreadFtp = New Thread(AddressOf ThreadTesterConnexion)
    _MonThreadFtp.Start()
  End Sub

#End Region

#Region "Fonction Privée"

  Private Function CreerConnexion(RepertoireFichier As String) As FtpWebRequest
    Dim ConnexionFtp As FtpWebRequest = WebRequest.Create("ftp://" & _Hote & ":" & _Port.ToString & RepertoireFichier)
    ConnexionFtp.Credentials = _MonNetworkCredential
    ' For example, 30 seconds becomes 30000 ms.
    ConnexionFtp.Timeout = _TempsAttente * 1000 ' Timeout en millisecondes
    ConnexionFtp.UsePassive = _ModePassif
    Return ConnexionFtp
  End Function

  ''' <summary>
  ''' Sends a command that has no data stream and returns its status code as an integer. The reply's
  ''' ContentLength is passed back through OctetsTotal. Any exception is traced and turned into -1
  ''' so the caller can carry on; OctetsTotal is then left unchanged.
  ''' </summary>
  Private Function ExecuterCommande(ftpRequest As FtpWebRequest, Optional ByRef OctetsTotal As Long = 0) As Integer
    Try
      Dim ftpResponse As FtpWebResponse = ftpRequest.GetResponse()
      ExecuterCommande = ftpResponse.StatusCode
      OctetsTotal = ftpResponse.ContentLength
      ftpResponse.Close()
    Catch ex As Exception
      TraceApp.Ecrire(ex)
      ExecuterCommande = -1
    End Try
  End Function

  ''' <summary>
  ''' Upload worker. It lists each distinct destination directory once, optionally adds up the local
  ''' sizes for progress, then for each pair deletes a stale temp file, uploads to the temp name,
  ''' deletes the old target and renames the temp file. The same StringBuilder collects one line per
  ''' command for ResultatCommande.
  ''' </summary>
  Private Sub ThreadEnvoyerFichiers()
    Dim CodeRetour As Integer
    Dim ConnexionFtp As FtpWebRequest = Nothing
    Dim StreamDestination As Stream = Nothing
    Dim fsSource As FileStream = Nothing
    Dim Buffer() As Byte = New Byte(TAILLE_BUFFER - 1) {}
    Dim x As Integer, OctetsLus As Integer
    Dim OctetsTotal As Long = 0, OctetsTransferes As Long = 0
    Dim DateDernierMAJProgression As DateTime = DateTime.MinValue
    Dim PourcentageEnvoi As Integer = 0, DernierPourcentageEnvoi As Integer = 0
    Dim sbReponseServeur As New StringBuilder()
    Dim lisRepertoires As New HashSet(Of String)
    Dim ListeFichiers As New List(Of FtpInfoFichier)
    Try
      OctetsTotal = 0
      OctetsTransferes = 0
      ' Lister les fichiers du répertoire de destination, car le fichier est renommé à la fin du transfert.
      ' S'il existe un fichier portant le même nom, il faut l'effacer avant de renommmer le fichier temporaire
      For x = 0 To _FichierSource.Length - 1
        ' Créer la liste des répertoires afin de connaitre tous les répertoires uniques
        lisRepertoires.Add(_FichierDestination(x).Substring(0, _FichierDestination(x).LastIndexOf("/"c) + 1))
      Next
      ' Lister les fichiers de chacun des répertoires
      For x = 0 To lisRepertoires.Count - 1
        ' A name-only listing is enough here, because entries are matched only on their full path.
        ListeFichiers.AddRange(ListerFichiers(lisRepertoires(x), False))
      Next
      ' Connaitre le volume total des données à envoyer
      If (_AfficherProgression = True) Then
        ' This is the denominator for the whole batch. For example, files of 3000 and 1000 bytes
        ' give OctetsTotal 4000.
        For x = 0 To _FichierSource.Length - 1
          fsSource = New FileStream(_FichierSource(x), System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
          OctetsTotal += fsSource.Length
          fsSource.Close()
        Next
      End If
      For x = 0 To _FichierSource.Length - 1
        ' Le fichier est transféré sous un nom temporaire .tmp puis, après le transfert, il est renommé
        Dim FichierTemporaire As String = _FichierDestination(x) & ".tmp"
        ' Avant de transférer le fichier, on vérifie si un fichier temporaire existe déjà et s'il existe, il est supprimé
        If (RechercheIndexFtpInfoFichier(ListeFichiers, FichierTemporaire) <> -1) Then
          ' Clears a .tmp file left on the server by an earlier upload before writing a new one.
          ConnexionFtp = CreerConnexion(FichierTemporaire)
          ConnexionFtp.Method = WebRequestMethods.Ftp.DeleteFile
          CodeRetour = ExecuterCommande(ConnexionFtp)
          sbReponseServeur.AppendLine("[" & CodeRetour & "] DeleteFile > " & FichierTemporaire)
        End If
        ' Uploading under the temp name means the final name only appears once a complete file has
        ' been renamed into place.
        ConnexionFtp = CreerConnexion(FichierTemporaire)
        ConnexionFtp.Method = WebRequestMethods.Ftp.UploadFile
        ' Ouverture du fichier à envoyer ainsi que du stream de destination
        StreamDestination = ConnexionFtp.GetRequestStream()
        fsSource = New FileStream(_FichierSource(x), System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
        OctetsLus = fsSource.Read(Buffer, 0, Buffer.Length)
        Do While OctetsLus <> 0
          StreamDestination.Write(Buffer, 0, OctetsLus)
          OctetsTransferes += OctetsLus
          ' Checked after the write, so the current buffer has already been sent.
          If (_AnnulerTransfert = True) Then
            ' Interrompre immédiatement l'envoi du fichier
            Exit Do
          End If
          If (_AfficherProgression = True AndAlso OctetsTotal <> 0) Then
            ' OctetsTransferes adds up across files, so the percentage covers the batch. For
            ' example, 3072 of 4000 gives 76.8, which CInt rounds to 77.
            PourcentageEnvoi = CInt(OctetsTransferes / OctetsTotal * 100)
            If (PourcentageEnvoi <> DernierPourcentageEnvoi) Then
              ' DateDernierMAJProgression starts at MinValue, so the first change is raised at
              ' once. A change within 500 ms of the previous one is dropped, so the last value
              ' raised can be below 100.
              If (DateTime.Now.Subtract(DateDernierMAJProgression).TotalMilliseconds >= 500) Then
                DateDernierMAJProgression = DateTime.Now
                DernierPourcentageEnvoi = PourcentageEnvoi
                RaiseEvent Progression(PourcentageEnvoi)
              End If
            End If
          End If
          OctetsLus = fsSource.Read(Buffer, 0, Buffer.Length)
        Loop
        StreamDestination.Close()
        fsSource.Close()
        ' Obtenir la réponse du serveur
        Dim ftpResponse As FtpWebResponse = ConnexionFtp.GetResponse()
        CodeRetour = ftpResponse.StatusCode
        sbReponseServeur.AppendLine("[" & CodeRetour & "] UploadFile > " & FichierTemporaire)
        ftpResponse.Close()
        ' Si le transfert du fichier n'a pas été annulé
        If (_AnnulerTransfert = False) Then
          ' Vérifier si le fichier de destination existe déjà et le supprimer avant de renommer le fichier source
          If (RechercheIndexFtpInfoFichier(ListeFichiers, _FichierDestination(x)) <> -1) Then
            ConnexionFtp = CreerConnexion(_FichierDestination(x))
            ConnexionFtp.Method = WebRequestMethods.Ftp.DeleteFile
            CodeRetour = ExecuterCommande(ConnexionFtp)
            sbReponseServeur.AppendLine("[" & CodeRetour & "] DeleteFile > " & _FichierDestination(x))
          End If
          ' Renommer le fichier
          ConnexionFtp = CreerConnexion(FichierTemporaire)
          ConnexionFtp.Method = WebRequestMethods.Ftp.Rename
          ' RenameTo takes only the file name, so the file keeps the temp file's directory.
          ConnexionFtp.RenameTo = System.IO.Path.GetFileName(_FichierDestination(x))
          ' A failed delete or rename gives -1 but does not stop the loop. Only the last command's
          ' code is reported as CodeRetour.
          CodeRetour = ExecuterCommande(ConnexionFtp)
          sbReponseServeur.AppendLine("[" & CodeRetour & "] Rename > " & FichierTemporaire)
        Else
          ' A cancelled transfer ends the batch: the files after it are not sent.
          Exit For
        End If
      Next
    Catch ex As ThreadAbortException
      ' Reached when FermerConnexion aborts the thread. Setting the flag suppresses
      ' ResultatCommande. The abort goes on after this block, so the operation ends here.
      _AnnulerTransfert = True
      _ConnexionEnCours = False
      ' Ne rien faire, le transfert est terminé
    Catch ex As Exception
      ' Any other error ends the batch. Files already renamed stay in place, and the exception
      ' message is added to the report.
      TraceApp.Ecrire(ex)
      CodeRetour = -1
      sbReponseServeur.AppendLine(ex.Message)
    Finally
      ' Closes streams left open when an exception broke out of the copy loop.
      If Not fsSource Is Nothing Then
        fsSource.Close()
      End If
      If Not StreamDestination Is Nothing Then
        StreamDestination.Close()
      End If
    End Try
    ' Cleared only after the Finally cleanup has run.
    _ConnexionEnCours = False
    If (_AnnulerTransfert = False) Then
      RaiseEvent ResultatCommande(CodeRetour, sbReponseServeur.ToString())
    End If
  End Sub

  ''' <summary>
  ''' Download worker. When progress is on, it takes a detailed listing of each source directory to
  ''' add up the remote sizes. It then streams each remote file into its local path and logs one
  ''' "[code] DownloadFile" line per file.
  ''' </summary>
  Private Sub ThreadTelechargerFichiers()
    Dim CodeRetour As Integer
    Dim ftpResponse As FtpWebResponse = Nothing
    Dim StreamSource As Stream
    Dim fsDestination As FileStream = Nothing
    Dim Buffer() As Byte = New Byte(TAILLE_BUFFER - 1) {}
    Dim x As Integer, IndexFichier As Integer
    Dim OctetsLus As Integer = 0
    Dim OctetsTotal As Long = 0
    Dim OctetsTransferes As Long = 0
    Dim DateDernierMAJProgression As DateTime = DateTime.MinValue
    Dim PourcentageTelechargement As Integer = 0, DernierPourcentageTelechargement As Integer = 0
    Dim sbReponseServeur As New StringBuilder()
    Dim lisRepertoires As New HashSet(Of String)
    Dim ListeFichiers As New List(Of FtpInfoFichier)
    Try
      OctetsTotal = 0
      OctetsTransferes = 0
      ' Connaitre le volume total des données à télécharger
      If (_AfficherProgression = True) Then
        For x = 0 To _FichierSource.Length - 1
          ' Keeps the directory part up to and including the last '/'; the HashSet drops
          ' duplicates.
          lisRepertoires.Add(_FichierSource(x).Substring(0, _FichierSource(x).LastIndexOf("/"c) + 1))
        Next
        For x = 0 To lisRepertoires.Count - 1
          ' ModeDetail True asks for detailed lines, which is what the Taille values used below
          ' come from.
          ListeFichiers.AddRange(ListerFichiers(lisRepertoires(x), True))
        Next
        For x = 0 To _FichierSource.Length - 1
          ' A source missing from the listing adds nothing to the total, so the percentage can go
          ' past 100.
          IndexFichier = RechercheIndexFtpInfoFichier(ListeFichiers, _FichierSource(x))
          If (IndexFichier <> -1) Then
            OctetsTotal += ListeFichiers(IndexFichier).Taille
          End If
        Next
      End If
      For x = 0 To _FichierSource.Length - 1
        ' Connexion FTP
        Dim ConnexionFtp As FtpWebRequest = CreerConnexion(_FichierSource(x))
        ConnexionFtp.Method = WebRequestMethods.Ftp.DownloadFile
        ' A failing request here, for example a missing remote file, goes to the general Catch and
        ' ends the batch.
        ftpResponse = ConnexionFtp.GetResponse()
        ' Ouverture du stream source ainsi que du fichier de destination
        StreamSource = ftpResponse.GetResponseStream()
        ' FileMode.Create replaces an existing local file. A cancelled download leaves the partial
        ' file behind.
        fsDestination = New FileStream(_FichierDestination(x), System.IO.FileMode.Create)
        OctetsLus = StreamSource.Read(Buffer, 0, Buffer.Length)
        Do While OctetsLus <> 0
          fsDestination.Write(Buffer, 0, OctetsLus)
          OctetsTransferes += OctetsLus
          If (_AnnulerTransfert = True) Then
            ' Interrompre immédiatement le téléchargement du fichier
            Exit Do
          End If
          If (_AfficherProgression = True AndAlso OctetsTotal <> 0) Then
            PourcentageTelechargement = CInt(OctetsTransferes / OctetsTotal * 100)
            If (PourcentageTelechargement <> DernierPourcentageTelechargement) Then
              If (DateTime.Now.Subtract(DateDernierMAJProgression).TotalMilliseconds >= 500) Then
                DateDernierMAJProgression = DateTime.Now
                DernierPourcentageTelechargement = PourcentageTelechargement
                RaiseEvent Progression(PourcentageTelechargement)
              End If
            End If
          End If
          OctetsLus = StreamSource.Read(Buffer, 0, Buffer.Length)
        Loop
        ' Read after the data has been consumed, so it reflects the finished or interrupted
        ' transfer.
        CodeRetour = ftpResponse.StatusCode
        sbReponseServeur.AppendLine("[" & CodeRetour & "] DownloadFile > " & _FichierSource(x))
        fsDestination.Close()
        StreamSource.Close()
        ftpResponse.Close()
        ' A cancelled download ends the batch: the local files after it are left as they are.
        If (_AnnulerTransfert = True) Then Exit For
      Next
    Catch ex As ThreadAbortException
      _AnnulerTransfert = True
      _ConnexionEnCours = False
      ' Ne rien faire, le transfert est terminé
    Catch ex As Exception
      TraceApp.Ecrire(ex)
      CodeRetour = -1
      sbReponseServeur.AppendLine(ex.Message)
    Finally
      If Not fsDestination Is Nothing Then
        fsDestination.Close()
      End If
      ' Closes the last response if an exception skipped the in-loop Close.
      If Not ftpResponse Is Nothing Then
        ftpResponse.Close()
      End If
    End Try
    _ConnexionEnCours = False
    If (_AnnulerTransfert = False) Then
      RaiseEvent ResultatCommande(CodeRetour, sbReponseServeur.ToString())
    End If
  End Sub

  ''' <summary>
  ''' Lists _RepertoireDistant to check the host, credentials and path. Success gives the status
  ''' code with empty text; failure gives -1 with the exception message. Unlike the transfer
  ''' threads, it does not check _AnnulerTransfert before raising ResultatCommande.
  ''' </summary>
  Private Sub ThreadTesterConnexion()
    ' Connexion FTP
    Dim CodeRetour As Integer
    Dim ReponseServeur As String
    Try
      Dim ConnexionFtp As FtpWebRequest = CreerConnexion(_RepertoireDistant)
      ConnexionFtp.Method = WebRequestMethods.Ftp.ListDirectory
      Dim ftpResponse As FtpWebResponse = ConnexionFtp.GetResponse()
      CodeRetour = ftpResponse.StatusCode
      ReponseServeur = ""
      ftpResponse.Close()
    Catch ex As Exception
      TraceApp.Ecrire(ex)
      CodeRetour = -1
      ReponseServeur = ex.Message
    End Try
    _ConnexionEnCours = False
    RaiseEvent ResultatCommande(CodeRetour, ReponseServeur)
  End Sub

  ''' <summary>
  ''' The flag lets the copy loops stop after their current buffer. If the thread is still alive
  ''' after 2000 ms, Abort raises ThreadAbortException in it. The final Join then waits for its
  ''' Catch and Finally blocks to run.
  ''' </summary>
  Public Sub FermerConnexion()
    If Not _MonThreadFtp Is Nothing AndAlso _MonThreadFtp.IsAlive = True Then
      _AnnulerTransfert = True
      ' On essaie de fermer normalement
      If _MonThreadFtp.Join(2000) = False Then
        ' On force la fermeture du transfert
        _MonThreadFtp.Abort()
        ' On attend la fin du thread
        _MonThreadFtp.Join()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Returns the directory's entries as FtpInfoFichier objects. If the request fails or is
  ''' cancelled, it returns an empty array, so callers go on as if the directory were empty; an
  ''' upload will then not delete existing files before renaming.
  ''' </summary>
  Private Function ListerFichiers(RepertoireDistant As String, ModeDetail As Boolean) As FtpInfoFichier()
    ' Connexion FTP
    Dim OctetsLus As Integer = 0, x As Integer
    Dim sbReponseServeur As New StringBuilder()
    Dim lisFichiers As New List(Of FtpInfoFichier)
    Dim Buffer() As Byte = New Byte(TAILLE_BUFFER - 1) {}
    Dim InfoFichiers As String()
    Dim ConnexionFtp As FtpWebRequest
    Dim ftpResponse As FtpWebResponse = Nothing
    Dim StreamRetour As Stream
    Try
      ConnexionFtp = CreerConnexion(RepertoireDistant)
      If (ModeDetail = False) Then
        ConnexionFtp.Method = WebRequestMethods.Ftp.ListDirectory ' Chercher uniquement dans le bon répertoire
      Else
        ConnexionFtp.Method = WebRequestMethods.Ftp.ListDirectoryDetails  ' Afficher les informations détaillées
      End If
      ftpResponse = ConnexionFtp.GetResponse()
      StreamRetour = ftpResponse.GetResponseStream()
      OctetsLus = StreamRetour.Read(Buffer, 0, Buffer.Length)
      Do While OctetsLus <> 0
        ' Each chunk is decoded with Encoding.Default as it arrives and appended to the full text.
        sbReponseServeur = sbReponseServeur.Append(Encoding.Default.GetString(Buffer, 0, OctetsLus))
        If (_AnnulerTransfert = True) Then
          Exit Do ' Interrompre immédiatement le téléchargement du fichier
        End If
        OctetsLus = StreamRetour.Read(Buffer, 0, Buffer.Length)
      Loop
      StreamRetour.Close()
      ftpResponse.Close()
    Catch ex As Exception
      TraceApp.Ecrire(ex)
      If Not ftpResponse Is Nothing Then ftpResponse.Close()
      ' Retourner un tableau vide en cas d'erreur
      Return lisFichiers.ToArray()
    End Try
    ' Vérifier si le téléchargement a été annulé.
    If (_AnnulerTransfert = False) Then
      ' Interpréter la réponse du serveur FTP
      InfoFichiers = sbReponseServeur.ToString().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
      ' Lines are split on CRLF with blank lines dropped, so a listing separated by LF alone stays
      ' a single entry. Lines ending in "." are skipped; this includes "." and "..".
      For x = 0 To InfoFichiers.Length - 1
        ' Lister uniquement les fichiers (pas les répertoires)
        If (InfoFichiers(x).EndsWith(".") = False) Then
          ' FtpInfoFichier is built from the directory and the raw line, and holds the full path
          ' and size used elsewhere.
          lisFichiers.Add(New FtpInfoFichier(RepertoireDistant, InfoFichiers(x)))
        End If
      Next
    End If
    ' Retourner un tableau des fichiers avec leurs informations selon le mode détaillé ou pas
    Return lisFichiers.ToArray()
  End Function

  ''' <summary>
  ''' Linear search that returns the first index whose FichierComplet matches exactly, or -1. The
  ''' comparison is ordinal and case-sensitive, so "/in/A.txt" does not match "/in/a.txt".
  ''' </summary>
  Private Function RechercheIndexFtpInfoFichier(InfoFichiers As List(Of FtpInfoFichier), FichierComplet As String) As Integer
    For x = 0 To InfoFichiers.Count - 1
      If (String.CompareOrdinal(FichierComplet, InfoFichiers(x).FichierComplet) = 0) Then
        Return x
      End If
    Next
    Return -1
  End Function

#End Region


End Class
End Namespace
