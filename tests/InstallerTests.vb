' Drives the installer the way an install host does, then checks the firewall rules, the
' auto-update marker and the Windows service it sets up, all read from a log of the commands it
' ran. PATH is prefixed with the repository's stubs folder and SYVIVEX_STUB_LOG names the log
' file. The netsh and sc commands the installer starts therefore resolve there, and their command
' lines land in that log. PATH and the current directory are put back in the Finally block.
Imports System.Configuration.Install

Public Class InstallerTests

    <Fact>
    Public Sub InstallWritesRulesServiceAndProgram()
        Dim Scratch As String = DossierTemporaire()
        Dim Journal As String = Path.Combine(Scratch, "log")
        Dim AncienPath As String = Environment.GetEnvironmentVariable("PATH")
        Dim AncienDossier As String = Environment.CurrentDirectory
        Environment.SetEnvironmentVariable("PATH", Path.Combine(DossierDepot(), "stubs") & ":" & AncienPath)
        Environment.SetEnvironmentVariable("SYVIVEX_STUB_LOG", Journal)
        Environment.CurrentDirectory = Scratch
        Try
            Dim Elite As String = Path.Combine(Scratch, "a", "EliteCam.exe")
            Dim Autre As String = Path.Combine(Scratch, "b", "Viewer.exe")
            Dim Service As String = Path.Combine(Scratch, "svc", "Decoder2.exe")
            Directory.CreateDirectory(Path.GetDirectoryName(Elite))
            Directory.CreateDirectory(Path.GetDirectoryName(Autre))
            Dim Installateur As New Syvivex.Installer
            ' The parameters as an installer host hands them in from /APP1=... (Mono's own
            ' InstallContext lower-cases the values, so they are added as they are).
            Installateur.Context = New InstallContext()
            ' APP1 and app2 are both picked up, so parameter names match regardless of case. Other
            ' is ignored, and APP9 names the service binary.
            Installateur.Context.Parameters.Add("APP1", Elite)
            Installateur.Context.Parameters.Add("app2", Autre)
            Installateur.Context.Parameters.Add("Other", Path.Combine(Scratch, "x.exe"))
            Installateur.Context.Parameters.Add("APP9", Service)
            ' As installutil drives an installer: Install, then the protected OnAfterInstall.
            Dim Etat As New Hashtable
            ' Etat is the same state dictionary passed to both calls, as an install host passes
            ' it.
            Installateur.Install(Etat)
            GetType(Installer).GetMethod("OnAfterInstall", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Installateur, {Etat})

            Dim Lignes As String() = File.ReadAllLines(Journal)
            ' Each program first has its old rule deleted, then gets one inbound allow rule and
            ' one outbound rule, named after the executable without its extension.
            For Each Nom In {"EliteCam", "Viewer", "Decoder2"}
                Assert.Contains("netsh advfirewall firewall delete rule name=" & Nom, Lignes)
                Assert.Contains(Lignes, Function(l) l.StartsWith("netsh advfirewall firewall add rule name=" & Nom & " dir=in action=allow program="))
                Assert.Contains(Lignes, Function(l) l.StartsWith("netsh advfirewall firewall add rule name=" & Nom & " dir=out"))
            Next
            ' No rule is made for the Other parameter, whose executable would give the name x.
            Assert.DoesNotContain(Lignes, Function(l) l.Contains("name=x "))
            ' AutoUpdate.txt is written beside the APP1 program only.
            Assert.True(File.Exists(Path.Combine(Scratch, "a", "AutoUpdate.txt")))
            Assert.False(File.Exists(Path.Combine(Scratch, "b", "AutoUpdate.txt")))
            Assert.Equal(2, Lignes.Count(Function(l) l = "sc delete MyDecoder"))
            ' Service setup comes last, in the order stop, delete, create with automatic start,
            ' start, and the binPath is the APP9 path.
            Dim Fin As String() = Lignes.Skip(Lignes.Length - 4).ToArray()
            Assert.Equal({"sc stop Decoder2", "sc delete Decoder2", "sc create Decoder2 binPath=" & Service & " start=auto", "sc start Decoder2"}, Fin)
            ' The service binary written to the APP9 path matches stubs/ServiceApp9.txt byte for
            ' byte.
            Assert.Equal(File.ReadAllBytes(Path.Combine(DossierDepot(), "stubs", "ServiceApp9.txt")), File.ReadAllBytes(Service))
        Finally
            Environment.CurrentDirectory = AncienDossier
            Environment.SetEnvironmentVariable("PATH", AncienPath)
        End Try
    End Sub

End Class
