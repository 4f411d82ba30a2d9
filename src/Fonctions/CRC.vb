Namespace Fonctions

''' <summary>
''' Classe de calcul de CRC générique
''' </summary>
Public Class CRC

    ''' <summary>
    ''' Fonction de calcul de CRC à partir d'une chaîne de caractères
    ''' </summary>
    ''' <param name="Chaine">Chaîne sur lequel effectuer le calcul</param>
    ''' <param name="Polynome">Valeur du polynôme du CRC à calculer</param>
    ''' <param name="Initialisation">Valeur initiale du programme</param>
    ''' <param name="IndexDebut">Si renseigné, premier index dans la chaine utilisé pour calculer le CRC</param>
    ''' <param name="IndexFin">Si renseigné, dernier index dans la chaine utilisé pour calculer le CRC</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function CalculerCrc(ByVal Chaine As String, ByVal Polynome As UInt32, ByVal Initialisation As UInt32, Optional ByVal IndexDebut As Integer = -1, Optional ByVal IndexFin As Integer = -1) As UInt32

        ' Code page 1252 turns each character into one byte. The CRC therefore matches the text
        ' sent as single-byte data, not its UTF-16 form.
        Return CalculerCrc(System.Text.Encoding.GetEncoding(1252).GetBytes(Chaine), Polynome, Initialisation, IndexDebut, IndexFin)

    End Function

    ''' <summary>
    ''' Fonction de calcul de CRC à partir d'un tableau d'octets
    ''' </summary>
    ''' <param name="Octets">Tableau sur lequel effectuer le calcul</param>
    ''' <param name="Polynome">Valeur du polynôme du CRC à calculer</param>
    ''' <param name="Initialisation">Valeur initiale du programme</param>
    ''' <param name="IndexDebut">Si renseigné, premier index dans le tableau utilisé pour calculer le CRC</param>
    ''' <param name="IndexFin">Si renseigné, dernier index dans le tableau utilisé pour calculer le CRC</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function CalculerCrc(ByVal Octets() As Byte, ByVal Polynome As UInt32, ByVal Initialisation As UInt32, Optional ByVal IndexDebut As Integer = -1, Optional ByVal IndexFin As Integer = -1) As UInt32

        Dim Index As Integer
        Dim IndexBit As Integer
        Dim Decalage As Integer
        Dim MSB As UInt32
        Dim Masque As UInt32
        Dim Crc As UInt32
        Dim Value As UInt32

        ' -1 selects the whole array, and both indexes are inclusive. An empty array gives 0 To
        ' -1, so the loop does not run and the masked initial value is returned.
        If IndexDebut = -1 Then IndexDebut = 0
        If IndexFin = -1 Then IndexFin = Octets.Length - 1

        ' The width comes from the polynomial value alone, so a 16-bit polynomial of &HFF or less
        ' is run as an 8-bit CRC. The leading x^n term is implied and is not part of Polynome.
        If Polynome <= &HFF Then
            'CRC 8
            MSB = &H80
            Masque = &HFF
            Decalage = 0
        ElseIf Polynome <= &HFFFF Then
            'CRC 16
            MSB = &H8000
            Masque = &HFFFF
            ' Decalage is the width minus 8, which lines each byte up with the top of the
            ' register. For CRC-16, byte &H31 is XOR-ed as &H3100.
            Decalage = 8
        ElseIf Polynome <= &HFFFFFF Then
            'CRC 24
            MSB = &H800000
            Masque = &HFFFFFF
            Decalage = 16
        Else
            'CRC 32
            MSB = &H80000000UI
            Masque = &HFFFFFFFFUI
            Decalage = 24
        End If

        'Initialisation
        Crc = Initialisation And Masque

        'Pour chaque caractère de la chaîne
        For Index = IndexDebut To IndexFin

            'Récupérer l'octet dans le tableau
            Value = Octets(Index)

            'XOR avec les bits de poids fort du CRC
            Crc = Crc Xor (Value << Decalage)

            'Pour chaque bit de l'octet
            For IndexBit = 0 To 7

                'Si le MSB = 1
                If (Crc And MSB) Then
                    'Shift left
                    Crc = (Crc << 1) Xor Polynome
                Else
                    'Shift left
                    Crc <<= 1
                End If

                'Masquer pour ne garder que les bits du niveau du crc
                Crc = Crc And Masque

            Next

        Next

        ' No final XOR or reflection is applied here. Example: Polynome &H1021 and Initialisation
        ' &HFFFF over "123456789" give &H29B1.
        Return Crc And Masque

    End Function

    ''' <summary>
    ''' Fonction de calcul de CRC inversé à partir d'une chaîne de caractères
    ''' </summary>
    ''' <param name="Chaine">Chaîne sur laquelle effectuer le calcul</param>
    ''' <param name="Polynome">Valeur du polynôme du CRC à calculer</param>
    ''' <param name="Initialisation">Valeur initiale du programme</param>
    ''' <param name="IndexDebut">Si renseigné, premier index dans la chaine utilisé pour calculer le CRC</param>
    ''' <param name="IndexFin">Si renseigné, dernier index dans la chaine utilisé pour calculer le CRC</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function CalculerCrcInverser(ByVal Chaine As String, ByVal Polynome As UInt32, ByVal Initialisation As UInt32, Optional ByVal IndexDebut As Integer = -1, Optional ByVal IndexFin As Integer = -1) As UInt32

        ' Uses the same single-byte encoding as CalculerCrc.
        Return CalculerCrcInverser(System.Text.Encoding.GetEncoding(1252).GetBytes(Chaine), Polynome, Initialisation, IndexDebut, IndexFin)

    End Function

    ''' <summary>
    ''' Fonction de calcul de CRC inversé à partir d'un tableau d'octets
    ''' </summary>
    ''' <param name="Octets">Tableau sur lequel effectuer le calcul</param>
    ''' <param name="Polynome">Valeur du polynôme du CRC à calculer</param>
    ''' <param name="Initialisation">Valeur initiale du programme</param>
    ''' <param name="IndexDebut">Si renseigné, premier index dans le tableau utilisé pour calculer le CRC</param>
    ''' <param name="IndexFin">Si renseigné, dernier index dans le tableau utilisé pour calculer le CRC</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function CalculerCrcInverser(ByVal Octets() As Byte, ByVal Polynome As UInt32, ByVal Initialisation As UInt32, Optional ByVal IndexDebut As Integer = -1, Optional ByVal IndexFin As Integer = -1) As UInt32

        Dim Index As Integer
        Dim IndexBit As Integer
        Dim Masque As UInt32
        Dim Crc As UInt32

        If IndexDebut = -1 Then IndexDebut = 0
        If IndexFin = -1 Then IndexFin = Octets.Length - 1

        ' Polynome must be given bit-reversed, for example &HEDB88320 for CRC-32. Its value also
        ' sets the width, as in CalculerCrc.
        If Polynome <= &HFF Then
            'CRC 8
            Masque = &HFF
        ElseIf Polynome <= &HFFFF Then
            'CRC 16
            Masque = &HFFFF
        ElseIf Polynome <= &HFFFFFF Then
            'CRC 24
            Masque = &HFFFFFF
        Else
            'CRC 32
            Masque = &HFFFFFFFFUI
        End If

        'Initialisation
        Crc = Initialisation And Masque

        'Pour chaque caractère de la chaîne
        For Index = IndexDebut To IndexFin

            'XOR avec les bits de poids faible du CRC
            Crc = Crc Xor Octets(Index)

            'Pour chaque bit de l'octet
            For IndexBit = 0 To 7

                'Si le LSB = 1
                If (Crc And &H1) Then
                    'Shift right
                    Crc = (Crc >> 1) Xor Polynome
                Else
                    'Shift right
                    Crc >>= 1
                End If

            Next

        Next

        ' The register only shifts right and Polynome fits the mask, so it never grows past the
        ' width and one final mask is enough. With &HEDB88320 and &HFFFFFFFF over "123456789" the
        ' result is &H340BC6D9; XOR-ing it with &HFFFFFFFF gives &HCBF43926.
        Return Crc And Masque

    End Function


End Class

End Namespace
