' Starts the import application. It sets the backup root and log folder, names the log and help
' files after the executable, and asks a web service for the database engines and their connection
' strings, stopping on any failure or empty answer. After refusing a second running instance, it
' shows a FormProgress dialog while DoScanSQL, on a thread pool thread, turns the listed engines
' it supports into IDbEngine objects in FormMain.lstSQL. The worker's EndOfWork closes the dialog,
' and FormMain runs only if at least one engine was kept.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Threading

Module Main
    ''' <summary>
    ''' Title shown on the progress dialog and used in the already-running message.
    ''' </summary>
    Public mwin As String = "Ralvavan import wizard"
    ' Program initiator
    ' Initialize global information and check enum service
    <STAThread()> _
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.DoEvents()
        FormMain.sBackupRoot = Utilities.GetBackupPath()
        ' When no backup path is stored yet, the user's documents folder is used and saved, so
        ' later runs find it at once.
        If FormMain.sBackupRoot = "" Then
            FormMain.sBackupRoot = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            Utilities.SetBackupPath(FormMain.sBackupRoot)
        End If
        ' The log folder must exist before any LogWrite, so a failure here ends the program
        ' without logging.
        If Not Utilities.BuildSpecialFolder(FormMain.sBackupRoot, Utilities.FolderType.Log) Then
            FormMain.ErrorMessage("Main", "Couldn't create log folder")
            Exit Sub
        End If

        ' For an executable at C:\App\PSImport.EXE, the path is lowered to c:\app\psimport.exe,
        ' its extension changed to c:\app\psimport.log, and only psimport.log kept, prefixed with
        ' Utilities.ldir.
        FormMain.sLogName = Utilities.ldir & Path.GetFileName(Path.ChangeExtension(Application.ExecutablePath.ToLower, ".log"))
        Utilities.LogPath(FormMain.sLogName)

        Utilities.LogWrite(Utilities.LogEventType.Information, "Program " & Application.ProductName & " " & _
                Application.ProductVersion & " started" & vbCrLf)

        ' The help file name is derived the same way, giving psimport.chm, but without a folder
        ' prefix.
        Dim sHlp As String = Path.GetFileName(Path.ChangeExtension(Application.ExecutablePath.ToLower, ".chm"))
        Utilities.HlpPath(sHlp)

        ' Check if anybody out there (and alive) can support this function
        FormMain.lstWebSQL = New List(Of SQLProperty)
        Try
            Dim ws As enumDb.Service = New enumDb.Service()
            ' Only the first table of the returned DataSet is read.
            Dim ds As DataSet = ws.ElveTia()
            Using ds
                Dim dt As DataTable = ds.Tables(0)
                Using dt
                    ' A table named "error", in any case and with spaces trimmed, carries a
                    ' failure message; the first column of its first row is shown, and Main
                    ' returns at once.
                    If dt.TableName.Trim.ToLower = "error" Then
                        For Each dr As DataRow In dt.Rows
                            FormMain.ErrorMessage("Main", dr(0).ToString)
                            Exit Sub
                        Next
                    Else
                        ' Every row must have Engine, Prefix and Connection columns; a missing
                        ' column throws and is caught below like a failed connection.
                        For Each dr As DataRow In dt.Rows
                            Dim p As New SQLProperty
                            p.sEngine = dr("Engine").ToString()
                            p.sPrefix = dr("Prefix").ToString()
                            p.sConnection = dr("Connection").ToString()
                            FormMain.lstWebSQL.Add(p)
                        Next
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' Any exception from creating the service, the call or reading rows ends the program
            ' after it is logged.
            FormMain.ErrorMessage("Main", "Couldn't connect to Web service for RALVAVAN enumeration")
            Utilities.LogWrite(Utilities.LogEventType.Error, "Main: " & ex.Message)
            Exit Sub
        End Try
        If FormMain.lstWebSQL.Count = 0 Then
            FormMain.ErrorMessage("Main", "Not found Ralvavan Web service or any SQL engine!")
            Exit Sub
        End If

        ' Checked only after the web query, so a second instance still contacts the service before
        ' it stops; End terminates the process outright.
        If Utilities.RunningInstance() IsNot Nothing Then
            FormMain.ErrorMessage("Main", mwin & " already running")
            End
        End If

        ' The list is created before the worker is queued because DoScanSQL appends to it.
        FormMain.lstSQL = New List(Of IDbEngine)
        Using form As New FormProgress
            form.StartPosition = FormStartPosition.CenterScreen
            form.Text = mwin
            ' The form itself is the worker's IProgressCallback. Its Begin waits until OnLoad has
            ' run, so the worker cannot touch the dialog before ShowDialog has loaded it.
            ThreadPool.QueueUserWorkItem(AddressOf DoScanSQL, form)
            ' Blocks until the worker's EndOfWork closes the dialog, or until the user closes it,
            ' which signals the worker to abort.
            form.ShowDialog()
        End Using
        If FormMain.lstSQL.Count <= 0 Then
            FormMain.ErrorMessage("Main", "No supported RALVAVAN database types are found!")
            Exit Sub
        End If

        ' Returns only when the main form's message loop ends, after which the stop is logged.
        Application.Run(New FormMain())

        Utilities.LogWrite(Utilities.LogEventType.Information, "Program stopped")
    End Sub

    ''' <summary>
    ''' Runs on a thread pool thread. It reports progress through the callback and fills
    ''' FormMain.lstSQL from FormMain.lstWebSQL in order.
    ''' </summary>
    Private Sub DoScanSQL(ByVal status As Object)
        Dim callback As IProgressCallback = DirectCast(status, IProgressCallback)

        Dim i As Integer
        ' Data folder of the embedded database, checked only for the "vistadb" entry.
        Dim szRoot As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\RALVAVAN\One Album Server\WWWROOT_vistaDb\Data\"

        Try
            ' With three listed engines, the range is 0 to 3, and StepTo moves the bar to 0, 1 and
            ' 2.
            callback.Begin(0, FormMain.lstWebSQL.Count)

            For i = 0 To FormMain.lstWebSQL.Count - 1
                ' Update the status and check if the user aborted
                callback.SetText(String.Format("Check SQL connection: {0}", FormMain.lstWebSQL(i).sEngine))
                ' Moves the bar to the index of the entry now being checked.
                callback.StepTo(i)
                ' Checked before and after each entry. Exit Try jumps straight to Finally, so the
                ' dialog still gets EndOfWork.
                If (callback.IsAborting) Then
                    Exit Try
                End If
                Dim engine As IDbEngine = Nothing
                Utilities.LogWrite(Utilities.LogEventType.Information, "Checked Ralvavan SQL engine: " + FormMain.lstWebSQL(i).sEngine)
                ' Engine names match in any letter case. Unlisted engines leave engine as Nothing
                ' and are only logged.
                Select Case FormMain.lstWebSQL(i).sEngine.ToLower
                    Case "vistadb"
                        ' Opens the data folder only if it exists; the notice is shown either way.
                        If Directory.Exists(szRoot) Then
                            ' The folder in this system's separators: Mono reads a backslash in the
                            ' arguments as an escape (a last one fails the start).
                            Process.Start("Explorer.exe", szRoot.Replace("\"c, Path.DirectorySeparatorChar))
                        End If
                        Utilities.LogWrite(Utilities.LogEventType.Information, "Not supported: " + FormMain.lstWebSQL(i).sEngine)
                        ' The message box is shown from the worker thread and holds the scan until
                        ' it is dismissed.
                        MessageBox.Show("Attention: Found embeded version of RALVAVAN database on this computer. " + _
                        "But this import utility does not support the embeded version of RALVAVAN database data files. " + _
                        "For import to the embeded version, (1) go to RALVAVAN Browser, select the File Menu, log out then quit RALVAVAN application, " & _
                        "(2) Go to the Control Panel, Administrative Tools, Services, Ultidev Cassini Web Server, hit the stop button, " & _
                        "(3) copy and paste the import-data into the 'pop-up' RALVAVAN Server 'Data' folder. If the files are still locked, reboot this computer and try again. " & _
                        "(4)Launch RALVAVAN application again. Send email to support@vendor.example if you need further assistance.")
                        ' Skips the engine setup and the second abort check for this entry.
                        Continue For
                    ' Both server names map to the same MSSQLEngine class; only the description
                    ' set below tells them apart.
                    Case "sql2000"
                        engine = New MSSQLEngine
                    Case "sql2005"
                        engine = New MSSQLEngine
                End Select
                If (engine IsNot Nothing) Then
                    engine.SetDescription(FormMain.lstWebSQL(i).sEngine)
                    engine.SetDbPicture(FormMain.lstWebSQL(i).sPrefix)
                    engine.SetConnection(FormMain.lstWebSQL(i).sConnection)
                    ' Engine errors are reported through FormMain.ErrorMessage, the same routine
                    ' Main uses.
                    AddHandler engine.ErrorEvent, AddressOf FormMain.ErrorMessage
                    FormMain.lstSQL.Add(engine)
                    Utilities.LogWrite(Utilities.LogEventType.Information, "Found Ralvavan SQL engine: " + FormMain.lstWebSQL(i).sEngine)
                End If
                If (callback.IsAborting) Then
                    Exit Try
                End If
            Next
        Catch threadAbortException As ThreadAbortException
        Catch threadInterruptedException As ThreadInterruptedException
        Finally
            ' EndOfWork closes the dialog so ShowDialog in Main returns. After the user has closed
            ' the form, requiresClose is False and the call does nothing.
            If (callback IsNot Nothing) Then
                callback.EndOfWork()
            End If
        End Try
    End Sub

End Module
