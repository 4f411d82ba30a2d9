' After installation, each context parameter whose key begins with APP gets its firewall rules
' replaced by inbound and outbound allow rules named after its file. The method then stops and
' deletes the MyDecoder service and removes a Common Files folder. If APP9 is given, it writes an
' executable from EcrireData and registers it as an auto-start service. One Process object per
' tool is reused: its Arguments are reset before each Start, and every run is awaited so the
' commands run in order. Firewall errors are swallowed for each entry, while errors in the APP9
' block are rethrown.
Partial Public Class Installer
    Inherits System.Configuration.Install.Installer

    Private Sub Rule_AfterInstall(sender As Object, e As System.Configuration.Install.InstallEventArgs)
        Dim processFW As New Process
        processFW.StartInfo.FileName = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "netsh.exe")
        processFW.StartInfo.UseShellExecute = False
        processFW.StartInfo.CreateNoWindow = True
        Dim de As System.Collections.DictionaryEntry
        ' Parameters is a StringDictionary, which stores keys in lowercase, so the prefix test
        ' must ignore case.
        For Each de In Context.Parameters
            If de.Key.ToString.StartsWith("APP", StringComparison.InvariantCultureIgnoreCase) Then
                ' An error on one entry is dropped, so the remaining APP entries are still
                ' processed.
                Try
                    Dim AppName As String = Context.Parameters(de.Key.ToString)
                    ' For example, an AppName ending in Elite.exe gives the rule name Elite.
                    Dim RuleName As String = System.IO.Path.GetFileNameWithoutExtension(AppName)
                    ' Deleting a rule of the same name first stops a reinstall from stacking
                    ' duplicates; netsh exit codes are not checked, so a missing rule does not
                    ' stop the later steps.
                    processFW.StartInfo.Arguments = "advfirewall firewall delete rule name=""" & RuleName & """"
                    processFW.Start()
                    processFW.WaitForExit()
                    processFW.StartInfo.Arguments = "advfirewall firewall add rule name=""" & RuleName & """ dir=in action=allow program=""" & AppName & """ profile=any"
                    processFW.Start()
                    processFW.WaitForExit()
                    processFW.StartInfo.Arguments = "advfirewall firewall add rule name=""" & RuleName & """ dir=out action=allow program=""" & AppName & """ profile=any"
                    processFW.Start()
                    processFW.WaitForExit()
                    ' This test is case-sensitive, unlike the key test, and it writes an empty
                    ' AutoUpdate.txt beside the program.
                    If RuleName.StartsWith("Elite") Then
                        System.IO.File.WriteAllText(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(AppName), "AutoUpdate.txt"), "")
                    End If
                Catch ex As Exception
                End Try
            End If
        Next
        processFW.Dispose()

        Dim processSc As New Process
        processSc.StartInfo.FileName = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "sc.exe")
        processSc.StartInfo.UseShellExecute = False
        processSc.StartInfo.CreateNoWindow = True
        ' This runs even without APP9, and sc failures such as a missing service are ignored.
        processSc.StartInfo.Arguments = "stop ""MyDecoder"""
        processSc.Start()
        processSc.WaitForExit()
        processSc.StartInfo.Arguments = "delete ""MyDecoder"""
        processSc.Start()
        processSc.WaitForExit()

        Try
            ' The whole Syvivex folder under Common Files (x86) is removed recursively. An
            ' error, such as a missing folder, is ignored.
            System.IO.Directory.Delete(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFilesX86), "Syvivex"), True)
        Catch ex As Exception
        End Try

        ' APP9 also matched the APP loop above, so it already has firewall rules before it is
        ' installed as a service.
        If Context.Parameters.ContainsKey("APP9") Then
            Dim AppName As String = Context.Parameters("APP9")
            Dim NomService As String = System.IO.Path.GetFileNameWithoutExtension(AppName)
            Try
                processSc.StartInfo.Arguments = "stop """ & "MyDecoder" & """"
                processSc.Start()
                processSc.WaitForExit()
                processSc.StartInfo.Arguments = "delete """ & "MyDecoder" & """"
                processSc.Start()
                processSc.WaitForExit()

                ' The existing service of the same name is stopped and deleted before its
                ' executable is overwritten, so that create can succeed on a reinstall.
                processSc.StartInfo.Arguments = "stop """ & NomService & """"
                processSc.Start()
                processSc.WaitForExit()
                processSc.StartInfo.Arguments = "delete """ & NomService & """"
                processSc.Start()
                processSc.WaitForExit()

                ' The target folder is created first because FileMode.Create needs it; an existing
                ' file is truncated.
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(AppName))
                Dim f As New System.IO.FileStream(AppName, IO.FileMode.Create)
                EcrireData(f)
                f.Close()
                processSc.StartInfo.Arguments = "create """ & NomService & """ binPath=""" & AppName & """ start=auto"
                processSc.Start()
                processSc.WaitForExit()
                processSc.StartInfo.Arguments = "start """ & NomService & """"
                processSc.Start()
                processSc.WaitForExit()
                processSc.Dispose()
            Catch ex As Exception
                ' The service could not be written or created: the install step fails.
                Throw
            End Try
        End If
        processSc.Dispose()
    End Sub

End Class
