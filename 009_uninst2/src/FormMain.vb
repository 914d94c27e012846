''' <summary>
''' Runs a two-step uninstall while the form loads and logs each tool's output. It first stops the
''' backup service with net. Only if that process starts does it unregister the service executable
''' next to this program, using the .NET Framework InstallUtil. Both tools use this program's folder
''' as their working directory. Any exception is caught and logged as an error, and the form then
''' closes itself, which writes the stop message.
''' </summary>
Public Class FormMain
    Inherits System.Windows.Forms.Form

    <STAThread()> _
    Public Shared Sub Main()

        Application.Run(My.Forms.FormMain)

    End Sub 'Main

#Region " Constructors "
    Sub New()
        MyBase.New()
        '
        'Required by Windows Form Designer support
        '
        InitializeComponent()
    End Sub 'New
#End Region


    Protected Overrides Sub OnLoad(ByVal e As EventArgs)

        Dim args As String() = System.Environment.GetCommandLineArgs()

        Dim logPath As String = System.IO.Path.ChangeExtension(System.Windows.Forms.Application.ExecutablePath.ToLower(), ".log")
        Utilities.LogPath(logPath)

        Utilities.LogWrite(Utilities.LogEventType.Information, "Program " & Application.ProductName & " " & Application.ProductVersion & " started" & vbCrLf)
        Me.Cursor = Cursors.WaitCursor

        Try
            ' current directory
            Dim currentDir As String = IO.Path.GetDirectoryName(args(0))
            If Not currentDir.EndsWith("\") Then
                currentDir += "\"
            End If


            ' uninstallation process

            Dim uninstUtilsPath As String = System.Environment.SystemDirectory.ToLower().Replace("system32", "")
            If Not uninstUtilsPath.EndsWith("\") Then
                uninstUtilsPath += "\"
            End If

            Dim al As AppLauncher

            Dim procPath As String
            Dim procDir As String
            Dim procArgs As String

            Dim p As Process
            Dim output As String

            ' 1) stop Service
            procPath = "net"
            procDir = currentDir
            procArgs = "stop ""Ralvavan Backup Service"""

            al = New AppLauncher(procPath, procDir, procArgs)

            p = al.Run()
            If Not p Is Nothing Then
                ' All output is read before WaitForExit, so step 2 starts only after net has
                ' finished stopping the service.
                output = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                Utilities.LogWrite(Utilities.LogEventType.Information, output)


                '' After stopping the service you can run uninstutil

                ' 2) uninstall service
                procPath = uninstUtilsPath & "Microsoft.NET\Framework\v2.0.50727\InstallUtil.exe"
                procDir = currentDir

                Dim srvPath = currentDir & "PSBSrv.exe"

                procArgs = """" & srvPath & """ /u"

                Dim al2 As New AppLauncher(procPath, procDir, procArgs)

                p = al2.Run()
                If Not p Is Nothing Then
                    output = p.StandardOutput.ReadToEnd()
                    p.WaitForExit()
                    Utilities.LogWrite(Utilities.LogEventType.Information, output)
                End If
            End If

        Catch ex As Exception
            Utilities.LogWrite(Utilities.LogEventType.Error, ex.Message)
        Finally
            Me.Cursor = Cursors.Default
            Me.Close()
        End Try

    End Sub


    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        Utilities.LogWrite(Utilities.LogEventType.Information, "Program stopped")
    End Sub

End Class
