Option Strict On

Imports System.IO
Imports System.Net
Imports System.Text

Imports Syvivex.Fonctions

Namespace Fonctions
''' <summary>
''' Holds one request at a time: each Requete call overwrites the shared members, so a second call
''' during a transfer changes what the running one reads. In asynchronous mode the events are raised
''' on a thread pool thread, not on the UI thread.
''' </summary>
Public Class HTTP
  '    Classe           | Description
  ' HttpWebRequest      | Lorsque la méthode GetResponse est appliquée à un objet HttpWebRequest, le transfert est exécuté et le résultat est renvoyé sous la forme d’un objet HttpWebResponse.
  '                   | Les objets HttpWebRequest peuvent traiter les requêtes de type Get (spécifiées par la propriété Method) et Post (spécifiées par la propriété Method) autres que GET.
  '                   | Le cas échéant, la requête est envoyée avec un en-tête d’agent HTTP de valeur égale à la propriété UserAgent.
  '                   | L’en-tête d’agent HTTP ne doit pas être considéré comme un identificateur unique, mais comme une chaîne pouvant être explorée à l’aide d’expressions régulières pour obtenir la version et le type de plateforme d’un agent utilisateur, comme un navigateur Web ou Telnet.
  '                   | La propriété Accept enregistre le type de la réponse acceptée par le client. La propriété Accept ne permet d’accéder qu’à la zone de contenu de l’en-tête Accept. Tout autre en-tête contenant le mot-clé Accept est ignoré à l’envoi de la requête HTTP.
  '                   | La classe HttpWebRequest est abstraite et ne peut pas être directement instanciée à l’aide d’un constructeur. Le constructeur par défaut HttpWebRequest applique tous les paramètres par défaut nécessaires pour que le cas d’utilisation le plus courant fonctionne correctement. La classe WebRequest avertit des instances de l’URI.
  ' HttpWebResponse     | En demandant des ressources Internet au moyen d’un identificateur URI (Uniform Resource Identifier) HTTP (Hypertext Transfer Protocol), la classe HttpWebResponse vous permet de manipuler le flux contenant les données de réponse de la ressource demandée.
  '                   | Cette implémentation de la classe WebResponse repose sur le protocole HTTP : elle ne prend pas en charge un protocole de fichier.
  '                   | Une instance de la classe HttpWebResponse est créée en appelant la méthode GetResponse d’une classe HttpWebRequest pour demander des ressources Internet au moyen d’un identificateur URI HTTP.
  '                   | Pour accéder aux données de réponse, appelez la méthode GetResponseStream pour obtenir un flux de données. Le flux peut être traité ou filtré par les sous-classes par le biais des méthodes ReadXXX remplacées par ces sous-classes.
  '                   | Remarque : Tous les en-têtes contenus dans un objet HttpWebResponse sont accessibles via la collection Headers, indépendamment des propriétés génériques exposées directement dans la classe WebResponse. Il s’agit notamment des propriétés Server, Date, Last-Modified et Content-Length.

  Private Const TAILLE_BUFFER As Integer = 1024 * 1

  ''' <summary>
  ''' Objet retourné après l'exécution d'une requête HTTP.
  ''' </summary>
  Public Class ResultatEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' URL de la requête.
    ''' </summary>
    Public Url As String = ""

    ''' <summary>
    ''' Méthode de la requête.
    ''' </summary>
    Public Methode As String = ""

    ''' <summary>
    ''' Code retourné du serveur. Le code est uniquement retourné lorsque le transfert est terminé par le serveur. Null si le transfert est annulé en cours de route.
    ''' </summary>
    Public Code As Net.HttpStatusCode? = Nothing

    ''' <summary>
    ''' Réponse retounée par le serveur sous forme d'une chaine de caractères. Vide si la réponse a été retournée directement dans un fichier, ou bien si la transmission n'est pas terminée.
    ''' </summary>
    Public Reponse As String = ""

    ''' <summary>
    ''' Si le transfert a été annulé par la classe parent.
    ''' </summary>
    Public TransfertAnnule As Boolean = False

    ''' <summary>
    ''' Constructeur par défaut.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Constructeur par défaut avec initialisation.
    ''' </summary>
    Public Sub New(ByVal Url As String, ByVal Methode As String)
      Me.Url = Url
      Me.Methode = Methode
    End Sub
  End Class


  ''' <summary>
  ''' Pourcentage only takes values in steps of 10 (0, 10, …, 100) because Progression rounds to one
  ''' decimal before raising the event.
  ''' </summary>
  Public Class ProgressionEventArgs
    Inherits EventArgs

    Private _Pourcentage As Integer
    Public ReadOnly Property Pourcentage() As Integer
      Get
        Return _Pourcentage
      End Get
    End Property

    Public Sub New(ByVal Pourcentage As Integer)
      _Pourcentage = Pourcentage
    End Sub
  End Class

  Public Delegate Sub ProgressionTransfertEventHandler(ByVal Sender As Object, ByVal e As ProgressionEventArgs)

  Public Delegate Sub TransfertTerminerEventHandler(ByVal Sender As Object, ByVal e As ResultatEventArgs)


#Region "Membres"

  ' Propriétés temporaires de la requête.
  Private _Url As String = ""
  Private _Methode As String = "GET"
  Private _Donnees As Byte() = Nothing ' Données attachés au corps de la requête.
  Private _FichierReponse As String = Nothing ' Fichier réceptionnant directement la réponse du serveur.
  Private _FichierDonnees As String = Nothing ' Fichier attaché au corps de la requête.

  ' Propriétés de configuration de la requête.
  Private _TempsAttenteMax As Integer = 10000
  ''' <summary>
  ''' An empty value is still assigned to Requete.Accept on every request.
  ''' </summary>
  Private _EnteteAccept As String = ""
  Private _EnteteContentType As String = "" ' application/x-www-form-urlencoded
  Private _EnteteAutorisation As String = "" ' Basic xxx
  ''' <summary>
  ''' Also sets the minimum size of each chunk written to the request body or read from the
  ''' response.
  ''' </summary>
  Private _TailleBuffer As Integer = TAILLE_BUFFER

  Private _Asynchrone As Boolean = False

  Private _AnnulerTransfert As Boolean = False

  ' Propriétés en lecture seule.
  Private _TransfertEnCours As Boolean = False
  Private _Progression As Integer = 0

#End Region


  Public Event ProgressionTransfert As ProgressionTransfertEventHandler
  Public Event TransfertTerminer As TransfertTerminerEventHandler

#Region "Propriétés"

  ''' <summary>
  ''' Temps d'attente maximum pour recevoir la réponse du serveur.
  ''' </summary>
  Public Property TempsAttenteMax As Integer
    Get
      Return _TempsAttenteMax
    End Get
    Set(ByVal value As Integer)
      _TempsAttenteMax = value
    End Set
  End Property

  ''' <summary>
  ''' Types MIME que l'agent utilisateur acceptera en réponse de la ressource Internet.
  ''' </summary>
  Public Property EnteteAccept As String
    Get
      Return _EnteteAccept
    End Get
    Set(ByVal Value As String)
      _EnteteAccept = Value
    End Set
  End Property

  ''' <summary>
  ''' Valeur de la ligne Content-Type dans l'en-tête HTTP.
  ''' </summary>
  Public Property EnteteContentType As String
    Get
      Return _EnteteContentType
    End Get
    Set(ByVal Value As String)
      _EnteteContentType = Value
    End Set
  End Property

  ''' <summary>
  ''' Valeur de la ligne Authorization dans l'en-tête HTTP. Vaut "Basic xxx" pour une authentification de base64 (Username:Password) .
  ''' </summary>
  Public Property EnteteAutorisation As String
    Get
      Return _EnteteAutorisation
    End Get
    Set(ByVal Value As String)
      _EnteteAutorisation = Value
    End Set
  End Property

  ''' <summary>
  ''' Taille du buffer utilisé pour envoyer les données lorsque le paramètre DonneesAEnvoyerFichier est évalué, et lorsque la réponse est traitée par bloc.
  ''' </summary>
  Public Property TailleBuffer As Integer
    Get
      Return _TailleBuffer
    End Get
    Set(ByVal value As Integer)
      ' Values below 256 are raised to 256. The buffer is allocated when a request starts, so a
      ' change made during a transfer applies only to the next one.
      If value >= 256 Then
        _TailleBuffer = value
      Else
        _TailleBuffer = 256
      End If
    End Set
  End Property

  ''' <summary>
  ''' Indique si un transfert est en cours.
  ''' </summary>
  Public ReadOnly Property TransfertEnCours As Boolean
    Get
      Return _TransfertEnCours
    End Get
  End Property

  ''' <summary>
  ''' Progression du transfert de 0.00 à 1.00.
  ''' </summary>
  Private WriteOnly Property Progression As Double
    Set(ByVal Value As Double)
      ' Converts the 0.0 to 1.0 ratio to a percentage rounded to the nearest tenth. For example,
      ' 0.456 rounds to 0.5 and gives 50. Math.Round rounds midpoints to even by default, so 0.25
      ' gives 20.
      Dim Pourcentage As Integer

      ' Elimine les décimales inutiles et insignifiantes. Affaiblit la sollicitation avec des déclenchements trop fréquents.
      Pourcentage = CInt(Math.Round(Value, 1) * 100)

      ' The event fires only when the tenth changes, so a long transfer raises at most 11 distinct
      ' values instead of one per chunk.
      If _Progression <> Pourcentage Then
        _Progression = Pourcentage
        RaiseEvent ProgressionTransfert(Me, New ProgressionEventArgs(_Progression))
      End If
    End Set
  End Property

  ''' <summary>
  ''' Indique si le transfert et synchrone ou asynchrone.
  ''' </summary>
  Public Property Asynchrone As Boolean
    Get
      Return _Asynchrone
    End Get
    Set(ByVal Value As Boolean)
      _Asynchrone = Value
    End Set
  End Property

#End Region


#Region "Constructeurs"

  ''' <summary>
  ''' Constructeur par défaut.
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Constructeur avec initialisation du mode asynchrone.
  ''' </summary>
  Public Sub New(Asynchrone As Boolean)
    _Asynchrone = Asynchrone
  End Sub

#End Region


#Region "Methodes"

  ''' <summary>
  ''' Exécuter la requête.
  ''' </summary>
  Public Sub Requete(Methode As String, Url As String)
    ' Each overload resets the members it does not take, so data or files from a previous call are
    ' never reused.
    _Methode = Methode
    _Url = Url
    _Donnees = Nothing
    _FichierReponse = Nothing
    _FichierDonnees = Nothing
    ExecuterRequete()
  End Sub

  Public Sub Requete(Methode As String, Url As String, Donnees() As Byte)
    _Methode = Methode
    _Url = Url
    _Donnees = Donnees
    _FichierReponse = Nothing
    _FichierDonnees = Nothing
    ExecuterRequete()
  End Sub

  Public Sub Requete(Methode As String, Url As String, FichierReponse As String)
    _Methode = Methode
    _Url = Url
    _Donnees = Nothing
    _FichierReponse = FichierReponse
    _FichierDonnees = Nothing
    ExecuterRequete()
  End Sub

  Public Sub Requete(Methode As String, Url As String, FichierReponse As String, Donnees() As Byte)
    _Methode = Methode
    _Url = Url
    _Donnees = Donnees
    _FichierReponse = FichierReponse
    _FichierDonnees = Nothing
    ExecuterRequete()
  End Sub

  ''' <summary>
  ''' A POST built with this overload streams the body from FichierDonnees and writes the response
  ''' to FichierReponse.
  ''' </summary>
  Public Sub Requete(Methode As String, Url As String, FichierReponse As String, FichierDonnees As String)
    _Methode = Methode
    _Url = Url
    _Donnees = Nothing
    _FichierReponse = FichierReponse
    _FichierDonnees = FichierDonnees
    ExecuterRequete()
  End Sub

  ''' <summary>
  ''' Exécuter la requête. Appelle les sous-méthodes pour traiter le résultat en mode synchrone ou asynchrone.
  ''' </summary>
  Private Sub ExecuterRequete()
    ' Set before queueing, so TransfertEnCours is already True when Requete returns in
    ' asynchronous mode. In synchronous mode Requete returns only after TransfertTerminer has been
    ' raised. A cancellation asked for an earlier request does not carry over to this one, nor
    ' does its progress.
    _AnnulerTransfert = False
    _Progression = 0
    _TransfertEnCours = True
    If Not _Asynchrone Then
      ExecuterRequete(Nothing)
    Else
      ' The Object overload matches WaitCallback. Its state argument is not used.
      System.Threading.ThreadPool.QueueUserWorkItem(AddressOf ExecuterRequete)
    End If
  End Sub

  ''' <summary>
  ''' Exécuter la requête. Traite le transfert de la requête et réception de la réponse. Utilise les propriétés de la class ainsi que les membres temporaires pour configurer et exécuter la requête.
  ''' </summary>
  Private Sub ExecuterRequete(ByVal Parametre As Object)
    Dim Requete As Net.HttpWebRequest = Nothing ' Requete authentifiée à partir de l'adresse URL du site.
    Dim Reponse As Net.HttpWebResponse = Nothing ' Réponse obtenue par le serveur du site.
    Dim FluxDonneesEnvoyees As Stream = Nothing ' Requete en écriture du flux des données à envoyer au serveur.
    Dim FluxReponse As Stream = Nothing ' Fichier du flux des données reçues du serveur.
    Dim FichierReponse As FileStream = Nothing ' Fichier en écriture de la réponse obtenue du serveur.
    Dim FichierDonnees As FileStream = Nothing
    Dim Texte As StringBuilder = Nothing
    Dim Decodeur As Decoder = Encoding.UTF8.GetDecoder() ' Garde un caractère coupé entre deux blocs.

    Dim Resultat As New ResultatEventArgs(_Url, _Methode) ' Résultat retourné par la méthode du transfert.

    Dim Buffer(_TailleBuffer - 1) As Byte
    Dim Caracteres(Encoding.UTF8.GetMaxCharCount(_TailleBuffer) - 1) As Char
    Dim Position As Integer
    Dim Lu As Integer
    Dim Ecrire As Integer
    Dim TailleTotale As Integer

    Try
      If _FichierReponse IsNot Nothing Then
        ' Created, and truncated if it exists, before the request is sent, so the file exists even
        ' when the request fails. FileShare.Read lets other readers open it during the download.
        FichierReponse = New FileStream(_FichierReponse, FileMode.Create, FileAccess.Write, FileShare.Read)
      End If

      Requete = CType(WebRequest.Create(_Url), HttpWebRequest)

      ' Charge les propriétés de connexion du site comme le temps d'attente maximum.
      Requete.Timeout = _TempsAttenteMax

      ' Charge le type MIME accepté.
      Requete.Accept = _EnteteAccept

      ' Charge l'entête authorization avec l'authentification d'accès en base-64 Base64(Username:Authorization).
      If _EnteteAutorisation <> "" Then
        ' The "Name: value" form of Headers.Add splits the string at the colon.
        Requete.Headers.Add("Authorization: " & _EnteteAutorisation)
      End If

      ' Charge le type la méthode utilisée GET ou POST.
      Requete.Method = _Methode

      ' Only "POST" sends a body. For any other method, Donnees and FichierDonnees are ignored.
      If Requete.Method = "POST" Then
        ' Charge le type de données à envoyer.
        Requete.ContentType = _EnteteContentType

        ' Récupère le flux des données à envoyer au serveur.
        TailleTotale = 0

        ' Without bytes, the file path is used. A POST with neither makes FileStream throw, the
        ' exception is swallowed, and Code stays Nothing.
        If _Donnees IsNot Nothing Then
          ' Envoie les données en byte.
          Requete.ContentLength = _Donnees.Length
          FluxDonneesEnvoyees = Requete.GetRequestStream()

          ' Envoie les données par bloc et avertit la méthode appelante du pourcentage envoye. Permet d'annuler le transfert une fois lancé par le programme appelant.
          Position = 0
          Do While Position < _Donnees.Length
            ' Chunk size is the smaller of the remaining bytes and the buffer. For example, 2500
            ' bytes with a 1024-byte buffer are sent as 1024, 1024 and 452.
            Ecrire = Math.Min(_Donnees.Length - Position, _TailleBuffer)
            FluxDonneesEnvoyees.Write(_Donnees, Position, Ecrire)
            Position = Position + Ecrire

            TailleTotale += Ecrire
            Me.Progression = TailleTotale / _Donnees.Length

            ' Cancellation is checked only between chunks, so the chunk already written is not
            ' undone.
            If _AnnulerTransfert = True Then
              Exit Do
            End If
          Loop
        Else
          ' Envoie le fichier des données par bloc et avertit la méthode appelante du pourcentage envoyé. Permet d'annuler le transfert une fois lancé par le programme appelant.
          FichierDonnees = New FileStream(_FichierDonnees, FileMode.Open, FileAccess.Read, FileShare.Read)

          ' Envoie les données en byte.
          Requete.ContentLength = FichierDonnees.Length
          FluxDonneesEnvoyees = Requete.GetRequestStream()

          Ecrire = FichierDonnees.Read(Buffer, 0, Buffer.Length)
          Do While Ecrire <> 0
            FluxDonneesEnvoyees.Write(Buffer, 0, Ecrire)

            TailleTotale += Ecrire
            Me.Progression = TailleTotale / FichierDonnees.Length

            If _AnnulerTransfert = True Then
              Exit Do
            End If

            Ecrire = FichierDonnees.Read(Buffer, 0, Buffer.Length)
          Loop
        End If

        ' Closing the request stream ends the body before GetResponse waits for the server.
        If FluxDonneesEnvoyees IsNot Nothing Then FluxDonneesEnvoyees.Close()
        FluxDonneesEnvoyees = Nothing
      End If

      ' After a cancellation the server response is never requested, so Code stays Nothing.
      If _AnnulerTransfert = False Then
        ' Execute la réponse et attente de la réception par le serveur de l'entête de réponse.
        Reponse = ObtenirReponseServeur(Requete)

        ' Récupère l'entête et les données de la réponse envoyée par le serveur.
        If Reponse IsNot Nothing Then
          Resultat.Code = Reponse.StatusCode ' Code d'erreur du serveur.

          ' ContentLength is -1 when the server sends no length, for example with chunked
          ' encoding. The body is still read; only a declared length of 0 skips it.
          If Reponse.ContentLength <> 0 Then
            ' Récupère le flux contenant la réponse du serveur.
            FluxReponse = Reponse.GetResponseStream()

            TailleTotale = 0
            Lu = FluxReponse.Read(Buffer, 0, Buffer.Length)

            Do While Lu <> 0
              ' Sauvegarde le contenu du buffer de la réponse dans le fichier.
              If FichierReponse Is Nothing Then
                ' Sauvegarde le buffer dans une chaine de caractères.
                If Texte Is Nothing Then
                  Texte = New StringBuilder(Lu)
                End If
                ' Each chunk is decoded as UTF-8 and appended to the text; a character split
                ' between two chunks is completed by the next one.
                Texte.Append(Caracteres, 0, Decodeur.GetChars(Buffer, 0, Lu, Caracteres, 0))
              Else
                ' Sauvegarde le buffer dans un fichier.
                FichierReponse.Write(Buffer, 0, Lu)
              End If

              ' Notifie la progression du téléchargement.
              TailleTotale += Lu
              ' Progress is reported only when the length is known. Otherwise the loop reads to
              ' the end without events.
              If Reponse.ContentLength > 0 Then
                Me.Progression = TailleTotale / Reponse.ContentLength
              End If

              ' Annule le transfert si la méthode appelante en a fait la demande.
              If _AnnulerTransfert = True Then
                Exit Do
              End If

              ' Lis la réponse du buffer.
              Lu = FluxReponse.Read(Buffer, 0, Buffer.Length)
            Loop

            ' Si le buffer n'est pas téléchargée dans un fichier, retourne la réponse.
            If (_AnnulerTransfert = False) AndAlso (Texte IsNot Nothing) Then
              Texte.Append(Caracteres, 0, Decodeur.GetChars(Buffer, 0, 0, Caracteres, 0, True))
              Resultat.Reponse = Texte.ToString()
            End If
          End If
        End If
      End If
    Catch Ex As Exception
      ' A transfer that failed did not end at the server: no code is returned, and the error is
      ' traced.
      Resultat.Code = Nothing
      TraceApp.Ecrire(Ex)
    Finally
      ' Libère tout.
      If FichierReponse IsNot Nothing Then
        Try
          FichierReponse.Close()
        Catch Ex As Exception
          ' The last write of the response file failed: the transfer failed as well.
          Resultat.Code = Nothing
          TraceApp.Ecrire(Ex)
        End Try
      End If
      FichierReponse = Nothing

      If FichierDonnees IsNot Nothing Then
        FichierDonnees.Close()
      End If
      FichierDonnees = Nothing

      If FluxDonneesEnvoyees IsNot Nothing Then
        FluxDonneesEnvoyees.Close()
      End If
      FluxDonneesEnvoyees = Nothing

      If FluxReponse IsNot Nothing Then
        FluxReponse.Close()
      End If
      FluxReponse = Nothing

      If Reponse IsNot Nothing Then
        Reponse.Close()
      End If
      Reponse = Nothing
    End Try

    ' Raised after the Finally block, so every stream and the response file are closed when
    ' handlers run. TransfertEnCours is still True inside the handlers.
    Resultat.TransfertAnnule = _AnnulerTransfert
    RaiseEvent TransfertTerminer(Me, Resultat)
    _TransfertEnCours = False
  End Sub

  ''' <summary>
  ''' Retourne la réponse du serveur. Peut retourner une exception s'il existe une erreur dans le traitement de la réponse.
  ''' </summary>
  Private Function ObtenirReponseServeur(ByVal HttpRequest As Net.HttpWebRequest) As Net.HttpWebResponse
    ' Returns Nothing for failures without an HTTP answer, such as a timeout, a DNS error or a
    ' refused connection. All exceptions are absorbed here.
    Dim Reponse As Net.HttpWebResponse = Nothing

    Try
      ' Exécute la requête HTTP.
      Reponse = DirectCast(HttpRequest.GetResponse(), HttpWebResponse)
    Catch Ex As WebException
      ' Si la réponse est quand même retournée avec ou sans erreur du serveur.
      If Ex.Response IsNot Nothing Then
        Reponse = DirectCast(Ex.Response, HttpWebResponse)
      End If
    Catch Ex As Exception
      ' Si un autre type d'erreur se produit dans le traitement, comme le code n'est pas retourné.
    End Try

    Return Reponse
  End Function

  ''' <summary>
  ''' Annuler le transfert.
  ''' </summary>
  Public Sub AnnulerTransfert()
    ' Only raises a flag. It is read between chunks, so it cannot interrupt a GetResponse call
    ' that is waiting up to TempsAttenteMax milliseconds (10000 by default, that is 10 s).
    _AnnulerTransfert = True
  End Sub

#End Region

End Class
End Namespace
