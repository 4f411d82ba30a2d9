' Checks the utility modules against fixed values: CRC variants with offsets and ranges,
' compression in memory and on files, field extraction from text, time and number conversions,
' encryption round trips, hashes, HTTP digest responses, and binary and XML serialisation. Each
' check feeds known input and compares the result with a value worked out independently, or with
' the input itself after a round trip. The serialisation test also shows that an object which
' cannot be serialised leaves an existing file as it was.
Imports System.Text
Imports Syvivex.Fonctions

Public Class FonctionsTests

    <Fact>
    Public Sub CrcCheckValues()
        ' Polynomial 1021 with an all-ones start over the ASCII digits 1 to 9 gives the usual
        ' check value 29B1.
        Assert.Equal(&H29B1UI, CRC.CalculerCrc("123456789", &H1021, &HFFFF))
        ' The last argument is a start offset: 2 skips the xx prefix, so the result equals the
        ' line above.
        Assert.Equal(&H29B1UI, CRC.CalculerCrc(Encoding.ASCII.GetBytes("xx123456789"), &H1021, &HFFFF, 2))
        ' Reflected CRC-32 polynomial with an all-ones start; 340BC6D9 is CBF43926 with every bit
        ' flipped, so no final inversion is applied.
        Assert.Equal(&H340BC6D9UI, CRC.CalculerCrcInverser("123456789", &HEDB88320UI, &HFFFFFFFFUI))
        ' CRC-16/ARC (reflected &HA001, init 0) over the first nine bytes only: &HBB3D.
        Assert.Equal(&HBB3DUI, CRC.CalculerCrcInverser(Encoding.ASCII.GetBytes("123456789!!"), &HA001, 0, 0, 8))
        ' CRC-8 (poly 7, init 0): &HF4.
        Assert.Equal(&HF4UI, CRC.CalculerCrc("123456789", 7, 0))
    End Sub

    <Fact>
    Public Sub ArchiveRoundTrips()
        ' 500 copies of a 16-character phrase, 8000 bytes, repetitive enough that compression must
        ' shrink it.
        Dim Octets As Byte() = Encoding.UTF8.GetBytes(String.Concat(Enumerable.Repeat("Syvivex archive ", 500)))
        Dim Compresse As Byte() = Archive.Compresser(Octets)
        Assert.True(Compresse.Length < Octets.Length)
        Assert.Equal(Octets, Archive.Decompresser(Compresse))

        Dim Dossier As String = DossierTemporaire()
        Dim Source As String = Path.Combine(Dossier, "source.txt"), Gz As String = Path.Combine(Dossier, "source.gz"), Retour As String = Path.Combine(Dossier, "retour.txt")
        File.WriteAllBytes(Source, Octets)
        ' The file forms report success as a Boolean, and the decompressed file must equal the
        ' original bytes.
        Assert.True(Archive.Compresser(Source, Gz, 100))
        Assert.True(Archive.Decompresser(Gz, Retour))
        Assert.Equal(Octets, File.ReadAllBytes(Retour))
        ' A missing source gives False rather than an exception.
        Assert.False(Archive.Compresser(Path.Combine(Dossier, "absent"), Gz))
        ' Three bytes that are not compressed data give Nothing.
        Assert.Null(Archive.Decompresser(New Byte() {1, 2, 3}))
    End Sub

    <Fact>
    Public Sub ChaineFieldValues()
        Dim Texte As String = "Nom=[Paul] Ville=<<Lyon>> Nom=[Jean]"
        Assert.Equal("Paul", Chaine.ObtenirValeurChamp(Texte, 0, "Nom", "[", "]"))
        ' Starting at index 5 skips the first Nom, so the second field's value is found.
        Assert.Equal("Jean", Chaine.ObtenirValeurChamp(Texte, 5, "Nom", "[", "]"))
        ' Delimiters may be several characters long.
        Assert.Equal("Lyon", Chaine.ObtenirValeurChamp(Texte, 0, "Ville", "<<", ">>"))
        ' A missing field, missing delimiters or a start at the end of the text each give an empty
        ' string.
        Assert.Equal("", Chaine.ObtenirValeurChamp(Texte, 0, "Pays", "[", "]"))
        Assert.Equal("", Chaine.ObtenirValeurChamp(Texte, 0, "Nom", "{", "}"))
        Assert.Equal("", Chaine.ObtenirValeurChamp(Texte, Texte.Length, "Nom", "[", "]"))
    End Sub

    <Fact>
    Public Sub Conversions()
        Dim Duree As New TimeSpan(1, 2, 3, 4, 500)
        ' The bracketed [d]. section is printed only for a non-zero day count: 1 day gives 1.,
        ' zero days gives nothing.
        Assert.Equal("1.02:03:04.500", Conversion.TimeSpanToString(Duree, "[d].hh:mm:ss.fff"))
        Assert.Equal("02:03:04.500", Conversion.TimeSpanToString(Duree - TimeSpan.FromDays(1), "[d].hh:mm:ss.fff"))
        ' Without a day field hours are totals: 1 day 2 hours gives 26.
        Assert.Equal("26:03:04", Conversion.TimeSpanToString(Duree, "hh:mm:ss"))
        ' [h]h prints hours without zero padding.
        Assert.Equal("2:03:04", Conversion.TimeSpanToString(New TimeSpan(2, 3, 4), "[h]h:mm:ss"))
        ' The default format is hh:mm:ss.fff.
        Assert.Equal("02:03:04.000", Conversion.TimeSpanToString(New TimeSpan(2, 3, 4)))
        ' A one-digit value with a lone specifier.
        Assert.Equal("2", Conversion.TimeSpanToString(TimeSpan.FromHours(2), "[h]h"))
        Assert.Equal("1", Conversion.TimeSpanToString(TimeSpan.FromMinutes(1), "[m]m"))
        Assert.Equal("5", Conversion.TimeSpanToString(TimeSpan.FromSeconds(5), "[s]s"))

        Assert.Equal(-42, Conversion.StringToInteger("-42"))
        ' Only the first run of digits is taken, so abc123def45 gives 123; a leading minus makes
        ' it negative and no digit gives 0.
        Assert.Equal(123, Conversion.StringToInteger("abc123def45"))
        Assert.Equal(0, Conversion.StringToInteger("aucun chiffre"))
        Assert.Equal(2.56, Conversion.Tronquer(2.567, 2))
        ' Truncation goes toward zero, so -2.567 gives -2.56, not -2.57.
        Assert.Equal(-2.56, Conversion.Tronquer(-2.567, 2))
        ' A negative digit count truncates left of the point: 1234.5 becomes 1230.
        Assert.Equal(1230.0, Conversion.Tronquer(1234.5, -1), 6)
        ' BCD keeps one decimal digit per nibble: 42 hex is 4 × 10 + 2 = 42, and 59 becomes 5 × 16
        ' + 9, which is 59 hex.
        Assert.Equal(CByte(42), Conversion.BCDVersEntier(&H42))
        Assert.Equal(CByte(&H59), Conversion.EntierVersBCD(59))

        Dim Horizontal As StringAlignment, Vertical As StringAlignment
        ' The result comes back through two ByRef arguments; Bottom and Right both map to Far.
        Conversion.ContentAlignmentToStringAlignment(ContentAlignment.BottomRight, Horizontal, Vertical)
        Assert.Equal(StringAlignment.Far, Horizontal)
        Assert.Equal(StringAlignment.Far, Vertical)
        Assert.Equal(ContentAlignment.MiddleCenter, Conversion.StringAlignmentToContentAlignment(StringAlignment.Center, StringAlignment.Center))
        ' The first argument is horizontal and the second vertical, so Far with Near is TopRight.
        Assert.Equal(ContentAlignment.TopRight, Conversion.StringAlignmentToContentAlignment(StringAlignment.Far, StringAlignment.Near))
    End Sub

    <Fact>
    Public Sub CryptographyRoundTripHashesAndDigest()
        ' A 32-byte key 1 to 32 and a 16-byte IV 101 to 116, fixed so the round trip is
        ' repeatable.
        Dim Cle As Byte() = Enumerable.Range(1, 32).Select(Function(i) CByte(i)).ToArray()
        Dim IV As Byte() = Enumerable.Range(1, 16).Select(Function(i) CByte(100 + i)).ToArray()
        Dim Clair As Byte() = Encoding.UTF8.GetBytes("message à chiffrer")
        Dim Chiffre As Byte() = Cryptographie.CryptageRijndael(Clair, Cle, IV)
        Assert.NotEqual(Clair, Chiffre)
        ' Decrypting with the same key and IV must restore the plaintext exactly, two-byte à
        ' included.
        Assert.Equal(Clair, Cryptographie.DecryptageRijndael(Chiffre, Cle, IV))

        ' Digests of abc come back as upper-case hex.
        Assert.Equal("BA7816BF8F01CFEA414140DE5DAE2223B00361A396177A9CB410FF61F20015AD", Cryptographie.CalculerHachageSHA256("abc"))
        Assert.Equal("900150983CD24FB0D6963F7D28E17F72", Cryptographie.CalculerHachageMD5("abc"))

        ' The digest example of RFC 2617, section 3.5.
        Dim Digest As New Authentification With {.username = "Mufasa", .password = "Circle Of Life", .realm = "testrealm@host.com", .method = "GET",
                                                 .uri = "/dir/index.html", .nonce = "dcd98b7102dd2f0e8b11d0f600bfb0c093", .qop = "auth", .cnonce = "0a4f113b"}
        ' The call fills response in place: HA1 is MD5 of user:realm:password, HA2 of method:uri,
        ' and response of HA1:nonce:nc:cnonce:qop:HA2, as lower-case hex.
        Cryptographie.CalculerAuthentificationHttp(Digest)
        Assert.Equal("6629fae49393a05397450978507c4ef1", Digest.response)
        ' The header carries nc as eight hex digits, 00000001 for the first request.
        Assert.Contains(",nc=00000001,qop=""auth"",response=""6629fae49393a05397450978507c4ef1""", Digest.ToString())
        Assert.StartsWith("Authorization: Digest username=""Mufasa"",realm=""testrealm@host.com""", Digest.ToString())
        ' With integrity protection the request body enters HA2.
        Dim Integrite As New Authentification With {.username = "Mufasa", .password = "Circle Of Life", .realm = "testrealm@host.com", .method = "POST", .body = "a=1",
                                                    .uri = "/dir/index.html", .nonce = "dcd98b7102dd2f0e8b11d0f600bfb0c093", .qop = "auth-int", .cnonce = "0a4f113b"}
        ' With auth-int, HA2 is MD5 of method:uri:MD5(body), so the body a=1 changes the response.
        Cryptographie.CalculerAuthentificationHttp(Integrite)
        Assert.Equal("550f980f566db739dfb2622ccb708ca7", Integrite.response)
        Digest.ModeAuthentification = Authentification.EnumModeAuthentification.Basic
        ' In Basic mode ToString yields no digest header at all.
        Assert.Equal("", Digest.ToString())
    End Sub

    ''' <summary>
    ''' Serializable is needed by the binary serialiser; public fields are what the XML serialiser
    ''' writes.
    ''' </summary>
    <Serializable>
    Public Class Objet
        Public Nom As String
        Public Valeurs As Integer()
    End Class

    <Fact>
    Public Sub SerialisersWriteAndRead()
        Dim Original As New Objet With {.Nom = "été", .Valeurs = {1, 2, 3}}
        Dim Fichier As String = Path.Combine(DossierTemporaire(), "objet")

        ' The byte-array forms round trip in memory without touching disk.
        Dim Binaire As Objet = CType(SerialiserBinary.Lire(SerialiserBinary.Ecrire(Original)), Objet)
        Assert.Equal(Original.Nom, Binaire.Nom)
        Assert.Equal(Original.Valeurs, Binaire.Valeurs)
        SerialiserBinary.Ecrire(Fichier & ".bin", Original)
        Assert.Equal(Original.Valeurs, CType(SerialiserBinary.Lire(Fichier & ".bin"), Objet).Valeurs)
        ' Reading a missing file gives Nothing rather than an exception.
        Assert.Null(SerialiserBinary.Lire(Fichier & ".absent"))

        Dim Xml As Objet = CType(SerialiserXml.Lire(SerialiserXml.Ecrire(Original), GetType(Objet)), Objet)
        Assert.Equal(Original.Nom, Xml.Nom)
        Assert.Equal(Original.Valeurs, Xml.Valeurs)
        SerialiserXml.Ecrire(Fichier & ".xml", Original)
        ' The XML file holds é as a character, not as an escape.
        Assert.Contains("<Nom>été</Nom>", File.ReadAllText(Fichier & ".xml"))
        Assert.Equal(Original.Nom, CType(SerialiserXml.Lire(Fichier & ".xml", GetType(Objet)), Objet).Nom)
        ' A read-only file is read.
        File.SetAttributes(Fichier & ".xml", FileAttributes.ReadOnly)
        ' Reading must not ask for write access, or the read-only attribute would make it fail.
        Assert.Equal(Original.Nom, CType(SerialiserXml.Lire(Fichier & ".xml", GetType(Objet)), Objet).Nom)
        ' The attribute is reset so the writes below can reach the file.
        File.SetAttributes(Fichier & ".xml", FileAttributes.Normal)

        ' An object that fails to serialise leaves the files as they were.
        SerialiserBinary.Ecrire(Fichier & ".bin", New Defaillant)
        SerialiserXml.Ecrire(Fichier & ".xml", New Defaillant)
        Assert.Equal(Original.Valeurs, CType(SerialiserBinary.Lire(Fichier & ".bin"), Objet).Valeurs)
        Assert.Equal(Original.Nom, CType(SerialiserXml.Lire(Fichier & ".xml", GetType(Objet)), Objet).Nom)
    End Sub

    ''' <summary>
    ''' Not marked Serializable for the binary writer, and its Valeur getter throws for the XML
    ''' writer, so both writes fail.
    ''' </summary>
    Public Class Defaillant
        Public Property Nom As String = "défaillant"
        Public Property Valeur As String
            Get
                Throw New InvalidOperationException("illisible")
            End Get
            Set(value As String)
            End Set
        End Property
    End Class

End Class
