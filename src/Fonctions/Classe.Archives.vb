Namespace Fonctions
''' <summary>
''' Every failure is written through TraceApp and reported as False or Nothing instead of being
''' thrown, except for errors raised before a Try.
''' </summary>
Public Class Archive

    ''' <summary>
    ''' Compresser un fichier avec gzip
    ''' </summary>
    Public Shared Function Compresser(ByVal FichierSource As String, ByVal FichierDestination As String, Optional ByVal TailleBuffer As Int32 = 4096) As Boolean
        'Création des flux
        Dim FluxFichierSource As IO.FileStream = Nothing
        ' The streams start as Nothing so Finally closes only those that were actually opened.
        Dim FluxFichierDestination As IO.FileStream = Nothing
        Dim FluxGZip As IO.Compression.GZipStream = Nothing

        'Initialisation des variables
        Dim Buffer(TailleBuffer - 1) As Byte

        ' The buffer is allocated before this Try, so a TailleBuffer below zero throws to the
        ' caller. With 0, the first read returns nothing and an empty archive is written.
        Try
            'Ouverture des flux
            FluxFichierSource = New IO.FileStream(FichierSource, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            ' The source is opened first, so a missing source leaves an existing destination
            ' untouched. Otherwise FileMode.Create truncates it.
            FluxFichierDestination = New IO.FileStream(FichierDestination, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.ReadWrite)
            FluxGZip = New IO.Compression.GZipStream(FluxFichierDestination, IO.Compression.CompressionMode.Compress)

            ' A zero-byte read is the only end signal. A shorter read only means more calls are
            ' needed.
            Dim NbrOctetsLus As Int32

            'Boucle de lecture/ecriture
            Do
                'Lecture
                NbrOctetsLus = FluxFichierSource.Read(Buffer, 0, Buffer.Length)

                'Si on a lu quelque-chose
                If NbrOctetsLus <> 0 Then
                    'ecriture
                    FluxGZip.Write(Buffer, 0, NbrOctetsLus)
                End If
            Loop While NbrOctetsLus <> 0

        Catch ex As Exception
            'Ecriture de l'erreur dans la sortie
            TraceApp.Ecrire(ex)
            'Retour d'une erreur
            Return False
        Finally
            'Fermeture des flux
            If FluxGZip IsNot Nothing Then FluxGZip.Close()
            If FluxFichierSource IsNot Nothing Then FluxFichierSource.Close()
            ' The destination closes after the gzip stream has flushed its last block and trailer
            ' into it. By default, closing the gzip stream also closes this file.
            If FluxFichierDestination IsNot Nothing Then FluxFichierDestination.Close()
        End Try

        'Retour
        Return True
    End Function

    ''' <summary>
    ''' Compresser des octets
    ''' </summary>
    Public Shared Function Compresser(ByVal Octets As Byte()) As Byte()
        'Création des flux
        Dim FluxEntree As System.IO.MemoryStream = Nothing
        Dim FluxCompression As System.IO.Compression.GZipStream = Nothing

        Try
            'Ouverture des flux
            FluxEntree = New System.IO.MemoryStream()
            ' Closing this gzip stream writes its trailer and also closes FluxEntree by default.
            FluxCompression = New System.IO.Compression.GZipStream(FluxEntree, System.IO.Compression.CompressionMode.Compress)

            ' A null Octets fails here and yields Nothing.
            FluxCompression.Write(Octets, 0, Octets.Length)

        Catch ex As Exception
            'Ecriture de l'erreur dans la sortie
            TraceApp.Ecrire(ex)
            'Retour d'une erreur
            Return Nothing
        Finally
            'Fermeture des flux
            If FluxCompression IsNot Nothing Then FluxCompression.Close()
            ' ToArray runs after Finally because the compressed bytes are complete only once the
            ' gzip stream is closed. MemoryStream.ToArray still works on a closed stream.
            If FluxEntree IsNot Nothing Then FluxEntree.Close()
        End Try

        'Retour
        Return FluxEntree.ToArray()
    End Function

    ''' <summary>
    ''' Décompresser un fichier avec gzip
    ''' </summary>
    Public Shared Function Decompresser(ByVal FichierSource As String, ByVal FichierDestination As String, Optional ByVal TailleBuffer As Int32 = 4096) As Boolean
        Dim FluxFichierSource As IO.FileStream = Nothing
        Dim FluxFichierDestination As IO.FileStream = Nothing
        Dim FluxGZip As IO.Compression.GZipStream = Nothing
        Dim Buffer(TailleBuffer - 1) As Byte

        Try
            FluxFichierSource = New IO.FileStream(FichierSource, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            ' Invalid gzip data fails only on the first Read in the loop and is reported as False.
            FluxGZip = New IO.Compression.GZipStream(FluxFichierSource, IO.Compression.CompressionMode.Decompress)
            ' Opened last, so a missing or unreadable source leaves an existing destination
            ' untouched.
            FluxFichierDestination = New IO.FileStream(FichierDestination, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)

            Dim NbrOctetsLus As Int32

            'Boucle de lecture/ecriture
            Do
                'Lecture
                NbrOctetsLus = FluxGZip.Read(Buffer, 0, Buffer.Length)

                'Si on a lu quelque-chose
                If NbrOctetsLus <> 0 Then
                    'ecriture
                    FluxFichierDestination.Write(Buffer, 0, NbrOctetsLus)
                End If
            Loop While NbrOctetsLus <> 0
        Catch ex As Exception
            'Ecriture de l'erreur dans la sortie
            TraceApp.Ecrire(ex)
            'Retour d'une erreur
            Return False
        Finally
            'Fermeture des flux
            If FluxGZip IsNot Nothing Then FluxGZip.Close()
            If FluxFichierSource IsNot Nothing Then FluxFichierSource.Close()
            If FluxFichierDestination IsNot Nothing Then FluxFichierDestination.Close()
        End Try

        'Retour
        Return True
    End Function

    ''' <summary>
    ''' Décompresser des octets gzips
    ''' </summary>
    Public Shared Function Decompresser(ByVal OctetsGzip As Byte()) As Byte()
        'Initialisation des variables
        Dim FluxEntree As System.IO.MemoryStream = Nothing
        Dim FluxDecompression As System.IO.Compression.GZipStream = Nothing
        Dim Octets As Byte() = Nothing
        ' Receives the last four bytes of the gzip data, the uncompressed length modulo 2^32.
        Dim OctetsPointeurTaille(3) As Byte

        Try
            'Ouverture des flux
            FluxEntree = New System.IO.MemoryStream(OctetsGzip)
            ' The gzip stream has read nothing yet, so FluxEntree can be repositioned until the
            ' first decompression Read.
            FluxDecompression = New System.IO.Compression.GZipStream(FluxEntree, System.IO.Compression.CompressionMode.Decompress)

            'Lecture de la taille
            FluxEntree.Position = FluxEntree.Length - 4
            ' Input shorter than four bytes gives a negative position, which throws and returns
            ' Nothing. Example: trailer 10 00 00 00 gives 16, so Octets spans indices 0 to 15.
            FluxEntree.Read(OctetsPointeurTaille, 0, 4)

            'Définition de la taille du tableau de données décompressées
            ReDim Octets(BitConverter.ToInt32(OctetsPointeurTaille, 0) - 1)

            'Retour au début
            FluxEntree.Position = 0

            'Décompression, bloc par bloc: a Read may return fewer bytes than asked.
            Dim Position As Integer = 0, Lus As Integer = -1
            While Position < Octets.Length AndAlso Lus <> 0
                Lus = FluxDecompression.Read(Octets, Position, Octets.Length - Position)
                Position += Lus
            End While

        Catch ex As Exception
            'Ecriture de l'erreur dans la sortie
            TraceApp.Ecrire(ex)
            'Retour d'une erreur
            Return Nothing
        Finally
            'Fermeture des flux
            If FluxDecompression IsNot Nothing Then FluxDecompression.Close()
            If FluxEntree IsNot Nothing Then FluxEntree.Close()
        End Try

        'Retour
        Return Octets
    End Function

End Class
End Namespace
