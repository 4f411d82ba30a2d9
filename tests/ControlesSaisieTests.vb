' Edits IpAddressControl and DateTimeControl without a keyboard, by calling their protected
' OnKeyDown, OnKeyPress and OnMouseWheel through Appeler, then checks Value, Text and the count of
' ValueChanged raises. The control's field position carries over from one call to the next: Left
' and Right move between fields, while Up, Down and the wheel step the field that is current.
Imports System.Net

Public Class ControlesSaisieTests

    ''' <summary>
    ''' Hands keys to the control as its text box does: KeyDown, then KeyPress for a character that
    ''' KeyDown did not suppress. A String is typed character by character.
    ''' </summary>
    Friend Shared Sub Taper(Controle As Control, ParamArray Touches As Object())
        For Each Touche In Touches
            If TypeOf Touche Is Keys Then
                Appeler(Controle, "OnKeyDown", New KeyEventArgs(CType(Touche, Keys)))
            Else
                For Each Caractere As Char In CStr(Touche)
                    ' Maps a character to the key D0 plus its offset from '0'. That gives D0 to D9
                    ' for digits, which are the only characters the tests type.
                    Dim Bas As New KeyEventArgs(Keys.D0 + (AscW(Caractere) - AscW("0"c)))
                    Appeler(Controle, "OnKeyDown", Bas)
                    ' A control that sets SuppressKeyPress in KeyDown gets no KeyPress, as with a
                    ' real text box.
                    If Not Bas.SuppressKeyPress Then Appeler(Controle, "OnKeyPress", New KeyPressEventArgs(Caractere))
                Next
            End If
        Next
    End Sub

    Friend Shared Sub Molette(Controle As Control, Delta As Integer)
        ' A delta of ±120 is one standard wheel notch. The point (5, 5) lies inside the control.
        Appeler(Controle, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 5, 5, Delta))
    End Sub

    <Fact>
    Public Sub IpAddressControlEditsByKeys()
        FilUI.SurFormulaire(Sub(Fenetre)
        Dim Adresse As New Controles.IpAddressControl With {.Width = 200}
        Dim Changements As Integer = 0
        AddHandler Adresse.ValueChanged, Sub() Changements += 1
        Afficher(Fenetre, Adresse)
        Taper(Adresse, "192", Keys.Right, "168", Keys.Right, "1", Keys.Right, "25")
        Assert.Equal("192.168.1.25", Adresse.Value.ToString)
        ' Text pads each octet to three digits and joins them with " . ".
        Assert.Equal("192 . 168 . 001 . 025", Adresse.Text)
        ' The count is checked as a minimum because several keystrokes per octet may each raise
        ' the event.
        Assert.True(Changements >= 4)
        Taper(Adresse, Keys.Up)
        Assert.Equal("192.168.1.26", Adresse.Value.ToString)
        ' Left returns to the third octet, and Down steps it from 1 to 0.
        Taper(Adresse, Keys.Left, Keys.Down)
        Assert.Equal("192.168.0.26", Adresse.Value.ToString)
        ' One notch is one step, and the next click selects the field clicked.
        Molette(Adresse, 120)
        Assert.Equal("192.168.1.26", Adresse.Value.ToString)
        ' x = 2 lies in the first field, so the click makes it current and Up takes 192 to 193.
        Appeler(Adresse, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 2, 5, 0))
        Taper(Adresse, Keys.Up)
        Assert.Equal("193.168.1.26", Adresse.Value.ToString)
        Adresse.Value = IPAddress.Parse("10.0.0.1")
        Assert.Equal("010 . 000 . 000 . 001", Adresse.Text)
        ' Typing 0 over a field that holds 0 changes nothing.
        Changements = 0
        ' Right moves from the first field to the second, which holds 0.
        Taper(Adresse, Keys.Right, "0")
        Assert.Equal(0, Changements)
                       End Sub)
    End Sub

    <Fact>
    Public Sub DateTimeControlEditsTheFieldUnderTheCaret()
        FilUI.SurFormulaire(Sub(Fenetre)
        Dim Horodatage As New Controles.DateTimeControl With {.Width = 300, .Format = "dd/MM/yyyy HH:mm"}
        Dim Changements As Integer = 0
        AddHandler Horodatage.ValueChanged, Sub() Changements += 1
        Afficher(Fenetre, Horodatage)
        Horodatage.Value = New Date(2024, 1, 31, 10, 30, 0)
        Assert.Equal("31/01/2024 10:30", Horodatage.Text)
        Taper(Horodatage, Keys.Right, Keys.Up)
        ' Right moves from day to month, and Up takes January to February. Day 31 becomes 29
        ' because 2024 is a leap year.
        Assert.Equal(New Date(2024, 2, 29, 10, 30, 0), Horodatage.Value)
        Assert.Equal(1, Changements)
        Taper(Horodatage, Keys.Right, Keys.Right, Keys.Down)
        ' Two Rights pass the year and reach the hour, and Down takes 10 to 9.
        Assert.Equal(New Date(2024, 2, 29, 9, 30, 0), Horodatage.Value)
        Taper(Horodatage, Keys.Right, "45")
        ' The typed minutes replace 30 with 45.
        Assert.Equal(New Date(2024, 2, 29, 9, 45, 0), Horodatage.Value)
        Molette(Horodatage, -120)
        ' One notch down, −120, takes the minute from 45 to 44.
        Assert.Equal(44, Horodatage.Value.Minute)
        Taper(Horodatage, Keys.Left, Keys.Left, "2023")
        ' Left twice goes back from minute to year. Typing 2023 makes 29 February 28 February, as
        ' 2023 has no 29th.
        Assert.Equal(New Date(2023, 2, 28), Horodatage.Value.Date)
        ' 0 then 5 in a day field gives the 5th; with the month first, 31 January moved to
        ' February stays in February.
        Horodatage.Value = New Date(2024, 1, 31, 10, 30, 0)
        ' The caret is still on the year, so two Lefts reach the day field.
        Taper(Horodatage, Keys.Left, Keys.Left, "05")
        Assert.Equal(New Date(2024, 1, 5), Horodatage.Value.Date)
        Horodatage.Format = "MM/dd/yyyy"
        Horodatage.Value = New Date(2024, 1, 31)
        Taper(Horodatage, Keys.Up)
        Assert.Equal(New Date(2024, 2, 29), Horodatage.Value)

        ' The default format shows the hour on 24 hours, as a field.
        Dim ParDefaut As New Controles.DateTimeControl With {.Width = 300}
        Afficher(Fenetre, ParDefaut)
        ParDefaut.Value = New Date(2025, 3, 12, 15, 45, 30, 250)
        Assert.Equal("12 / 03 / 2025    15 : 45 : 30 . 250", ParDefaut.Text)
        ' Three Rights from the day field pass month and year and reach the hour, which Up takes
        ' from 15 to 16.
        Taper(ParDefaut, Keys.Right, Keys.Right, Keys.Right, Keys.Up)
        Assert.Equal(New Date(2025, 3, 12, 16, 45, 30, 250), ParDefaut.Value)
                       End Sub)
    End Sub

End Class
