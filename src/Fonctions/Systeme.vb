' Queries the local machine: 64-bit process and system checks, running processes matching a name,
' the MachineGuid registry value, and IPv4 addresses of active Ethernet or Wi-Fi interfaces. The
' shared functions keep no state and read the system afresh on each call.
Imports System.Net
Imports System.Net.NetworkInformation
Imports Microsoft.Win32
Imports System.Diagnostics
Imports System.Collections.Generic

Namespace Fonctions

	Public Class Systeme

		''' <summary>
		''' Toutes means Ethernet and Wi-Fi together, not every interface type.
		''' </summary>
		Public Enum EnumTypeCarteReseau
			Toutes
			Ethernet
			WiFi
		End Enum

		Public Shared Function EstProcess64bits() As Boolean
			If IntPtr.Size = 8 Then
				Return True
			Else
				Return False
			End If
		End Function

		Public Shared Function EstSysteme64bits() As Boolean
			Dim Resultat As Boolean = False
			' The Wow64 check runs only from version 5.1 on, so on 5.0 only the process size
			' counts; a failed call forces False, and a 64-bit process alone proves a 64-bit
			' system.
			If (Environment.OSVersion.Version.Major = 5 AndAlso Environment.OSVersion.Version.Minor >= 1) OrElse (Environment.OSVersion.Version.Major >= 6) Then
				If Not (API.IsWow64Process(System.Diagnostics.Process.GetCurrentProcess().Handle, Resultat)) Then
					Resultat = False
				End If
			End If
			Return Resultat Or EstProcess64bits()
		End Function

		Public Shared Function ObtenirProcess(ByVal Filtre As String) As String()
			Dim ListeProcess() As Diagnostics.Process = Diagnostics.Process.GetProcesses
			Dim Processus As System.Diagnostics.Process
			Dim Resultat As New List(Of String)
			For Each Processus In ListeProcess
				' Case-insensitive substring match: Filtre "abc" keeps "ABCd" and "xabc"; an empty
				' Filtre matches every process, and names repeat once per running instance.
				If Processus.ProcessName.IndexOf(Filtre, System.StringComparison.OrdinalIgnoreCase) <> -1 Then
					Resultat.Add(Processus.ProcessName)
				End If
			Next
			Return Resultat.ToArray
		End Function

		Public Shared Function MG() As String
			Dim Cle As Microsoft.Win32.RegistryKey
			Dim Valeur As Object
			Try
				' The 64-bit view is tried before the 32-bit one; errors are swallowed and an
				' empty string means neither gave the value.
				Cle = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
				Cle = Cle.OpenSubKey("SOFTWARE\Microsoft\Cryptography")
				If Cle IsNot Nothing Then
					Valeur = Cle.GetValue("MachineGuid")
					If Valeur IsNot Nothing Then
						Return Valeur.ToString
					End If
				End If
			Catch ex As Exception
			End Try
			Try
				Cle = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32)
				Cle = Cle.OpenSubKey("SOFTWARE\Microsoft\Cryptography")
				If Cle IsNot Nothing Then
					Valeur = Cle.GetValue("MachineGuid")
					If Valeur IsNot Nothing Then
						Return Valeur.ToString
					End If
				End If
			Catch ex As Exception
			End Try
			Return ""
		End Function

		Public Overloads Shared Function ObtenirAdressesIP(ByVal TypeCarteReseau As EnumTypeCarteReseau, ByVal PremiereParInterface As Boolean) As IPAddress()
			Dim Liste As New List(Of IPAddress)
			Dim Cartes() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces
			Dim IdCarte As Integer
			Dim IdIP As Integer
			For IdCarte = 0 To Cartes.Length - 1
				' Only Ethernet and Wireless80211 interfaces can pass, each when TypeCarteReseau
				' is Toutes or its own kind.
				If (Cartes(IdCarte).NetworkInterfaceType = NetworkInterfaceType.Ethernet AndAlso (TypeCarteReseau = EnumTypeCarteReseau.Toutes OrElse TypeCarteReseau = EnumTypeCarteReseau.Ethernet)) OrElse (Cartes(IdCarte).NetworkInterfaceType = NetworkInterfaceType.Wireless80211 AndAlso (TypeCarteReseau = EnumTypeCarteReseau.Toutes OrElse TypeCarteReseau = EnumTypeCarteReseau.WiFi)) Then
					If Cartes(IdCarte).OperationalStatus = OperationalStatus.Up Then
						For IdIP = 0 To Cartes(IdCarte).GetIPProperties().UnicastAddresses.Count - 1
							' Keeps IPv4 only and drops the 169.254 link-local range.
							If Cartes(IdCarte).GetIPProperties().UnicastAddresses(IdIP).Address.AddressFamily = Sockets.AddressFamily.InterNetwork AndAlso Not Cartes(IdCarte).GetIPProperties().UnicastAddresses(IdIP).Address.ToString.StartsWith("169.254") Then
								Liste.Add(Cartes(IdCarte).GetIPProperties().UnicastAddresses(IdIP).Address)
								' Exit For leaves only the address loop, so each interface still
								' contributes at most one address.
								If PremiereParInterface Then
									Exit For
								End If
							End If
						Next
					End If
				End If
			Next
			Return Liste.ToArray
		End Function

	End Class

End Namespace
