Imports System.IO
Imports Xunit

''' <summary>
''' uninst2.exe run as its users run it, with the net and InstallUtil stand-ins (stubs/ServiceTools,
''' put on PATH by its ci-start.sh) acting on a services list of the test's own.
''' </summary>
Public Class UninstallTest

    <Fact>
    Public Sub StopsAndUninstallsTheServiceAndLogsBothOutputs()
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "uninst2test" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Dim sBin As String = Path.GetDirectoryName(GetType(UninstallTest).Assembly.Location)
        For Each sFile As String In Directory.GetFiles(sBin, "*.dll").Concat(Directory.GetFiles(sBin, "uninst2.exe*"))
            File.Copy(sFile, Path.Combine(sDir, Path.GetFileName(sFile)))
        Next
        File.Copy(Path.Combine(sBin, "uninst2.exe"), Path.Combine(sDir, "PSBSrv.exe"))
        ' The program starts the tools in "<exe folder>\", a name Mono cannot enter: a link stands for it
        ' (the argument line reads "\\" as one backslash).
        Run("ln", "-s " & sDir & " " & sDir & "\\", Nothing)
        Dim sServices As String = Path.Combine(sDir, "services")
        File.WriteAllText(sServices, "Ralvavan Backup Service|running|" & Path.Combine(sDir, "PSBSrv.exe") & vbLf)

        Try
            Run("mono", """" & Path.Combine(sDir, "uninst2.exe") & """", sServices)

            Dim sLog As String = File.ReadAllText(Path.Combine(sDir, "uninst2.log"))
            Assert.Contains("Program uninst2", sLog)
            Assert.Contains("Run: net stop ""Ralvavan Backup Service""", sLog)
            Assert.Contains("The Ralvavan Backup Service service was stopped successfully.", sLog)
            Assert.Contains("Service Ralvavan Backup Service was successfully removed from the system.", sLog)
            Assert.Contains("Program stopped", sLog)
            Assert.Equal("", File.ReadAllText(sServices).Trim())
        Finally
            Run("rm", "-rf " & sDir & " " & sDir & "\\", Nothing)
        End Try
    End Sub

    Private Sub Run(ByVal sExe As String, ByVal sArgs As String, ByVal sServices As String)
        Dim psi As New ProcessStartInfo(sExe, sArgs)
        psi.UseShellExecute = False
        psi.RedirectStandardError = True
        If sServices IsNot Nothing Then psi.EnvironmentVariables("SERVICES_FILE") = sServices
        Using p As Process = Process.Start(psi)
            p.StandardError.ReadToEnd()
            Assert.True(p.WaitForExit(60000))
        End Using
    End Sub
End Class
