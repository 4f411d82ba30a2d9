<System.ComponentModel.RunInstaller(True)>
Partial Class Installer

    Public Sub New()
        MyBase.New()
        AddHandler Me.AfterInstall, AddressOf Rule_AfterInstall
    End Sub

    ''' <summary>
    ''' Writes the service program installed as APP9, embedded in the assembly as "ServiceApp9".
    ''' </summary>
    Private Sub EcrireData(ByVal f As System.IO.Stream)
        Using Data As System.IO.Stream = GetType(Installer).Assembly.GetManifestResourceStream("ServiceApp9")
            Data.CopyTo(f)
        End Using
    End Sub

End Class
