' Main window of a desktop backup tool. A MozBar side pane dispatches to options, immediate
' backup, log viewing, web help and about screens, and a list view with three status pictures
' summarises the report file. An immediate backup runs in this order: a login prompt for each used
' SQL Server engine, then browBackupClick fills ralvavandb with matching databases, then DoBackup
' runs on a thread-pool thread while the modal FormProgress dialog blocks the UI thread. For SQL
' Server databases DoBackup ends other sessions, detaches the database, copies its files through
' FileCopy and attaches it again; VistaDB files are copied directly. The list ralvavandb, the
' rCode field and bWorkDone carry state between the UI thread and the worker, and the click
' handlers count the IsBackuped flags afterwards to record success in m_Settings.
Imports Pabo.MozBar
Imports VistaDB
Imports System.Data.SqlClient
Imports System.Threading
Imports System.IO
Imports System.Reflection
Imports Utilities

Public Class FormMain

#Region " My Variables "

    Public Shared lstWebSQL As IList(Of SQLProperty) = Nothing

    ''' <summary>
    ''' Engines the user can back up; the backup handlers and browBackupClick visit only entries
    ''' whose GetUsed is true, and branch on the lowercased GetDescription being "vistadb",
    ''' "sql2000" or "sql2005".
    ''' </summary>
    Public Shared lstSQL As IList(Of IDbEngine) = Nothing

    ''' <summary>
    ''' Result of the last background backup. DoBackup writes it on the worker thread, and
    ''' browBackupClick returns it once the progress dialog has closed. browBackupClick resets it to
    ''' RET_SUCCESS before queuing the work.
    ''' </summary>
    Private rCode As RetCode = RetCode.RET_SUCCESS

    Private _statusBar As StatusBar

    ''' <summary>
    ''' Created anew for each backup in browBackupClick and disposed in its Finally. FileCopy
    ''' reports progress and reads the abort flag through it, so FileCopy may only run while a
    ''' backup is in progress.
    ''' </summary>
    Private progressDialog As FormProgress = Nothing

    ''' <summary>
    ''' False while DoBackup runs; the progress dialog is kept open until then.
    ''' </summary>
    Private bWorkDone As Boolean = True

    ''' <summary>
    ''' Item last selected in the pane. FormMain_Load sets it to item 0 so that Enter in
    ''' MozPane1_KeyUp has an item before any selection event.
    ''' </summary>
    Private mozItem As Pabo.MozBar.MozItem

    Private _files As ArrayList = New ArrayList
    Public ReadOnly Property Files() As IList
        Get
            Return _files
        End Get
    End Property

    ''' <summary>
    ''' Handed to SetBackupPath when the form closes.
    ''' </summary>
    Public Shared sBackupRoot As String = String.Empty

    Public Shared sBackupSQL As String = String.Empty

    ''' <summary>
    ''' Passed as the argument to Notepad by browViewClick.
    ''' </summary>
    Public Shared sLogName As String = ""

    ''' <summary>
    ''' Report file read by Refresh_Status and handed to RptPath when a backup starts; its lines
    ''' drive the status pictures.
    ''' </summary>
    Public Shared sReportName As String = "PSBackup.rpt"

    Public Shared sConfigName As String = "PSBSrv.exe.config"

    ''' <summary>
    ''' True once the user has aborted; it is set from the progress dialog's IsAborting in FileCopy
    ''' and from FileCopy's result in DoBackup.
    ''' </summary>
    Private bCancel As Boolean = False

    ''' <summary>
    ''' Cleared and refilled by browBackupClick through the two Enum functions, which only append.
    ''' It is then walked by DoBackup and counted by the click handlers.
    ''' </summary>
    Private ralvavandb As ArrayList = New ArrayList   'Список баз данных для обработки

    ''' <summary>
    ''' Opened through the shell by browHelpClick.
    ''' </summary>
    Private sHelpURL As String = "http://www.backup-tools.example/site/tools.shtml"

#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region " Helper functions "

    ''' <summary>
    ''' Returns the first other process that has the same process name as this one, and only when
    ''' this executing assembly's file name is psbackup.exe (compared case-insensitively). Otherwise
    ''' it returns Nothing, and browBackupClick then goes ahead.
    ''' </summary>
    Public Shared Function BackupInstance() As Process
        Dim CurrentProcess As Process = Process.GetCurrentProcess
        Dim BackupsByName As Process() = Process.GetProcessesByName(CurrentProcess.ProcessName)
        Dim sRunningProcess As String = "PSBackup.exe"

        sRunningProcess = sRunningProcess.ToLower()

        For Each Backup As Process In BackupsByName
            If Backup.Id <> CurrentProcess.Id Then
                ' Slashes are turned into backslashes so that Path.GetFileName finds the last
                ' segment.
                Dim sFileName As String = Assembly.GetExecutingAssembly.Location.Replace("/", "\")
                Dim sName As String = Path.GetFileName(sFileName).Trim.ToLower

                If sName = sRunningProcess Then
                    Return Backup
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Logs the message as an error and then shows it in a modal box, so every user-facing error
    ''' also lands in the log.
    ''' </summary>
    Public Shared Sub ErrorMessage(ByVal sSource As String, ByVal sMsg As String)
        LogWrite(LogEventType.Error, sSource & ": " & sMsg)
        MsgBox(sSource & ": " & sMsg, MsgBoxStyle.Exclamation, "Ralvavan Database Backup & Scheduler")
    End Sub

    ''' <summary>
    ''' Copies source to dest in 65535-byte chunks and updates the progress dialog between chunks.
    ''' It returns True when the user aborted, either before or during the copy, and False after a
    ''' full copy. Read or write errors are logged and rethrown so that DoBackup skips to
    ''' reattaching. iPos is the index of the database being processed and sets the position of the
    ''' progress bar.
    ''' </summary>
    Public Function FileCopy(ByRef source As String, ByRef dest As String, ByVal iPos As Long) As Boolean
        progressDialog.SetText("Copy: " & Path.GetFileName(source))
        Application.DoEvents()

        ' dest is opened with FileMode.CreateNew below, which fails on an existing file, so any
        ' earlier copy must be deleted first. If the delete fails, the exception goes to DoBackup.
        If IO.File.Exists(dest) Then

            RLogWrite(Utilities.LogEventType.Warning, "  File " & Path.GetFileName(dest) & " already exists and will overwrite") 'Delete old file

            Try
                IO.File.Delete(dest)
            Catch ex As Exception
                RLogWrite(Utilities.LogEventType.Error, "FileCopy: " & dest & " " & ex.Message)
                Throw
            End Try
        End If

        Dim sfs, dfs As FileStream
        sfs = Nothing : dfs = Nothing
        Dim fileSize As Long = 0
        progressDialog.StepTo(CInt(iPos))
        progressDialog.SetText(Path.GetFileName(source))
        bCancel = progressDialog.IsAborting
        If bCancel Then
            LogWrite(LogEventType.Information, "User cancel backup: " & Path.GetFileName(source))
            Return True
        End If

        Try
            ' The loop stops once fileSize reaches this length, or earlier if Read returns 0.
            Dim iTotalLen As Long = FileLen(source)

            sfs = IO.File.Open(source, IO.FileMode.Open, IO.FileAccess.Read)
            dfs = IO.File.Open(dest, IO.FileMode.CreateNew, IO.FileAccess.Write)

            Dim buf(65535) As Byte

            While (fileSize < iTotalLen)
                ' Percent copied so far. For example, after two full chunks of a 262140-byte file,
                ' 131070 * 100 / 262140 gives "50.00%".
                Dim nProc As Double = (CDbl(fileSize) * 100) / iTotalLen

                progressDialog.StepTo(CInt(iPos))
                progressDialog.SetText(Path.GetFileName(source) & ": " & nProc.ToString("F2") & "%")

                bCancel = progressDialog.IsAborting
                If bCancel Then
                    LogWrite(LogEventType.Information, "User cancel backup: " & Path.GetFileName(source))
                    Return True
                End If

                ' Lets the dialog repaint and handle the Cancel click between chunks.
                Application.DoEvents()
                ' Asks for 65535 bytes, although buf holds 65536, and writes exactly as many bytes
                ' as were read. A short final chunk therefore adds only its real length.
                Dim readBytes As Integer = sfs.Read(buf, 0, 65535)
                If (readBytes <= 0) Then
                    Exit While
                Else
                    If (65535 = readBytes) Then
                        dfs.Write(buf, 0, 65535)
                    Else
                        dfs.Write(buf, 0, readBytes)
                    End If

                    fileSize += readBytes
                End If
            End While
        Catch ex As Exception
            ' Copy errors are logged here and thrown on, so DoBackup skips the database.
            RLogWrite(Utilities.LogEventType.Error, "FileCopy: " & ex.Message)
            Throw
        Finally
            If sfs IsNot Nothing Then
                sfs.Close() : sfs = Nothing
            End If
            If dfs IsNot Nothing Then
                dfs.Close() : dfs = Nothing
            End If
        End Try
    End Function

#End Region

#Region " Event Handlers "

    Private Sub FormMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Create Status bar
        _statusBar = New StatusBar
        Me.Controls.Add(_statusBar)

        Me.CenterToParent()

        _statusBar.Text = "Program options"

        mozItem = Me.MozPane1.Items(0)

        ' Loads the report file so the icons and list reflect the last backup when the window
        ' opens.
        Refresh_Status()
    End Sub

    Private Sub MozPane1_ItemClick(ByVal sender As Object, ByVal e As Pabo.MozBar.MozItemClickEventArgs) Handles MozPane1.ItemClick

        ' Each case highlights its pane item, runs the action, and then returns the selection to
        ' item 0 (Setup).
        Select Case e.MozItem.Text
            Case "Setup"
                Me.MozPane1.SelectItem(0)
                _statusBar.Text = "Program options"
                'Show options dialog
                Me.browOptionsClick()
                Me.Select()
                Me.MozPane1.SelectItem(0)
            Case "Backup"
                Me.MozPane1.SelectItem(1)
                _statusBar.Text = "Immediate backup"

                ' Sets FormLogin.sSQLServer for each used engine: blank for VistaDB, so it gets no
                ' prompt, and the description for either SQL Server version. Any other description
                ' leaves the value from the previous engine in place. Cancelling a login dialog
                ' ends the handler before any backup starts.
                For Each obj As IDbEngine In lstSQL
                    If obj.GetUsed Then
                        Dim sSQLDesc As String = obj.GetDescription
                        sSQLDesc = sSQLDesc.ToLower

                        Select Case sSQLDesc
                            Case "vistadb"
                                FormLogin.sSQLServer = ""
                            Case "sql2000"
                                FormLogin.sSQLServer = obj.GetDescription
                            Case "sql2005"
                                FormLogin.sSQLServer = obj.GetDescription
                        End Select

                        If FormLogin.sSQLServer <> "" Then 'Если подключение для обработки не задано - то запросы пароля не будет.
                            Using FrmLogin As New FormLogin
                                Dim rslt As DialogResult = FrmLogin.ShowDialog()
                                If rslt <> DialogResult.OK Then
                                    Exit Sub
                                End If
                            End Using
                        End If
                    End If
                Next

                ' This local rCode hides the field of the same name. It holds what browBackupClick
                ' returned, which is the field's value after the worker finished.
                Dim rCode As RetCode = browBackupClick()

                ' Zero databases count as success. Otherwise every entry must have IsBackuped set,
                ' so with 3 databases and 2 backed up the result is False. Any other return code
                ' leaves bBackupSuccess as it was.
                If rCode = RetCode.RET_SUCCESS Or rCode = RetCode.RET_NO_DB_FOUND Then
                    If ralvavandb.Count = 0 Then
                        m_Settings.bBackupSuccess = True
                    Else

                        Dim nBackup As Integer = 0
                        For Each obj As DBase In ralvavandb
                            If obj.IsBackuped Then
                                nBackup += 1
                            End If
                        Next

                        m_Settings.bBackupSuccess = CBool(IIf(nBackup = ralvavandb.Count, True, False))
                    End If
                End If

                'Set last backup date
                If m_Settings.bBackupSuccess Then
                    ' The date is stored only on success, and the "Backup succesfully completed"
                    ' log line written here is the text Refresh_Status looks for to show the
                    ' success icon.
                    m_Settings.dBackupDate = Now
                    m_Settings.SaveSettings()
                    RLogWrite(Utilities.LogEventType.Information, "Backup succesfully completed")
                End If

                ' When another instance is running, the report is left alone, because no new
                ' entries were written.
                If rCode <> RetCode.RET_ALREADY_RUNNING Then
                    Refresh_Status()
                End If

                Me.Select()
                Me.MozPane1.SelectItem(0)
            Case "View log"
                Me.MozPane1.SelectItem(2)
                _statusBar.Text = "View log"
                Me.browViewClick()
                Me.Select()
                Me.MozPane1.SelectItem(0)
            Case "Help"
                Me.MozPane1.SelectItem(3)
                _statusBar.Text = "Program help"
                Me.browHelpClick()
                Me.Select()
                Me.MozPane1.SelectItem(0)
            Case "About"
                Me.MozPane1.SelectItem(4)
                _statusBar.Text = "About program"
                Me.browAboutClick()
                Me.Select()
                Me.MozPane1.SelectItem(0)
        End Select

    End Sub

    ''' <summary>
    ''' Saves the settings and the backup root on every close; a failure only shows and logs a
    ''' message, and the close goes ahead.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        Try
            m_Settings.SaveSettings()
            SetBackupPath(sBackupRoot)
        Catch
            ErrorMessage("FormMain.OnClosing", "Can't save settings file: " & m_Settings.sSettingsName)
        End Try
    End Sub

    Public Sub browOptionsClick()
        ' Показ диалога с настройкам
        Dim frm As New FormOptions
        Dim res As DialogResult = frm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Opens the log file named by sLogName in Notepad as a separate process and does not wait for
    ''' it.
    ''' </summary>
    Public Sub browViewClick()
        ' Запуск внешнего блогнота для просмотра лога
        Dim prog As New Process
        prog.StartInfo.FileName = "Notepad.exe"
        prog.StartInfo.Arguments = FormMain.sLogName
        prog.Start()
    End Sub

    Public Sub browHelpClick()
        'Показ страницы WEB-справки по программе
        Dim sTarget As String = sHelpURL

        ' Starting a ProcessStartInfo with a URL hands it to the shell, which opens the default
        ' browser.
        Process.Start(New ProcessStartInfo(sTarget))

        Me.Select()
    End Sub

    Public Sub browAboutClick()
        ' Показ информации о программе
        Dim frm As New FormAbout
        Dim res As DialogResult = frm.ShowDialog()
    End Sub

    Private Sub MozPane1_ItemSelected(ByVal sender As Object, ByVal e As Pabo.MozBar.MozItemEventArgs) Handles MozPane1.ItemSelected
        ' Keeps the last selected item so that pressing Enter in MozPane1_KeyUp can act on it.
        mozItem = e.MozItem
    End Sub

    ''' <summary>
    ''' On Enter it runs the same actions as MozPane1_ItemClick for the remembered item, but it does
    ''' not move the selection back to item 0 afterwards.
    ''' </summary>
    Private Sub MozPane1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MozPane1.KeyUp
        If e.KeyCode = Keys.Enter Then
            Select Case mozItem.Text
                Case "Setup"
                    Me.MozPane1.SelectItem(0)
                    _statusBar.Text = "Program options"
                    'Show options dialog
                    Me.browOptionsClick()
                    Me.Select()
                Case "Backup"
                    Me.MozPane1.SelectItem(1)
                    _statusBar.Text = "Immediate backup"

                    For Each obj As IDbEngine In lstSQL
                        If obj.GetUsed Then
                            Dim sSQLDesc As String = obj.GetDescription
                            sSQLDesc = sSQLDesc.ToLower

                            Select Case sSQLDesc
                                Case "vistadb"
                                    FormLogin.sSQLServer = ""
                                Case "sql2000"
                                    FormLogin.sSQLServer = obj.GetDescription
                                Case "sql2005"
                                    FormLogin.sSQLServer = obj.GetDescription
                            End Select

                            ' A blank server skips the prompt; cancelling the prompt ends the
                            ' handler before any backup.
                            If FormLogin.sSQLServer <> "" Then
                                Using FrmLogin As New FormLogin
                                    Dim rslt As DialogResult = FrmLogin.ShowDialog()
                                    If rslt <> DialogResult.OK Then
                                        Exit Sub
                                    End If
                                End Using
                            End If
                        End If
                    Next

                    Dim rCode As RetCode = browBackupClick()

                    ' Same success rule as the click handler: no databases, or every database in
                    ' ralvavandb backed up.
                    If rCode = RetCode.RET_SUCCESS Or rCode = RetCode.RET_NO_DB_FOUND Then
                        If ralvavandb.Count = 0 Then
                            m_Settings.bBackupSuccess = True
                        Else

                            Dim nBackup As Integer = 0
                            For Each obj As DBase In ralvavandb
                                If obj.IsBackuped Then
                                    nBackup += 1
                                End If
                            Next

                            m_Settings.bBackupSuccess = CBool(IIf(nBackup = ralvavandb.Count, True, False))
                        End If
                    End If

                    'Set last backup date
                    If m_Settings.bBackupSuccess Then
                        m_Settings.dBackupDate = Now
                        m_Settings.SaveSettings()
                        RLogWrite(Utilities.LogEventType.Information, "Backup succesfully completed")
                    End If

                    If rCode <> RetCode.RET_ALREADY_RUNNING Then
                        Refresh_Status()
                    End If

                    Me.Select()
                Case "View log"
                    Me.MozPane1.SelectItem(2)
                    _statusBar.Text = "View log"
                    Me.browViewClick()
                    Me.Select()
                Case "Help"
                    Me.MozPane1.SelectItem(3)
                    _statusBar.Text = "Program help"
                    Me.browHelpClick()
                    Me.Select()
                Case "About"
                    Me.MozPane1.SelectItem(4)
                    _statusBar.Text = "About program"
                    Me.browAboutClick()
                    Me.Select()
            End Select
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Rereads the report file on demand.
        Refresh_Status()
    End Sub

#End Region

#Region " Backup "

    ''' <summary>
    ''' Ends other sessions that use db.Database on the server behind conn, so that the later detach
    ''' can succeed. It returns RET_WRONG_SPID when the session's own spid cannot be read, and
    ''' RET_WRONG_SP_WHO when sp_who or the first KILL fails. A session that cannot be ended is only
    ''' logged, and the function still returns RET_SUCCESS.
    ''' </summary>
    Public Function KillSessions(ByRef conn As SqlConnection, ByRef db As DBase) As RetCode
        Dim nLoop As Integer
        Dim rCode As RetCode = RetCode.RET_SUCCESS
        Dim totalSessions As New ArrayList
        Dim comspWho As SqlCommand = New SqlCommand("exec sp_who", conn)

        Try
            Dim nSpidMe As Integer = -1
            ' The connection's own spid is kept so it is never killed. Switching to master means
            ' this connection does not itself hold the target database.
            Dim comSpidMe As SqlCommand = New SqlCommand("select @@spid", conn)
            Dim comMaster As SqlCommand = New SqlCommand("use master", conn)
            Try
                ' Convert.ToInt16 limits the spid to the Int16 range, which matches the GetInt16
                ' read of sp_who column 0 below.
                nSpidMe = Convert.ToInt16(comSpidMe.ExecuteScalar())
                comMaster.ExecuteNonQuery()
            Catch eSpidMe As Exception
                RLogWrite(LogEventType.Error, "KillSessions: @@SPID: " & eSpidMe.Message)
                Return RetCode.RET_WRONG_SPID
            End Try

            Dim reader As SqlDataReader = comspWho.ExecuteReader() 'get all connected users to this DB
            While reader.Read()
                Dim session As New DBSession
                ' sp_who columns used here are 0 spid, 6 dbname and 7 cmd. Rows with a NULL
                ' database name are ignored.
                If Not reader.IsDBNull(6) Then
                    session.spid = reader.GetInt16(0)
                    session.dbname = reader.GetString(6)
                    session.cmd = reader.GetString(7)

                    ' Sessions running these commands are skipped and never killed.
                    Select Case session.cmd.Trim.ToUpper 'эту дурыню не спасти
                        Case "CHECKPOINT SLEEP"
                            Continue While
                        Case "LAZY WRITER"
                            Continue While
                        Case "LOCK MONITOR"
                            Continue While
                        Case "SIGNAL HANDLER"
                            Continue While
                        Case "KILLED/ROLLBACK"
                            Continue While
                    End Select

                    If (session.spid <> nSpidMe) Then 'can't kill itself
                        ' The database name is compared with spaces trimmed and without regard to
                        ' case.
                        If session.dbname.Trim.ToLower = db.Database.Trim.ToLower Then
                            totalSessions.Add(session)
                        End If
                    End If
                End If
            End While
            reader.Close()
            comspWho.Dispose()
        Catch eWho As Exception
            RLogWrite(LogEventType.Error, "KillSessions: sp_who: " & eWho.Message)
            Return RetCode.RET_WRONG_SP_WHO
        End Try

        If totalSessions.Count > 0 Then
            'kill them

            For Each session As DBSession In totalSessions
                Dim strKill As String = "KILL " & session.spid.ToString
                Dim commKill As SqlCommand
                Dim strKillStatus As String = "KILL " & session.spid.ToString & " WITH STATUSONLY"

                commKill = New SqlCommand(strKill, conn)

                Dim bOk As Boolean = False
                Try
                    commKill.ExecuteNonQuery()

                    Dim nStatus As Integer = 0
                    nLoop = 0
                    ' After the first KILL, the same statement is sent again every 500 ms. The
                    ' first exception is taken to mean the session is gone and marks success.
                    ' After 100 tries, about 50 seconds, the loop gives up and the session is
                    ' logged as not killed.
                    While True
                        Dim comKillStatus As SqlCommand = New SqlCommand(strKill, conn)
                        Try
                            commKill.ExecuteNonQuery()
                            Thread.Sleep(500)
                            nLoop += 1
                            If nLoop = 100 Then
                                Exit While
                            End If
                        Catch ekillst As Exception
                            bOk = True
                            Exit While
                        End Try
                    End While
                Catch ex As Exception
                    RLogWrite(LogEventType.Error, "KillSessions: " & ex.Message)
                    Return RetCode.RET_WRONG_SP_WHO
                End Try

                If Not bOk Then
                    RLogWrite(LogEventType.Error, "KillSessions: Can't kill session " & session.spid.ToString & " for database " & db.Database)
                Else
                    RLogWrite(LogEventType.Warning, "KillSessions: Session " & session.spid.ToString & " for database " & db.Database & " was killed")
                End If
            Next
        End If

        Return rCode
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread queued by browBackupClick; status is the FormProgress passed
    ''' there. Each database in ralvavandb is copied into its own dated folder. SQL Server databases
    ''' are detached first and attached again afterwards. The outcome goes into the rCode field and
    ''' the per-file and per-database IsBackuped flags. A connection or session-kill failure stops
    ''' the whole run, while a detach, folder or copy failure only skips that database.
    ''' </summary>
    Public Sub DoBackup(ByVal status As Object) 'status - class wrapper for progress form

        Dim pwStatus As IProgressCallback = CType(status, IProgressCallback)
        ' A single connection is reused for every SQL Server database. It is closed at the end of
        ' each pass because ConnectionString cannot be changed on an open SqlConnection.
        Dim conn As New SqlConnection

        Try
            ' The bar range is one step per database, which matches iWork counting from 0.
            pwStatus.Begin(0, ralvavandb.Count - 1)
            pwStatus.SetText("Initialize...")

            'Запоминаем текущую дату
            Dim dtmNow As DateTime = Now

            Dim db As DBase = Nothing
            Dim nCount As Integer = 0
            Dim iWork As Integer = 0

            For Each db In ralvavandb

                ' Detach database
                Dim sdbFolder As String = m_Settings.sBackupFolder 'Default backup folder

                If Not db.IsVistaDb Then
                    ' Chooses the SQL Server 2005 or the SQL Server 2000 connection string from
                    ' the database's own flag, which EnumMSSQLDatabases set.
                    conn.ConnectionString = CStr(IIf(db.IsSQL2005, m_Settings.sSQL2005Server, m_Settings.sSQLServer))

                    Try
                        conn.Open()
                    Catch e As Exception
                        RLogWrite(LogEventType.Error, "Backup: Connect: " & e.Message)
                        rCode = RetCode.RET_CANT_CONNECT
                        ' Returning here skips the remaining databases. The Finally still closes
                        ' the connection and ends the dialog.
                        Return
                    End Try

                    Dim rKill As RetCode = KillSessions(conn, db)
                    If rKill <> RetCode.RET_SUCCESS Then
                        rCode = rKill
                        Return
                    End If

                    Dim commDetach As SqlCommand = New SqlCommand(db.DetachScript, conn)
                    Try
                        commDetach.ExecuteNonQuery()
                        RLogWrite(LogEventType.Information, "Backup: Database " & db.Database & " detached")
                        ' IsDetached is what tells the SkipCode block to attach the database
                        ' again. A failed detach leaves it False, so no attach is tried.
                        db.IsDetached = True
                    Catch eDetach As Exception
                        RLogWrite(LogEventType.Error, "Backup: Detach: Couldn't detach database " & db.Database)
                        RLogWrite(LogEventType.Error, "Backup: Detach: " & eDetach.Message)
                        GoTo SkipCode
                    End Try
                End If

                'Copy files to backup folder
                sdbFolder = CStr(IIf(db.IsVistaDb, m_Settings.sBackupVistaFolder, sdbFolder)) 'VistaDB backup folder
                ' The folder is chosen in order: the default, then the VistaDB folder, then the
                ' SQL Server 2005 folder.
                sdbFolder = CStr(IIf(db.IsSQL2005, m_Settings.sBackup2005Folder, sdbFolder)) 'SQLEXPR2005 backup folder

                ' The configured folder is joined directly to the name, so it needs a trailing
                ' separator for the new folder to land inside it. The year is four digits and the
                ' month and day are two, so month 7 becomes 07 in pcsecN_YYYY_MM_DD.
                Dim sDbDir As String = sdbFolder & db.Database & "_" & dtmNow.Year.ToString("d4") & "_" & dtmNow.Month.ToString("d2") & "_" & dtmNow.Day.ToString("d2")

                If Not Directory.Exists(sDbDir) Then
                    Try
                        Directory.CreateDirectory(sDbDir)
                    Catch e As Exception
                        RLogWrite(LogEventType.Error, "Backup: DBFolder: " & e.Message)
                        ' The error is recorded in rCode, but the loop goes on with the next
                        ' database.
                        rCode = RetCode.RET_CANT_CREATE_DIR
                        ' The copy is skipped and SkipCode attaches the database again.
                        GoTo SkipCode
                    End Try
                End If

                If Not sDbDir.EndsWith("\") Then
                    sDbDir = sDbDir & "\"
                End If

                For Each fileItem As DBFile In db.Files

                    'copy file here
                    Dim sfile As String = sDbDir & Path.GetFileName(fileItem.FileName)

                    ' The copy target is the dated folder plus the source file's name, so files
                    ' from different source folders with the same name would overwrite each other.
                    RLogWrite(LogEventType.Information, "  Backup: Backup folder " & sDbDir)

                    Try
                        ' iWork, the index of the database, is passed so that the bar stays on
                        ' this database while its files copy.
                        bCancel = FileCopy(fileItem.FileName, sfile, iWork) 'dest - backup root
                        If bCancel Then
                            RLogWrite(LogEventType.Information, "User cancel backup")
                            ' On abort, this database is left unmarked and attached again. Later
                            ' databases still pass through the loop, and FileCopy returns True for
                            ' each of them while the dialog reports aborting.
                            GoTo SkipCode
                        End If
                        RLogWrite(LogEventType.Information, "  Backup: File " & Path.GetFileName(sfile) & " successfully copied")
                        fileItem.IsBackuped = True
                    Catch eCopy As Exception
                        RLogWrite(LogEventType.Error, "  Backup: Copy: " & eCopy.Message)
                        GoTo SkipCode
                    End Try
                Next

SkipFile:

                ' Reached only when every file of the database was copied. The click handlers
                ' count this flag to decide overall success.
                db.IsBackuped = True
                RLogWrite(LogEventType.Information, "Backup: Database " & db.Database & " successfully backed up")

SkipCode:
                '#################################################################-SQL
                If Not db.IsVistaDb Then
                    If db.IsDetached Then
                        Dim commAttach As SqlCommand = New SqlCommand(db.AttachScript, conn)
                        ' An attach failure is caught by the outer handler, which ends the whole
                        ' run with RET_GLOBAL_EXCEPTION.
                        commAttach.ExecuteNonQuery()
                        RLogWrite(LogEventType.Information, "Backup: Database " & db.Database & " attached")
                    End If

                    If conn.State <> ConnectionState.Closed Then
                        conn.Close()
                    End If
                End If
                '#################################################################

                iWork += 1

            Next

        Catch ex As Exception
            RLogWrite(LogEventType.Error, "Backup: DoBackup: " & ex.Message)
            rCode = RetCode.RET_GLOBAL_EXCEPTION
            Return
        Finally
            If conn IsNot Nothing Then
                conn.Close() : conn = Nothing
            End If

            ' bWorkDone must be True before EndOfWork closes the dialog; otherwise
            ' progressDialog_FormClosing would cancel that close.
            bWorkDone = True
            pwStatus.EndOfWork()
        End Try

    End Sub

    ''' <summary>
    ''' Adds to ralvavandb each database on the chosen SQL Server that has at least one file whose
    ''' name starts with "pcsec". Only the matching files are recorded. sSQLDesc "sql2000" selects
    ''' the SQL Server 2000 connection string, and any other value selects the 2005 one. The
    ''' function returns RET_CANT_CONNECT if the server cannot be opened and RET_GLOBAL_EXCEPTION on
    ''' any later error; databases added before the error stay in the list.
    ''' </summary>
    Public Function EnumMSSQLDatabases(ByVal sSQLDesc As String, ByRef m_Settings As BackupSettings) As RetCode
        Dim nPos As Integer = -1
        Dim lstServerDb As ArrayList = New ArrayList
        Dim sPrefix As String = "pcsec"
        Dim nLen As Integer = sPrefix.Length
        Dim sConnection As String = CStr(IIf(sSQLDesc = "sql2000", m_Settings.sSQLServer, m_Settings.sSQL2005Server))

        Dim connMaster As SqlConnection = New SqlConnection
        connMaster.ConnectionString = sConnection
        Try
            connMaster.Open()
        Catch e As Exception
            RLogWrite(LogEventType.Error, "Backup: Connect: " & e.Message)
            Return RetCode.RET_CANT_CONNECT
        End Try

        Try
            'получение списка всех баз на сервере
            Dim comm As SqlCommand = New SqlCommand("exec sp_databases", connMaster)
            Dim reader As SqlDataReader = comm.ExecuteReader

            ' Column 0 of sp_databases is the database name; the names are collected first so that
            ' the reader is closed before the per-database commands run on the same connection.
            While reader.Read()
                Dim dbInfo As New DBase
                dbInfo.Database = reader.GetString(0)
                lstServerDb.Add(dbInfo)
            End While
            reader.Close()
            comm.Dispose()

            'получение списка файлов для каждой db из списка lstServerDb
            For Each dbInfo As DBase In lstServerDb

                ' Closing brackets inside the name are doubled so that the name stays a single
                ' quoted identifier, since sp_helpfile reports on the current database.
                Dim commUse As SqlCommand = New SqlCommand("use [" & dbInfo.Database.Replace("]", "]]") & "]", connMaster)
                commUse.ExecuteNonQuery()

                ' Columns read from sp_helpfile are 2 filename, 4 size and 7 usage, so sUsage
                ' holds "data only" or "log only".
                Dim commFile As SqlCommand = New SqlCommand("exec sp_helpfile", connMaster)
                Dim bAdd As Boolean = False
                Dim db As DBase = Nothing
                Dim reader2 As SqlDataReader = commFile.ExecuteReader
                While reader2.Read
                    Dim sFileName As String = reader2.GetString(2)
                    Dim sSize As String = reader2.GetString(4)
                    Dim sUsage As String = reader2.GetString(7)

                    sFileName = sFileName.Trim
                    sUsage = sUsage.Trim

                    Dim sName As String = System.IO.Path.GetFileName(sFileName)
                    ' The name must be longer than the prefix. For example, "PCSEC12.mdf" from
                    ' "C:\Data\PCSEC12.mdf" matches after lowercasing, while a name of exactly
                    ' "pcsec" does not.
                    If sName.Length > nLen Then
                        Dim sNamePrefix As String = sName.Substring(0, nLen)

                        sNamePrefix = sNamePrefix.ToLower

                        If sNamePrefix = sPrefix Then
                            If Not bAdd Then
                                ' The DBase is created on the first matching file only, so each
                                ' database is added at most once.
                                db = New DBase
                                db.Database = dbInfo.Database
                                bAdd = True
                            End If

                            Dim fileEntry As New DBFile

                            ' Any usage other than "data only" marks the file as a log file.
                            fileEntry.Logfile = CBool(IIf(sUsage = "data only", False, True))
                            fileEntry.FileName = sFileName
                            ' Val reads only the leading number, so a size of "10240 KB" gives
                            ' 10240.
                            fileEntry.FileSize = CLng(Val(sSize))

                            db.Add(fileEntry)
                        End If
                    End If
                End While
                reader2.Close()

                If bAdd Then
                    ' Entries from SQL 2000 and SQL 2005 both land in ralvavandb and are told apart
                    ' by IsSQL2005.
                    db.IsSQL2005 = CBool(IIf(sSQLDesc = "sql2000", False, True))
                    ralvavandb.Add(db)
                End If
            Next

            Return RetCode.RET_SUCCESS

        Catch e As Exception
            RLogWrite(Utilities.LogEventType.Error, "Backup: Global: " & e.Message)
            Return RetCode.RET_GLOBAL_EXCEPTION
        Finally
            connMaster.Close()
            connMaster = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds the VistaDB file sFile, then one entry for each row of UserTable whose
    ''' pcsec&lt;UserId&gt;.vdb3 file opens. It returns RET_CANT_CONNECT if the main connection
    ''' fails, and in that case nothing is added. It returns RET_NO_DB_FOUND if the user query
    ''' fails, although the main file has already been added.
    ''' </summary>
    Public Function EnumVistaDatabases(ByVal sFile As String, ByRef m_Settings As BackupSettings) As RetCode
        Dim VistaConnect As New VistaDB.Provider.VistaDBConnection
        Dim sConnection As String = m_Settings.sVistaServer
        Dim nPos As Integer = -1
        Dim sPrefix As String = "pcsec"
        Dim nLen As Integer = sPrefix.Length

        VistaConnect.ConnectionString = sConnection

        'Поиск файла vdb3 с именем pcsec.vdb3
        Try
            VistaConnect.Open()

            'File -> ralvavandb
            Dim db As DBase = New DBase
            ' The database name is the file name without its extension, and it also names the
            ' dated backup folder in DoBackup.
            db.Database = Path.GetFileNameWithoutExtension(sFile)
            db.IsVistaDb = True
            Dim vdbFile As New DBFile
            vdbFile.Logfile = False
            vdbFile.FileName = sFile
            vdbFile.Database = VistaConnect.ConnectionString
            ' FileLen throws on a missing file, and that exception is reported as a connect
            ' failure.
            vdbFile.FileSize = FileLen(sFile)
            db.DbSize = vdbFile.FileSize
            db.Files.Add(vdbFile)
            ralvavandb.Add(db)


        Catch e As Exception
            RLogWrite(LogEventType.Error, "EnumVistaDatabases: Connect: " & e.Message)
            Return RetCode.RET_CANT_CONNECT
        End Try

        'Get list of users from VistaDb
        Dim lstUsers As New ArrayList
        Dim nCount As Integer = 0
        Dim sSql As String = "SELECT UserID, Email, FirstName, LastName FROM UserTable order by UserID"

        Try
            Using rsUser As New VistaDB.Provider.VistaDBCommand(sSql, VistaConnect)
                Dim Reader As VistaDB.Provider.VistaDBDataReader = rsUser.ExecuteReader

                While Reader.Read
                    Dim u As New DbUser
                    u.UserId = Reader.GetInt64(0)
                    If Not Reader.IsDBNull(1) Then
                        u.Email = Reader.GetString(1)
                    End If
                    If Not Reader.IsDBNull(2) Then
                        u.FirstName = Reader.GetString(2)
                    End If
                    If Not Reader.IsDBNull(3) Then
                        u.LastName = Reader.GetString(3)
                    End If

                    lstUsers.Add(u)
                    nCount += 1

                End While

                Reader.Close()

            End Using

        Catch e As Exception
            RLogWrite(LogEventType.Error, "EnumVistaDatabases: " & e.Message)
            Return RetCode.RET_NO_DB_FOUND
        Finally
            VistaConnect.Close()
        End Try

        'Поиск файлов vdb3 с именем pcsecXX.vdb3 (XX - код user's бухгалтерии)
        For Each u As DbUser In lstUsers
            ' The per-user file is found by replacing the main file's name in the connection
            ' string. For example, with sFile "C:\Data\pcsec.vdb3" and UserId 7 the path becomes
            ' "C:\Data\pcsec7.vdb3".
            VistaConnect.ConnectionString = m_Settings.sVistaServer.Replace(Path.GetFileName(sFile), sPrefix & u.UserId.ToString & ".vdb3")
            Try
                ' Open and Close only test that the user's file can be reached. A failure is
                ' logged and that user is skipped, while the loop goes on.
                VistaConnect.Open()

                VistaConnect.Close()

                Dim db As DBase = New DBase
                db.Database = sPrefix & u.UserId.ToString
                db.IsVistaDb = True
                Dim vdbFile As New DBFile
                vdbFile.Logfile = False
                vdbFile.Database = VistaConnect.ConnectionString
                Dim sUserFile As String = sFile.Replace(Path.GetFileName(sFile), sPrefix & u.UserId.ToString & ".vdb3")
                vdbFile.FileName = sUserFile
                vdbFile.FileSize = FileLen(sUserFile)
                db.DbSize = vdbFile.FileSize
                db.Files.Add(vdbFile)
                ralvavandb.Add(db)

            Catch e As Exception
                RLogWrite(LogEventType.Error, "EnumVistaDatabases: Connect: " & e.Message)
            End Try
        Next

        Return RetCode.RET_SUCCESS

    End Function

    ''' <summary>
    ''' Starts an immediate backup and returns when it has finished. It refuses to run when
    ''' BackupInstance finds another instance. It then rebuilds ralvavandb from every used engine,
    ''' returns RET_NO_DB_FOUND when nothing matched, and otherwise runs DoBackup behind the modal
    ''' progress dialog. The return value is the rCode field as DoBackup left it.
    ''' </summary>
    Public Function browBackupClick() As RetCode

        If Not BackupInstance() Is Nothing Then
            ErrorMessage("Immediate backup", "Ralvavan backup already running!")
            Return RetCode.RET_ALREADY_RUNNING
        End If

        ralvavandb.Clear()

        'Пути могли измениться в настройках (чтение настроек обязательно должно выполняться при следующем запуске резервной копии).
        RptPath(FormMain.sReportName)
        RLogWrite(LogEventType.Information, "Ralvavan backup 2.5 started" & vbCrLf)
        ' Settings are reread before every backup so that the paths and connection strings reflect
        ' any edits made in the options dialog.
        m_Settings.ReadSettings(True, True)

        'Найдем все базы для обработки
        Dim nEnumCode As Integer = 0

        ralvavandb.Clear()

        Dim sSQLDesc As String

        For Each obj As IDbEngine In lstSQL
            If obj.GetUsed Then
                sSQLDesc = obj.GetDescription.ToLower

                Select Case sSQLDesc
                    Case "vistadb"
                        ' The engine's connection is stored back into itself before its database
                        ' file is enumerated.
                        obj.SetConnection(obj.GetConnection)
                        nEnumCode = EnumVistaDatabases(obj.GetDbFile, m_Settings)
                    Case "sql2000"
                        nEnumCode = EnumMSSQLDatabases(sSQLDesc, m_Settings)
                    Case "sql2005"
                        nEnumCode = EnumMSSQLDatabases(sSQLDesc, m_Settings)
                    Case Else

                End Select
            End If
        Next

        ' An empty list after every engine has been enumerated is shown as an error and written to
        ' the report, and the caller still treats it as success.
        If ralvavandb.Count = 0 Then
            ErrorMessage("Backup", "Not found any ralvavan database (pcsec*)!")
            ReportWrite(LogEventType.Information, "Backup: Not found any ralvavan database (pcsec*)!")
            Return RetCode.RET_NO_DB_FOUND
        End If

        'Creating the progress bar dialog
        Try
            ''Show progress bar
            progressDialog = New FormProgress
            progressDialog.Text = "Ralvavan backup"
            ' The handler keeps the dialog open while the worker runs.
            AddHandler progressDialog.FormClosing, AddressOf progressDialog_FormClosing

            rCode = RetCode.RET_SUCCESS

            'Starting the task
            bWorkDone = False
            ' The backup runs off the UI thread. ShowDialog below blocks here until DoBackup's
            ' EndOfWork closes the dialog, and only then is rCode read.
            ThreadPool.QueueUserWorkItem(AddressOf Me.DoBackup, progressDialog)

            'Showing the dialog
            progressDialog.ShowDialog()
        Catch ex As Exception
            RLogWrite(LogEventType.Error, "Backup: Global: " & ex.Message)
            Return RetCode.RET_GLOBAL_EXCEPTION
        Finally
            Me.Cursor = Cursors.Default

            If progressDialog IsNot Nothing Then 'Dispose of the progress bar
                progressDialog.Dispose() : progressDialog = Nothing
            End If

            RLogWrite(LogEventType.Information, "Backup stopped")
        End Try

        Return rCode

    End Function

    ''' <summary>
    ''' A cancel while DoBackup runs sets the abort (FormProgress.OnClosing) but keeps the dialog, which
    ''' the worker still reports to (Mono destroys a closed dialog's handle); its EndOfWork closes it.
    ''' </summary>
    Private Sub progressDialog_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs)
        ' The dialog may close only after DoBackup has set bWorkDone. An earlier close, such as
        ' the user's Cancel, is refused and requiresClose is set on the dialog instead.
        If Not bWorkDone Then
            e.Cancel = True
            progressDialog.requiresClose = True
        End If
    End Sub

#End Region

#Region " Refresh report "

    ''' <summary>
    ''' Overall state of the report file: Indeterminate when no completion line is found, or the
    ''' file cannot be read.
    ''' </summary>
    Enum ReportCode As Integer
        Indeterminate
        Successfull
        WithErrors
    End Enum

    ''' <summary>
    ''' Fills ListView1 from the report file, one row for each line of the form "[time] [flag]
    ''' text", and shows exactly one of the three status pictures. A missing or unreadable file
    ''' gives a single warning row and the Indeterminate picture.
    ''' </summary>
    Public Sub Refresh_Status()
        Dim sRptFile As String = FormMain.sReportName
        Dim rCode As ReportCode = ReportCode.Indeterminate
        Dim sr1 As StreamReader = Nothing

        ListView1.Items.Clear()

        Me.Cursor = Cursors.WaitCursor

        Try
            Dim sLine As String
            sr1 = New StreamReader(sRptFile)

            Do
                sLine = sr1.ReadLine()
                ' Splitting on "] " means that "[12:00] [e] Copy failed" gives "[12:00", "[e" and
                ' "Copy failed". The time loses its "[", and the flag keeps only what follows the
                ' first character, here "e". Lines with fewer than three parts are skipped.
                Dim strs As String() = Split(sLine, "] ")

                If strs.Length > 2 Then
                    Dim strTime As String = strs(0)
                    strTime = strTime.Replace("[", "")

                    Dim strFlag As String = strs(1)
                    If strFlag.Length > 1 Then
                        strFlag = strFlag.Substring(1)
                    End If

                    If strFlag.Length = 1 Then 'find in log backup success
                        Dim pdesc As New ListViewItem(strs(2).Trim)
                        ' The flags i, ! and e/x select images 0, 1 and 2. An "e" or "x" line
                        ' anywhere in the file marks it WithErrors.
                        Select Case strFlag
                            Case "i"
                                pdesc.ImageIndex = 0
                            Case "!"
                                pdesc.ImageIndex = 1
                            Case "e"
                                pdesc.ImageIndex = 2
                                rCode = ReportCode.WithErrors
                            Case "x"
                                pdesc.ImageIndex = 2
                                rCode = ReportCode.WithErrors
                        End Select

                        pdesc.SubItems.Add(strTime)
                        ListView1.Items.Add(pdesc)

                        ' The completion line turns the state to Successfull only when no error
                        ' line came before it. An error line after it still changes the state to
                        ' WithErrors.
                        If strs(2).Trim = "Backup succesfully completed" Then
                            If rCode <> ReportCode.WithErrors Then
                                rCode = ReportCode.Successfull
                            End If
                        End If

                    End If
                End If
            Loop While sLine IsNot Nothing

            sr1.Close()

        Catch ex As Exception
            'create warning information
            Dim item As New ListViewItem("Not found info about last backup")
            item.ImageIndex = 1
            item.SubItems.Add(Now.ToString)
            ListView1.Items.Add(item)
            LogWrite(LogEventType.Warning, "Refresh_Status: Not found info about last backup")
        Finally
            If sr1 IsNot Nothing Then
                sr1.Close() : sr1 = Nothing
            End If

            PictureBox1.Visible = False
            PictureBox2.Visible = False
            PictureBox3.Visible = False
            ' All three pictures are hidden first, so exactly one is visible for the final state.
            Select Case rCode
                Case ReportCode.Indeterminate
                    PictureBox3.Visible = True
                Case ReportCode.Successfull
                    PictureBox1.Visible = True
                Case ReportCode.WithErrors
                    PictureBox2.Visible = True
            End Select

            Me.Cursor = Cursors.Default
        End Try
    End Sub

#End Region

#Region " Enumerations "

    ''' <summary>
    ''' Result codes from the backup functions. The UI handlers treat RET_SUCCESS and
    ''' RET_NO_DB_FOUND as completion, and skip refreshing the report for RET_ALREADY_RUNNING.
    ''' </summary>
    Enum RetCode As Integer
        RET_SUCCESS = 0 'All is ok
        RET_ALREADY_RUNNING 'Backup (PSBSrv,PSBackup exe - doesn't matter) already working
        RET_WRONG_DB_STRING 'Wrong database connect string
        RET_NO_DB_FOUND 'No databases to backup was found
        RET_CANT_CREATE_DIR 'Can't create backup directory
        RET_CANT_COPY_DB 'Can't copy database to backup directory
        RET_CANT_CONNECT 'Connection error
        RET_GLOBAL_EXCEPTION 'Any other trouble...
        RET_WRONG_SPID 'error with SPID
        RET_WRONG_SP_WHO 'error in SP_WHO
        RET_CANT_KILL_SESSION 'can not kill the session
    End Enum

#End Region

End Class
