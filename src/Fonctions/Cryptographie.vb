Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Fonctions

''' <summary>
''' Fonction de cryptographie et de hachage
''' </summary>
Public Class Cryptographie

    ''' <summary>
    ''' Crypte un texte à l'aide de l'agorithme de Rijndael
    ''' </summary>
    ''' <param name="Octets"></param>
    ''' <param name="Cle"></param>
    ''' <param name="IV"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CryptageRijndael(ByVal Octets() As Byte, ByVal Cle() As Byte, ByVal IV() As Byte) As Byte()

        ' Uses the RijndaelManaged defaults: a 128-bit block, CBC mode and PKCS7 padding.
        Dim Stream As MemoryStream = Nothing
        Dim Crypto As CryptoStream = Nothing
        Dim Managed As RijndaelManaged = Nothing

        Try

            'Création de l'objet RijndaelManaged
            Managed = New RijndaelManaged()

            'Configurer pour utiliser la clé et le vecteur d'initialisation
            Managed.Key = Cle
            ' Cle must be 16, 24 or 32 bytes and IV must be 16 bytes; otherwise these assignments
            ' throw CryptographicException.
            Managed.IV = IV

            'Création des streams de génération
            Stream = New MemoryStream()
            ' The output length is the input rounded up to the next multiple of 16, with a full
            ' extra block when the input is already a multiple. For example, 20 bytes give 32 and
            ' 32 bytes give 48.
            Crypto = New CryptoStream(Stream, Managed.CreateEncryptor, CryptoStreamMode.Write)

            'Ecrire dans le stream
            Crypto.Write(Octets, 0, Octets.Length)

            '"Vidage" du stream
            Crypto.FlushFinalBlock()

            'Retourne le tableau
            Return Stream.ToArray()

        Finally
            'Libérer les ressources
            If Crypto IsNot Nothing Then Crypto.Close()
            ' ToArray was evaluated before Finally runs, so closing the streams here does not
            ' affect the returned array.
            If Stream IsNot Nothing Then Stream.Close()
            ' Clear releases the key material held by the algorithm object.
            If Managed IsNot Nothing Then Managed.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Décrypte un texte à l'aide de l'agorithme de Rijndael
    ''' </summary>
    ''' <param name="OctetsCrypt"></param>
    ''' <param name="Cle"></param>
    ''' <param name="IV"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DecryptageRijndael(ByVal OctetsCrypt() As Byte, ByVal Cle() As Byte, ByVal IV() As Byte) As Byte()

        Dim Stream As MemoryStream = Nothing
        Dim Crypto As CryptoStream = Nothing
        Dim Managed As RijndaelManaged = Nothing
        ' Padding only removes bytes, so the plaintext is never longer than the ciphertext and a
        ' buffer of that size is large enough.
        Dim Octets() As Byte
        Dim Longueur As Integer

        Try

            'Création de l'objet RijndaelManaged
            Managed = New RijndaelManaged()

            'Configurer pour utiliser la clé et le vecteur d'initialisation
            Managed.Key = Cle
            Managed.IV = IV

            'Création des streams de génération
            Stream = New MemoryStream(OctetsCrypt)
            ' A wrong key or IV normally fails the PKCS7 padding check and raises
            ' CryptographicException from Read. The Finally block still releases the objects, and
            ' nothing is returned.
            Crypto = New CryptoStream(Stream, Managed.CreateDecryptor, CryptoStreamMode.Read)

            'Création d'un tableau intermédiaire
            ReDim Octets(OctetsCrypt.Length - 1)

            'Lire les octets d'une longueur inconnue
            Longueur = Crypto.Read(Octets, 0, Octets.Length)

            'Vérification
            If Longueur <> Octets.Length Then
                'Redimensionnement
                ReDim Preserve Octets(Longueur - 1)
            End If

        Finally
            'Libérer les ressources
            If Crypto IsNot Nothing Then Crypto.Close()
            If Stream IsNot Nothing Then Stream.Close()
            If Managed IsNot Nothing Then Managed.Clear()
        End Try

        ' This line is reached only when no exception was raised, and Octets then holds exactly
        ' the bytes that were read.
        Return Octets

    End Function

    ''' <summary>
    ''' Calcul le hachage SHA-256 d'un texte
    ''' </summary>
    ''' <param name="Texte"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CalculerHachageSHA256(ByVal Texte As String) As String

        'Calcul du hashage du mot de passe
        Dim Managed As New SHA256Managed()
        ' The text is hashed as UTF-8, and Nothing makes GetBytes throw.
        Dim Hache() As Byte = Managed.ComputeHash(Encoding.UTF8.GetBytes(Texte))
        Managed.Clear()

        ' BitConverter gives "AB-CD-..." pairs, and removing the dashes leaves 64 uppercase hex
        ' characters for SHA-256.
        Return BitConverter.ToString(Hache).Replace("-", "")

    End Function

    ''' <summary>
    ''' Calcul le hachage MD5 d'un texte
    ''' </summary>
    ''' <param name="Texte"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CalculerHachageMD5(ByVal Texte As String) As String

        'Calcul du hashage du mot de passe
        Dim Managed As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
        Dim Hache() As Byte = Managed.ComputeHash(Encoding.UTF8.GetBytes(Texte))
        Managed.Clear()

        ' Uses the same format as the SHA-256 hash, with 32 characters for MD5. The digest code
        ' lowercases the result.
        Return BitConverter.ToString(Hache).Replace("-", "")

    End Function

    ''' <summary>
    ''' Calcul l'authentification HTTP à partir d'informations
    ''' </summary>
    ''' <param name="Authentification"></param>
    ''' <remarks></remarks>
    Public Shared Sub CalculerAuthentificationHttp(ByVal Authentification As Authentification)

        ' Builds the HTTP digest response. Every hash is lowercased because the digest values are
        ' compared as lowercase hex. This fills Authentification.response, which ToString then
        ' writes.
        Dim Ha1 As String
        Dim Ha1Session As String
        Dim Ha2 As String
        Dim Retour As String

        'HA1
        Ha1 = CalculerHachageMD5(Authentification.username & ":" & Authentification.realm & ":" & Authentification.password).ToLowerInvariant

        'HA1 sess
        If Authentification.algorithm = "MD5-sess" Then
            ' With "MD5-sess" the session key also takes in the server nonce and this instance's
            ' cnonce, so the cnonce must be the same one later written in the header.
            Ha1Session = CalculerHachageMD5(Ha1 & ":" & Authentification.nonce & ":" & Authentification.cnonce).ToLowerInvariant()
        Else
            Ha1Session = Ha1
        End If

        'HA2
        If Authentification.qop = "auth-int" Then
            ' Integrity protection hashes the request body into HA2.
            Retour = Authentification.method & ":" & Authentification.uri & ":" & CalculerHachageMD5(Authentification.body).ToLowerInvariant()
        Else
            Retour = Authentification.method & ":" & Authentification.uri
        End If
        Ha2 = CalculerHachageMD5(Retour).ToLowerInvariant()

        'Retour
        If Authentification.qop = "auth" Or Authentification.qop = "auth-int" Then
            ' With qop set, the nonce count and cnonce enter the hash. ToString writes the same
            ' nonceCount string as nc=, so both must stay identical.
            Retour = Ha1Session & ":" & Authentification.nonce & ":" & Authentification.nonceCount & ":" & Authentification.cnonce & ":" & Authentification.qop & ":" & Ha2
        Else
            ' Without qop, only HA1, the nonce and HA2 are combined.
            Retour = Ha1Session & ":" & Authentification.nonce & ":" & Ha2
        End If

        'Hachage MD5 
        Authentification.response = CalculerHachageMD5(Retour).ToLowerInvariant()

    End Sub


End Class

#Region "Authentification"

''' <summary>
''' Classe permettant de définir une informations d'authentification
''' </summary>
Public Class Authentification

    ''' <summary>
    ''' Enumération des différents modes d'authentifications
    ''' </summary>
    Public Enum EnumModeAuthentification
        ''' <summary>
        ''' Basic
        ''' </summary>
        Basic
        ''' <summary>
        ''' Digest
        ''' </summary>
        Digest
    End Enum

    Public username As String = ""                              'Login
    Public password As String = ""                              'Mot de passe
    Public method As String = ""                                'Méthode
    Public uri As String = ""                                   'Chemin (GET /path/to/method?param1=x&param2=y HTTP/1.1)
    Public realm As String = ""                                 'reçu du serveur
    Public nonce As String = ""                                 'reçu du serveur
    Public algorithm As String = ""                             'reçu du serveur
    Public qop As String = ""                                   'reçu du serveur
    Public response As String = ""                              'Hash
    Public body As String = ""                                  'Corps de la requête (qop auth-int)
    ''' <summary>
    ''' Each instance gets a new 32-character hex cnonce, taken from a GUID with its dashes removed.
    ''' </summary>
    Public cnonce As String = Guid.NewGuid.ToString.Replace("-", "")
    ''' <summary>
    ''' "00000001" is the count for the first request made with a given nonce.
    ''' </summary>
    Public nonceCount As String = "00000001"
    Public ModeAuthentification As EnumModeAuthentification = EnumModeAuthentification.Digest


    Overrides Function ToString() As String

        Dim Retour As String

        ' Only Digest builds a header; Basic returns an empty string.
        If ModeAuthentification = EnumModeAuthentification.Digest Then
            Retour = "Authorization: Digest " & _
                     "username=""" & Me.username & """" & _
                     ",realm=""" & Me.realm & """" & _
                     ",nonce=""" & Me.nonce & """" & _
                     ",uri=""" & Me.uri & """"

            ' algorithm is written only when it is set; cnonce, nc and qop are written only when
            ' qop is set.
            If Me.algorithm <> "" Then
                Retour = Retour & ",algorithm=""" & Me.algorithm & """"
            End If

            If Me.qop <> "" Then
                ' nc is written without quotes, unlike the other values.
                Retour = Retour & ",cnonce=""" & Me.cnonce & """" & _
                                  ",nc=" & Me.nonceCount
                Retour = Retour & ",qop=""" & Me.qop & """"
            End If

            ' response must be filled by CalculerAuthentificationHttp first; otherwise it is
            ' written empty.
            Retour = Retour & ",response=""" & Me.response & """"
        Else
            Retour = ""
        End If

        Return Retour

    End Function

End Class

#End Region


End Namespace
