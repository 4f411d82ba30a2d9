''' <summary>
''' A form with a few of Syvivex's controls: an IP address, a date-time field, a colour picker
''' and the calendar with one reservation. Each change is shown in the status line.
''' </summary>
Module Example

    Sub Main()
        Application.EnableVisualStyles()
        Dim Fenetre As New Form With {.Text = "Syvivex", .Size = New Size(900, 650)}
        Dim Etat As New Label With {.Dock = DockStyle.Bottom, .Height = 24}

        Dim Adresse As New Controles.IpAddressControl With {.Location = New Point(10, 10), .Width = 150}
        Adresse.Value = Net.IPAddress.Parse("192.168.1.10")
        AddHandler Adresse.ValueChanged, Sub() Etat.Text = "IP : " & Adresse.Value.ToString

        Dim Horodatage As New Controles.DateTimeControl With {.Location = New Point(170, 10), .Width = 260, .Value = Date.Now}
        AddHandler Horodatage.ValueChanged, Sub() Etat.Text = "Date : " & Horodatage.Value.ToString

        Dim Couleur As New Controles.ColorComboBox With {.Location = New Point(440, 10), .Width = 180}
        AddHandler Couleur.SelectedIndexChanged, Sub() Etat.Text = "Couleur : " & Couleur.Text

        Dim Agenda As New Calendar With {.Location = New Point(10, 45), .Size = New Size(860, 530), .Affichage = Calendar.EnumAffichage.Semaine}
        Agenda.AjouterReservation(Date.Today.AddHours(9), Date.Today.AddHours(11), "Réunion", Color.LightBlue)

        Fenetre.Controls.AddRange(New Control() {Adresse, Horodatage, Couleur, Agenda, Etat})
        Application.Run(Fenetre)
    End Sub

End Module
