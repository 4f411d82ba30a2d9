' Converts between drawing alignment types, formats durations as text from named patterns, pulls
' an integer out of free text, truncates doubles to a number of decimals, and packs or unpacks
' two-digit BCD bytes. Every member is shared and keeps no state, and none calls another except
' TimeSpanToString, which calls itself once to handle a negative duration. The Format strings that
' TimeSpanToString accepts are the patterns written in the enumeration's summaries, but the
' methods here take them as plain strings and never read the enumeration. In each bracketed
' pattern, a leading zero or a leading field is left out when it is zero.
Namespace Fonctions

''' <summary>
''' Fonctions de conversion
''' </summary>
Public Class Conversion

#Region "Enumerations"

    ''' <summary>
    ''' Enumération des différents formats TimeSpan
    ''' </summary>
    Public Enum EnumTimeSpanFormat
        ''' <summary>
        ''' [d].hh:mm:ss.fff
        ''' </summary>
        d_hh_mm_ss_fff
        ''' <summary>
        ''' [d].hh:mm:ss
        ''' </summary>
        d_hh_mm_ss
        ''' <summary>
        ''' [d].hh:mm
        ''' </summary>
        d_hh_mm
        ''' <summary>
        ''' [d].hh
        ''' </summary>
        d_hh
        ''' <summary>
        ''' [h]h:mm:ss.fff
        ''' </summary>
        hh_mm_ss_fff
        ''' <summary>
        ''' [h]h:mm:ss
        ''' </summary>
        hh_mm_ss
        ''' <summary>
        ''' [h]h:mm
        ''' </summary>
        hh_mm
        ''' <summary>
        ''' [h]h
        ''' </summary>
        hh
        ''' <summary>
        ''' [m]m:ss.fff
        ''' </summary>
        mm_ss_fff
        ''' <summary>
        ''' [m]m:ss
        ''' </summary>
        mm_ss
        ''' <summary>
        ''' [m]m
        ''' </summary>
        mm
        ''' <summary>
        ''' [s]s.fff
        ''' </summary>
        ss_fff
        ''' <summary>
        ''' [s]s
        ''' </summary>
        ss
    End Enum

#End Region


#Region "Alignements"

    ''' <summary>
    ''' Convertie un System.Drawing.ContentAlignment en 2 System.Drawing.StringAlignment
    ''' </summary>
    ''' <param name="Alignement"></param>
    ''' <param name="AlignementHorizontal"></param>
    ''' <param name="AlignementVertical"></param>
    ''' <remarks></remarks>
    Overloads Shared Sub ContentAlignmentToStringAlignment(ByVal Alignement As System.Drawing.ContentAlignment, ByRef AlignementHorizontal As System.Drawing.StringAlignment, ByRef AlignementVertical As System.Drawing.StringAlignment)

        ' The horizontal part maps Left, Center and Right to Near, Center and Far, and the
        ' vertical part maps Top, Middle and Bottom the same way. There is no Case Else, so a
        ' value outside the nine named members leaves both ByRef arguments holding whatever the
        ' caller passed in.
        Select Case Alignement
            Case Drawing.ContentAlignment.TopLeft
                AlignementHorizontal = Drawing.StringAlignment.Near
                AlignementVertical = Drawing.StringAlignment.Near
            Case Drawing.ContentAlignment.TopCenter
                AlignementHorizontal = Drawing.StringAlignment.Center
                AlignementVertical = Drawing.StringAlignment.Near
            Case Drawing.ContentAlignment.TopRight
                AlignementHorizontal = Drawing.StringAlignment.Far
                AlignementVertical = Drawing.StringAlignment.Near
            Case Drawing.ContentAlignment.MiddleLeft
                AlignementHorizontal = Drawing.StringAlignment.Near
                AlignementVertical = Drawing.StringAlignment.Center
            Case Drawing.ContentAlignment.MiddleCenter
                AlignementHorizontal = Drawing.StringAlignment.Center
                AlignementVertical = Drawing.StringAlignment.Center
            Case Drawing.ContentAlignment.MiddleRight
                AlignementHorizontal = Drawing.StringAlignment.Far
                AlignementVertical = Drawing.StringAlignment.Center
            Case Drawing.ContentAlignment.BottomLeft
                AlignementHorizontal = Drawing.StringAlignment.Near
                AlignementVertical = Drawing.StringAlignment.Far
            Case Drawing.ContentAlignment.BottomCenter
                AlignementHorizontal = Drawing.StringAlignment.Center
                AlignementVertical = Drawing.StringAlignment.Far
            Case Drawing.ContentAlignment.BottomRight
                AlignementHorizontal = Drawing.StringAlignment.Far
                AlignementVertical = Drawing.StringAlignment.Far
        End Select

    End Sub

    ''' <summary>
    ''' Convertie 2 Drawing.StringAlignment en 1 Drawing.ContentAlignment
    ''' </summary>
    ''' <param name="AlignementHorizontal"></param>
    ''' <param name="AlignementVertical"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overloads Shared Function StringAlignmentToContentAlignment(ByVal AlignementHorizontal As System.Drawing.StringAlignment, ByVal AlignementVertical As System.Drawing.StringAlignment) As System.Drawing.ContentAlignment

        ' This is the reverse of the mapping above. The vertical value is tested first, and in
        ' each test any value other than Near or Center falls to the last branch, so Far and any
        ' undefined value both give Bottom or Right. Round trip: MiddleRight gives (Far, Center),
        ' which gives MiddleRight again.
        If AlignementVertical = Drawing.StringAlignment.Near Then
            'Top
            If AlignementHorizontal = Drawing.StringAlignment.Near Then
                'Left
                Return Drawing.ContentAlignment.TopLeft
            ElseIf AlignementHorizontal = Drawing.StringAlignment.Center Then
                'Center
                Return Drawing.ContentAlignment.TopCenter
            Else
                'Right
                Return Drawing.ContentAlignment.TopRight
            End If
        ElseIf AlignementVertical = Drawing.StringAlignment.Center Then
            'Middle
            If AlignementHorizontal = Drawing.StringAlignment.Near Then
                'Left
                Return Drawing.ContentAlignment.MiddleLeft
            ElseIf AlignementHorizontal = Drawing.StringAlignment.Center Then
                'Center
                Return Drawing.ContentAlignment.MiddleCenter
            Else
                'Right
                Return Drawing.ContentAlignment.MiddleRight
            End If
        Else
            'Bas
            If AlignementHorizontal = Drawing.StringAlignment.Near Then
                'Left
                Return Drawing.ContentAlignment.BottomLeft
            ElseIf AlignementHorizontal = Drawing.StringAlignment.Center Then
                'Center
                Return Drawing.ContentAlignment.BottomCenter
            Else
                'Right
                Return Drawing.ContentAlignment.BottomRight
            End If
        End If

    End Function


#End Region


#Region "Conversion de nombres"

    ''' <summary>
    ''' Convertie un TimeSpan en String
    ''' </summary>
    ''' <param name="Temps"></param>
    ''' <param name="Format"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TimeSpanToString(ByVal Temps As TimeSpan, Optional ByVal Format As String = "hh:mm:ss.fff") As String

        ' A negative duration is written as its length after a minus sign.
        If Temps < TimeSpan.Zero Then Return "-" & TimeSpanToString(Temps.Negate(), Format)

        ' Format is matched as an exact string, so case counts under the default Option Compare
        ' Binary. In each pair, the plain form always pads and shows every field, and the
        ' bracketed form trims. Any other text reaches Case Else. The backslashes escape the
        ' literal separators, which custom TimeSpan format strings require.
        Select Case Format

            ' Example with 1 h 2 min 3.004 s: "[d].hh:mm:ss.fff" gives "01:02:03.004" because Days
            ' is 0, while "d.hh:mm:ss.fff" gives "0.01:02:03.004". With one extra day, both give
            ' "1.01:02:03.004".
            Case "d.hh:mm:ss.fff", "[d].hh:mm:ss.fff"

                ' Days is an Integer Or-ed with a Boolean, so any nonzero day count selects the
                ' day form.
                If Temps.Days Or Format = "d.hh:mm:ss.fff" Then
                    Return Temps.ToString("d\.hh\:mm\:ss\.fff")
                Else
                    Return Temps.ToString("hh\:mm\:ss\.fff")
                End If


            Case "d.hh:mm:ss", "[d].hh:mm:ss"

                If Temps.Days Or Format = "d.hh:mm:ss" Then
                    Return Temps.ToString("d\.hh\:mm\:ss")
                Else
                    Return Temps.ToString("hh\:mm\:ss")
                End If

            Case "d.hh:mm", "[d].hh:mm"

                If Temps.Days Or Format = "d.hh:mm" Then
                    Return Temps.ToString("d\.hh\:mm")
                Else
                    Return Temps.ToString("hh\:mm")
                End If

            Case "d.hh", "[d].hh"

                If Temps.Days Or Format = "d.hh" Then
                    Return Temps.ToString("d\.hh")
                Else
                    ' The day is dropped here, so with no days only the hours field is written,
                    ' padded to two digits.
                    Return Temps.ToString("hh")
                End If

            ' When there are no days, the plain form pads the hours and the bracketed form drops
            ' the leading zero for 0 to 9 hours, so 3 h 5 min gives "3:05:00.000". When there are
            ' days, the hours are totalled instead: 1 day 2 h 3 min gives TotalHours 26.05,
            ' floored to "26:03:00.000". Floor is needed because TotalHours has a fractional part.
            Case "hh:mm:ss.fff", "[h]h:mm:ss.fff"
                'hh:mm:ss.fff
                If Temps.Days = 0 Then
                    If Temps.Hours > 9 Or Format = "hh:mm:ss.fff" Then
                        Return Temps.ToString("hh\:mm\:ss\.fff")
                    Else
                        Return Temps.ToString("h\:mm\:ss\.fff")
                    End If
                Else
                    'hhh:mm:ss.fff
                    Return Math.Floor(Temps.TotalHours).ToString("0") & Temps.ToString("\:mm\:ss\.fff")
                End If

            Case "hh:mm:ss", "[h]h:mm:ss"

                If Temps.Days = 0 Then
                    If Temps.Hours > 9 Or Format = "hh:mm:ss" Then
                        Return Temps.ToString("hh\:mm\:ss")
                    Else
                        Return Temps.ToString("h\:mm\:ss")
                    End If
                Else
                    Return Math.Floor(Temps.TotalHours).ToString("0") & Temps.ToString("\:mm\:ss")
                End If

            Case "hh:mm", "[h]h:mm"

                If Temps.Days = 0 Then
                    If Temps.Hours > 9 Or Format = "hh:mm" Then
                        Return Temps.ToString("hh\:mm")
                    Else
                        Return Temps.ToString("h\:mm")
                    End If
                Else
                    Return Math.Floor(Temps.TotalHours).ToString("0") & Temps.ToString("\:mm")
                End If

            Case "hh", "[h]h"

                If Temps.Days = 0 Then
                    If Temps.Hours > 9 Or Format = "hh" Then
                        Return Temps.ToString("hh")
                    Else
                        ' A single-letter custom specifier needs the % prefix; without it, "h"
                        ' would be read as a standard format string.
                        Return Temps.ToString("%h")
                    End If
                Else
                    ' With days present, only the floored total hours is written, for example "26"
                    ' for 1 day 2 h.
                    Return Math.Floor(Temps.TotalHours).ToString("0")
                End If

            ' The minute forms do not total the minutes. Once an hour or a day is present, they
            ' switch to a wider pattern that shows those fields. For example, 1 h 2 min 3 s under
            ' "mm:ss.fff" gives "01:02:03.000", and a duration of one day or more gives the full
            ' "d.hh:mm:ss.fff".
            Case "mm:ss.fff", "[m]m:ss.fff"

                If Temps.Days = 0 Then
                    If Temps.Hours = 0 Then
                        If Temps.Minutes > 9 Or Format = "mm:ss.fff" Then
                            Return Temps.ToString("mm\:ss\.fff")
                        Else
                            Return Temps.ToString("m\:ss\.fff")
                        End If
                    Else
                        Return Temps.ToString("hh\:mm\:ss\.fff")
                    End If
                Else
                    Return Temps.ToString("d\.hh\:mm\:ss\.fff")
                End If

            Case "mm:ss", "[m]m:ss"

                If Temps.Days = 0 Then
                    If Temps.Hours = 0 Then
                        If Temps.Minutes > 9 Or Format = "mm:ss" Then
                            Return Temps.ToString("mm\:ss")
                        Else
                            Return Temps.ToString("m\:ss")
                        End If
                    Else
                        Return Temps.ToString("hh\:mm\:ss")
                    End If
                Else
                    Return Temps.ToString("d\.hh\:mm\:ss")
                End If

            Case "mm", "[m]m"

                If Temps.Days = 0 Then
                    If Temps.Hours = 0 Then
                        If Temps.Minutes > 9 Or Format = "mm" Then
                            Return Temps.ToString("mm")
                        Else
                            Return Temps.ToString("%m")
                        End If
                    Else
                        Return Temps.ToString("hh\:mm")
                    End If
                Else
                    Return Temps.ToString("d\.hh\:mm")
                End If

            ' The second forms widen in the same way: 2 min 5.5 s under "[s]s.fff" gives
            ' "02:05.500", and only a duration under one minute keeps the seconds form.
            Case "ss.fff", "[s]s.fff"

                If Temps.Days = 0 Then
                    If Temps.Hours = 0 Then
                        If Temps.Minutes = 0 Then
                            If Temps.Seconds > 9 Or Format = "ss.fff" Then
                                Return Temps.ToString("ss\.fff")
                            Else
                                Return Temps.ToString("s\.fff")
                            End If
                        Else
                            Return Temps.ToString("mm\:ss\.fff")
                        End If
                    Else
                        Return Temps.ToString("hh\:mm\:ss\.fff")
                    End If
                Else
                    Return Temps.ToString("d\.hh\:mm\:ss\.fff")
                End If

            Case "ss", "[s]s"

                If Temps.Days = 0 Then
                    If Temps.Hours = 0 Then
                        If Temps.Minutes = 0 Then
                            If Temps.Seconds > 9 Or Format = "ss" Then
                                Return Temps.ToString("ss")
                            Else
                                Return Temps.ToString("%s")
                            End If
                        Else
                            Return Temps.ToString("mm\:ss")
                        End If
                    Else
                        Return Temps.ToString("hh\:mm\:ss")
                    End If
                Else
                    Return Temps.ToString("d\.hh\:mm\:ss")
                End If

            Case Else
                ' The parameterless ToString writes the constant form [d.]hh:mm:ss[.fffffff]. No
                ' sign can appear, since negative durations were handled before the Select.
                Return Temps.ToString()
        End Select

    End Function

    ''' <summary>
    ''' Convertie un texte en entier
    ''' </summary>
    ''' <param name="Texte"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Shared Function StringToInteger(ByVal Texte As String) As Integer

        Dim Deb As Integer
        Dim Fin As Integer
        Dim Index As Integer
        ' Valeur stays 0 unless a parse succeeds, so empty text or text without digits returns 0.
        Dim Valeur As Integer

        'Conversion direct impossible
        If Integer.TryParse(Texte, Valeur) = False Then

            ' -1 means no digit has been seen yet. While this holds, the value of Fin does not
            ' matter.
            Deb = -1

            'Recherche des débuts / fin de toutes les valeurs numériques
            For Index = 0 To Texte.Length - 1

                ' Only the first run of digits is kept, because the loop stops at the first
                ' non-digit after it. For "abc12de34", Deb is 3 and Fin is 4, so the result is 12.
                ' Signs are not digits, so "-5x" gives 5.
                If Texte(Index) >= "0" And Texte(Index) <= "9" Then
                    If Deb = -1 Then Deb = Index
                    Fin = Index
                Else
                    If Deb <> -1 Then Exit For
                End If

            Next

            If Deb <> -1 Then
                ' If the digit run is too long for an Integer, for example eleven digits, TryParse
                ' fails and sets Valeur to 0, which is what gets returned.
                Integer.TryParse(Texte.Substring(Deb, Fin - Deb + 1), Valeur)
            End If

        End If

        ' The direct parse at the top accepts surrounding spaces and a sign, so "  -42 " returns
        ' -42 without the digit scan.
        Return Valeur

    End Function

    ''' <summary>
    ''' Tronque un nombre au nombre de décimale indiquée
    ''' </summary>
    ''' <param name="Valeur"></param>
    ''' <param name="Decimale"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Tronquer(ByVal Valeur As Double, ByVal Decimale As Integer) As Double

        ' A negative Decimale works at the tens and hundreds places. Tronquer(1234, -2) uses a
        ' factor of 0.01, giving 12.34, truncated to 12, then divided back to 1200.
        Dim Facteur As Double = Math.Pow(10, Decimale)

        ' Truncate moves toward zero, so negative values move up. Tronquer(-2.567, 2) gives
        ' -256.7, truncated to -256, which is -2.56. The product is binary floating point: 0.29 *
        ' 100 is 28.999999999999996, so Tronquer(0.29, 2) gives 0.28.
        Return Math.Truncate(Valeur * Facteur) / Facteur

    End Function

#End Region


#Region "BCD"

    ''' <summary>
    ''' Convertie un octet en BCD vers un entier
    ''' </summary>
    ''' <param name="Octet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overloads Shared Function BCDVersEntier(ByVal Octet As Byte) As Byte
        ' The high nibble holds the tens and the low nibble the units, so &H59 gives 5 * 10 + 9 =
        ' 59. The nibbles are not checked against 9, so &H1A gives 1 * 10 + 10 = 20. The largest
        ' input, &HFF, gives 165, which still fits in a Byte.
        Return ((Octet And &HF0) >> 4) * 10 + (Octet And &HF)
    End Function

    ''' <summary>
    ''' Convertie un entier vers un octet en BCD
    ''' </summary>
    ''' <param name="Octet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overloads Shared Function EntierVersBCD(ByVal Octet As Byte) As Byte
        ' The \ and Mod operators bind tighter than <<, and << binds tighter than Or, so 59 gives
        ' (5 << 4) Or 9 = &H59. From 100 to 159 the high nibble goes above 9, for example 123
        ' gives &HC3. From 160 up, the shifted value passes 255.
        Return (Octet \ 10) << 4 Or Octet Mod 10
    End Function

#End Region


End Class

End Namespace
