<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers shared by the tests: the repository's folders, a scratch folder, waiting, controls
''' on a form.
''' </summary>
Friend Module Commun

    Friend Function DossierDepot() As String
        Dim Dossier As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(Dossier, "stubs"))
            Dossier = Path.GetDirectoryName(Dossier.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return Dossier
    End Function

    Friend Function DossierTemporaire() As String
        Dim Dossier As String = Path.Combine(Path.GetTempPath(), "syvivex-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Dossier)
        Return Dossier
    End Function

    ''' <summary>A TCP port that nothing listens on, on 127.0.0.1.</summary>
    Friend Function PortLibre() As Integer
        Dim Libre As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Libre.Start()
        PortLibre = CType(Libre.LocalEndpoint, Net.IPEndPoint).Port
        Libre.Stop()
    End Function

    Friend Function Attendre(Condition As Func(Of Boolean), Optional Secondes As Integer = 10) As Boolean
        Dim Limite As Date = Date.Now.AddSeconds(Secondes)
        While Not Condition() AndAlso Date.Now < Limite
            Threading.Thread.Sleep(20)
            Application.DoEvents()
        End While
        Return Condition()
    End Function

    ''' <summary>Puts the control on the shown form and gives it the focus.</summary>
    Friend Sub Afficher(Fenetre As Form, Controle As Control)
        Fenetre.Controls.Add(Controle)
        Application.DoEvents()
        Controle.Focus()
        Application.DoEvents()
    End Sub

    ''' <summary>Calls one of the control's protected methods, as Windows Forms dispatches to it.</summary>
    Friend Sub Appeler(Controle As Control, Methode As String, Arguments As EventArgs)
        Controle.GetType().GetMethod(Methode, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Controle, {Arguments})
    End Sub

End Module

''' <summary>
''' Windows Forms under Mono is bound to the thread that first uses it: every test that shows a
''' control runs its body on this one thread.
''' </summary>
Friend Class FilUI
    Private Shared ReadOnly _Taches As New Concurrent.BlockingCollection(Of Action)
    Private Shared _Fil As Threading.Thread

    Friend Shared Sub Executer(Corps As Action)
        SyncLock _Taches
            If _Fil Is Nothing Then
                _Fil = New Threading.Thread(Sub()
                                                For Each Tache In _Taches.GetConsumingEnumerable()
                                                    Tache()
                                                Next
                                            End Sub) With {.IsBackground = True}
                _Fil.SetApartmentState(Threading.ApartmentState.STA)
                _Fil.Start()
            End If
        End SyncLock
        Dim Erreur As Exception = Nothing
        Dim Fin As New Threading.ManualResetEvent(False)
        _Taches.Add(Sub()
                        Try
                            Corps()
                        Catch ex As Exception
                            Erreur = ex
                        Finally
                            Fin.Set()
                        End Try
                    End Sub)
        Fin.WaitOne()
        If Erreur IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(Erreur).Throw()
    End Sub

    ''' <summary>Runs Corps on the UI thread with a shown form, closed after.</summary>
    Friend Shared Sub SurFormulaire(Corps As Action(Of Form))
        Executer(Sub()
                     Dim Fenetre As New Form With {.Size = New Size(600, 400), .StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0)}
                     Fenetre.Show()
                     Try
                         Corps(Fenetre)
                     Finally
                         Fenetre.Close()
                     End Try
                 End Sub)
    End Sub
End Class
