Imports System.IO
Imports System.Threading
Imports PSImport
Imports Xunit

''' <summary>
''' PSImport started as the README starts it, from its folder, against the EnumDb stand-in (it lists
''' a vistadb engine): with the embedded engine's data folder present the scan opens it in
''' Explorer.exe (the stand-in beside the program) and holds on its notice; the scan's progress
''' dialog after the user's cancel.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub TheScanOpensTheVistaDbDataFolderInExplorer()
        ' %ProgramFiles% is empty under Mono.
        Dim data As String = "/RALVAVAN/One Album Server/WWWROOT_vistaDb/Data/"
        ' The topmost folder that the test makes, removed after it.
        Dim made As String = Nothing
        Dim dir As String = data.TrimEnd("/"c)
        Do Until Directory.Exists(dir)
            made = dir
            dir = Path.GetDirectoryName(dir)
        Loop
        Directory.CreateDirectory(data)
        Dim exe As String = GetType(FormMain).Assembly.Location
        Dim psimport As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.WorkingDirectory = Path.GetDirectoryName(exe), .UseShellExecute = False})
        Dim explorer As String() = Nothing
        Try
            ' A just-started process shows its parent's command line until it leaves the fork.
            Dim deadline As Date = Now.AddSeconds(30)
            Do While explorer Is Nothing AndAlso Now < deadline AndAlso Not psimport.HasExited
                Thread.Sleep(200)
                For Each p As Process In Process.GetProcesses()
                    Try
                        Dim cmd As String() = File.ReadAllText("/proc/" & p.Id & "/cmdline").TrimEnd(ChrW(0)).Split(ChrW(0))
                        If cmd(0).EndsWith("/Explorer.exe") Then
                            explorer = cmd
                            p.Kill()
                        End If
                    Catch ex As IOException
                        ' Ended meanwhile.
                    End Try
                Next
            Loop
            Assert.False(psimport.HasExited, "PSImport ended")
            Assert.NotNull(explorer)
            Assert.Equal(data, String.Join(" ", explorer.Skip(1)))
        Finally
            If Not psimport.HasExited Then psimport.Kill()
            If made IsNot Nothing Then Directory.Delete(made, True)
        End Try
    End Sub

    <Fact>
    Public Sub TheScanCancelledByTheUserTakesNoFurtherSteps()
        Using form As New FormProgress
            form.Show()
            Dim callback As IProgressCallback = form
            callback.Begin(0, 3)
            ' The user's cancel closes the dialog while the scan goes on to its next engine.
            form.Close()
            callback.SetText("Check SQL connection: sql2000")
            callback.StepTo(1)
            Assert.True(callback.IsAborting)
        End Using
    End Sub

End Class
