''' <summary>
''' Appends timestamped lines to a daily text file under the common application data folder,
''' filtered by a configured switch level. The exception overloads format the exception's details
''' and pass them through the string overload. The shared constructor sets up the listener once,
''' before the first call.
''' </summary>
Public Class TraceApp
    Private Shared _Switch As TraceSwitch
    Private Shared _Listener As TextWriterTraceListener

    Shared Sub New()
        Try
            ' The switch takes its level from the mySwitch configuration entry and is Off when
            ' that entry is absent, so nothing is written.
            _Switch = New TraceSwitch("mySwitch", "")
            Dim Path As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & My.Application.Info.CompanyName & "\" & My.Application.Info.AssemblyName & "\Trace"
            If Not IO.Directory.Exists(Path) Then IO.Directory.CreateDirectory(Path)
            ' The date is fixed when the type initializes, so a long-running process keeps writing
            ' to its first day's file.
            _Listener = New TextWriterTraceListener(Path & "\" & Date.Now.ToString("yyyy-MM-dd") & ".txt")
            Trace.Listeners.Add(_Listener)
            ' With AutoFlush, each line reaches the file without an explicit Flush.
            Trace.AutoFlush = True
        Catch ex As Exception
            Trace.WriteLine("Message : " & ex.Message & vbCrLf & "Pile : " & ex.StackTrace)
        End Try
    End Sub

    Public Shared Sub Ecrire(ByVal TypeMessage As TraceLevel, ByVal Message As String)
        ' TraceLevel runs from Off (0) to Verbose (4); a switch set to Warning writes Error and
        ' Warning messages but not Info.
        If _Switch.Level >= TypeMessage Then Trace.WriteLine(Date.Now.ToString("HH:mm:ss.fff") & vbTab & Message)
    End Sub

    Public Shared Sub Ecrire(ByVal ex As Exception)
        ' Error level lets an exception pass every switch level except Off.
        Ecrire(TraceLevel.Error, ex)
    End Sub

    ''' <summary>
    ''' Only the first level of inner exception is included; Version.ToString(3) gives
    ''' major.minor.build.
    ''' </summary>
    Public Shared Sub Ecrire(ByVal TypeMessage As TraceLevel, ByVal ex As Exception)
        Dim sb As New System.Text.StringBuilder
        sb.Append("Exception " & My.Application.Info.AssemblyName & " v" & My.Application.Info.Version.ToString(3) & vbCrLf & _
            "Source : " & ex.Source & vbCrLf & _
            "Message : " & ex.Message & vbCrLf)
        If ex.TargetSite IsNot Nothing Then sb.Append("TargetSite : " & ex.TargetSite.ToString & vbCrLf)
        sb.Append("Stack Trace : " & ex.StackTrace & vbCrLf)
        If ex.InnerException IsNot Nothing Then
            sb.Append("Inner Source : " & ex.InnerException.Source & vbCrLf & _
            "Inner Message : " & ex.InnerException.Message & vbCrLf)
            If ex.InnerException.TargetSite IsNot Nothing Then sb.Append("Inner TargetSite : " & ex.InnerException.TargetSite.ToString & vbCrLf)
            sb.Append("Inner Stack Trace : " & ex.InnerException.StackTrace & vbCrLf)
        End If
        Ecrire(TypeMessage, sb.ToString)
    End Sub

End Class
