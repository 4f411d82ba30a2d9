' Checks the system helpers against what the runtime reports: bitness, process lookup by name, the
' machine GUID and the local IPv4 addresses. The machine GUID check first writes a fresh value, so
' it needs write access to that local-machine registry key.
Imports System.Net
Imports Syvivex.Fonctions

Public Class SystemeTests

    <Fact>
    Public Sub ProcessSystemMachineGuidAndAddresses()
        Assert.Equal(IntPtr.Size = 8, Systeme.EstProcess64bits())
        Assert.Equal(Environment.Is64BitOperatingSystem, Systeme.EstSysteme64bits())

        Dim Nom As String = Process.GetCurrentProcess().ProcessName
        ' The name is upper-cased and still found, so the lookup ignores case.
        Assert.Contains(Nom, Systeme.ObtenirProcess(Nom.ToUpperInvariant()))
        Assert.Empty(Systeme.ObtenirProcess("aucun-processus-" & Guid.NewGuid.ToString("N")))

        Dim Valeur As String = Guid.NewGuid.ToString
        Using Cle = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Cryptography")
            Cle.SetValue("MachineGuid", Valeur)
        End Using
        Assert.Equal(Valeur, Systeme.MG())

        ' Only Ethernet and Wi-Fi cards count, so the loopback is never listed.
        Dim Toutes As IPAddress() = Systeme.ObtenirAdressesIP(Systeme.EnumTypeCarteReseau.Toutes, False)
        Assert.DoesNotContain(IPAddress.Loopback, Toutes)
        Assert.All(Toutes, Sub(a) Assert.Equal(Sockets.AddressFamily.InterNetwork, a.AddressFamily))
        ' Toutes must be the union of the Ethernet and Wi-Fi lists; both sides are ordered by text
        ' because the concatenation order may differ.
        Dim Parties = Systeme.ObtenirAdressesIP(Systeme.EnumTypeCarteReseau.Ethernet, False).Concat(Systeme.ObtenirAdressesIP(Systeme.EnumTypeCarteReseau.WiFi, False))
        Assert.Equal(Toutes.OrderBy(Function(a) a.ToString), Parties.OrderBy(Function(a) a.ToString))
    End Sub

End Class
