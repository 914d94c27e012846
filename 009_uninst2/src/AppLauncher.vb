''' <summary>
''' Starts one external command without a shell and with no window, using the path, working
''' directory and arguments fixed at construction, and returns the running process so the caller can
''' read its output and wait for it.
''' </summary>
Public Class AppLauncher

    Public app2Launch As String
    Public app2LaunchDir As String
    Public app2LaunchArgs As String

    Public Sub New(ByVal path As String, ByVal dir As String, ByVal args As String)
        app2Launch = path
        app2LaunchDir = dir
        app2LaunchArgs = args
    End Sub

    Public Function Run() As Process

        Dim p As New ProcessStartInfo(app2Launch)
        p.WorkingDirectory = app2LaunchDir
        p.UseShellExecute = False
        ' Output redirection needs UseShellExecute set to False, and the caller must read
        ' StandardOutput.
        p.RedirectStandardOutput = True
        p.WindowStyle = ProcessWindowStyle.Hidden
        p.CreateNoWindow = True
        p.Arguments = app2LaunchArgs

        Utilities.LogWrite(Utilities.LogEventType.Information, "Run: " & app2Launch & " " & app2LaunchArgs)

        ' Start the process with the info we specified.
        Return System.Diagnostics.Process.Start(p)

    End Function

End Class
