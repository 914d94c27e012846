' Backs up database files for each configured database engine. SQL Server databases whose files
' start with a fixed prefix are detached, their files are copied into a dated folder, and then
' they are attached again. VistaDB files are copied directly. Main gets the engine list either
' from stored server strings or, in install mode, from a web service, and DoScanSQL turns that
' list into engine objects. For each engine, Main clears the shared ralvavandb list, calls Backup
' or BackupVista to fill and process it, then counts the entries marked as backed up to set the
' overall success flag. Messages go through LogWrite2, which writes to both the log file and the
' console.
Imports System.Threading
Imports PSBackup.Utilities.Runtime
Imports System.IO
Module ModuleMain

#Region "Variables"
    ''' <summary>
    ''' Main loads and saves this object; Backup and BackupVista receive it as a parameter instead
    ''' of reading this field.
    ''' </summary>
    Dim settings As BackupSettings = Nothing
    ''' <summary>
    ''' Shared working list of DBase entries. Main clears it before each engine, Backup or
    ''' BackupVista add what they find, and Main then counts entries with IsBackuped set, which is
    ''' how results reach Main without a return value.
    ''' </summary>
    Public ralvavandb As New ArrayList
    ''' <summary>
    ''' Engine descriptions (engine name, prefix, connection) gathered in Main from settings or the
    ''' web service; DoScanSQL reads them by index.
    ''' </summary>
    Public lstWebSQL As IList(Of SQLProperty) = Nothing
    ''' <summary>
    ''' Engine objects built by DoScanSQL from lstWebSQL; Main must create the list before DoScanSQL
    ''' adds to it.
    ''' </summary>
    Public lstSQL As IList(Of IDbEngine) = Nothing
#End Region

#Region "Reports"
    ''' <summary>
    ''' Writes one console line shaped as [time] [mark] text, where the mark is Utilities.GetMark
    ''' for the event type.
    ''' </summary>
    Public Sub ReportWrite(ByVal eventtype As Utilities.LogEventType, ByVal ln As String)
        Dim szReportText As String
        szReportText = String.Format("[{0}] [{1}] {2}", DateTime.Now, Utilities.GetMark(eventtype), ln)
        Console.Out.WriteLine(szReportText)
    End Sub

    ''' <summary>
    ''' Sends each message to the log through Utilities and then echoes it to the console, so both
    ''' carry the same entries.
    ''' </summary>
    Public Sub LogWrite2(ByVal eventtype As Utilities.LogEventType, ByVal ln As String)
        Utilities.LogWrite(eventtype, ln)
        ReportWrite(eventtype, ln)
    End Sub

    ''' <summary>
    ''' Handler for engine ErrorEvent, wired in DoScanSQL; joins source and message, e.g. "Main:
    ''' text".
    ''' </summary>
    Public Sub ErrorMessage(ByVal sSource As String, ByVal sMsg As String)
        Call LogWrite2(Utilities.LogEventType.Error, sSource & ": " & sMsg)
    End Sub
#End Region

    ''' <summary>
    ''' Result codes count up from 0, so RET_ALREADY_RUNNING is 1 and RET_WRONG_SP_WHO is 9. Main
    ''' treats RET_SUCCESS and RET_NO_DB_FOUND as non-failures.
    ''' </summary>
    Public Enum RetCode
        RET_SUCCESS = 0
        RET_ALREADY_RUNNING
        RET_WRONG_DB_STRING
        RET_NO_DB_FOUND
        RET_CANT_CREATE_DIR
        RET_CANT_COPY_DB
        RET_CANT_CONNECT
        RET_GLOBAL_EXCEPTION
        RET_WRONG_SPID
        RET_WRONG_SP_WHO
    End Enum

#Region "Backup"
    ''' <summary>
    ''' Finds sessions using db's database, other than this connection's own, and issues KILL for
    ''' each so the database can be detached. Works on the caller's open connection and switches it
    ''' to master first, leaving it there. A failing query returns RET_WRONG_SPID or
    ''' RET_WRONG_SP_WHO, which makes Backup stop before its remaining databases.
    ''' </summary>
    Public Function KillSessions(ByRef conn As SqlClient.SqlConnection, ByRef db As DBase) As RetCode
        Dim retVal As RetCode = RetCode.RET_SUCCESS
        Dim sess As DBSession
        Dim killList As New ArrayList
        Dim KillTry As Integer = 0

        Dim cmdWho = New SqlClient.SqlCommand("exec sp_who", conn)
        Dim spid As Integer = -1

        Try
            Dim cspid = New SqlClient.SqlCommand("select @@spid", conn)
            Dim cUse = New SqlClient.SqlCommand("use master", conn)
            Try
                ' Own session id, read so this connection is never placed in the kill list.
                spid = Convert.ToInt16(cspid.ExecuteScalar)
                cUse.ExecuteNonQuery()
            Catch ex As Exception
                Call LogWrite2(Utilities.LogEventType.Error, "KillSessions: @@SPID: " & ex.Message)
                Return RetCode.RET_WRONG_SPID
            End Try

            ' sp_who columns are read by position: 0 is the session id, 6 the database name, 7 the
            ' command. Rows with no database name are skipped, as are the system task commands
            ' listed below.
            Dim dr = cmdWho.ExecuteReader
            Do While dr.Read
                sess = New DBSession
                If Not dr.IsDBNull(6) Then
                    sess.spid = dr.GetInt16(0)
                    sess.dbname = dr.GetString(6)
                    sess.cmd = dr.GetString(7)
                    Select Case sess.cmd.Trim.ToUpper
                        Case "CHECKPOINT SLEEP"
                            Continue Do
                        Case "LAZY WRITER"
                            Continue Do
                        Case "LOCK MONITOR"
                            Continue Do
                        Case "SIGNAL HANDLER"
                            Continue Do
                        Case "KILLED/ROLLBACK"
                            Continue Do
                    End Select

                    If sess.spid <> spid Then
                        ' Names compare trimmed and case-insensitive, so a session in PCSEC12
                        ' matches database pcsec12.
                        If sess.dbname.Trim.ToLower = db.Database.Trim.ToLower Then
                            killList.Add(sess)
                        End If
                    End If
                End If
            Loop
            dr.Close()
            cmdWho.Dispose()
        Catch ex As Exception
            Call LogWrite2(Utilities.LogEventType.Error, "KillSessions: sp_who: " & ex.Message)
            Return RetCode.RET_WRONG_SP_WHO
        End Try

        ' If the first KILL for any session throws, the method returns RET_WRONG_SP_WHO and the
        ' later sessions in the list are not handled.
        If killList.Count > 0 Then
            For Each sess In killList
                Dim cmdStr As String = "KILL " & sess.spid.ToString
                Dim statusStr As String = "KILL " & sess.spid.ToString & " WITH STATUSONLY"
                Dim killCmd1 = New SqlClient.SqlCommand(cmdStr, conn)
                Dim bFailToKill As Boolean = False
                Try
                    killCmd1.ExecuteNonQuery()
                    Dim ctFakeSessions = 0

                    ' Issues KILL again every 500 ms until the command throws, which ends the
                    ' wait, or 100 tries; KillTry counts from 0 for each session.
                    KillTry = 0
                    Do
                        Dim killCmd2 = New SqlClient.SqlCommand(cmdStr, conn)
                        Try
                            killCmd1.ExecuteNonQuery()
                            Thread.Sleep(500)
                            ' At most 100 passes of 500 ms each, which is about 50 seconds of
                            ' waiting per session.
                            KillTry = KillTry + 1
                            If KillTry = 100 Then Exit Do
                        Catch ex As Exception
                            bFailToKill = True
                            Exit Do
                        End Try
                    Loop

                Catch ex As Exception
                    Call LogWrite2(Utilities.LogEventType.Error, "KillSessions: " & ex.Message)
                    Return RetCode.RET_WRONG_SP_WHO
                End Try

                If bFailToKill = False Then
                    Call LogWrite2(Utilities.LogEventType.Error, "KillSessions: Can't kill session " & sess.spid.ToString & " for database " & db.Database)
                Else
                    Call LogWrite2(Utilities.LogEventType.Warning, "KillSessions: Session " & sess.spid.ToString & " for database " & db.Database & " was killed")
                End If

            Next
        End If


        Return retVal
    End Function

    ''' <summary>
    ''' Backs up one SQL Server engine. "sql2000" selects sSQLServer and sBackupFolder; any other
    ''' value selects the 2005 settings. Lists all databases, keeps those with a file starting with
    ''' the prefix, then detaches each one, copies its files and attaches it again. A detach, folder
    ''' or copy problem is logged and the loop moves on; any other exception gives
    ''' RET_GLOBAL_EXCEPTION. Once open, the connection is closed by Finally on every exit.
    ''' </summary>
    Public Function Backup(ByVal sSQLDesc As String, ByRef m_Settings As BackupSettings) As RetCode
        Dim conn = New SqlClient.SqlConnection
        Dim dbList As New ArrayList
        Dim connStr As String = IIf(sSQLDesc = "sql2000", m_Settings.sSQLServer, m_Settings.sSQL2005Server)
        Dim lastdb As Integer = -1
        Dim db As DBase
        Dim backDir As String
        Dim startdate As Date
        ' Only database files whose names start with this text, in any letter case, are backed up.
        Dim prefix As String = "pcsec"
        Dim lng As Integer = prefix.Length

        conn.ConnectionString = connStr

        Try
            conn.Open()
        Catch ex As Exception
            Call LogWrite2(Utilities.LogEventType.Error, "Backup: Connect: " & ex.Message)
            Return RetCode.RET_CANT_CONNECT
        End Try
        Try
            ' All names are collected and the reader closed first, because the later use and
            ' sp_helpfile commands need the same connection free of an open reader.
            Dim cmd = New SqlClient.SqlCommand("exec sp_databases", conn)
            Dim dr = cmd.ExecuteReader
            Do While dr.Read
                db = New DBase
                db.Database = dr.GetString(0)
                dbList.Add(db)
            Loop
            dr.Close()
            cmd.Dispose()
            For Each db In dbList
                ' Closing brackets are doubled, so a name like a]b becomes [a]]b] and still quotes
                ' as one identifier.
                Dim cmdUse = New SqlClient.SqlCommand("use [" & db.Database.Replace("]", "]]") & "]", conn)
                cmdUse.ExecuteNonQuery()
                Dim cmd1 = New SqlClient.SqlCommand("exec sp_helpfile", conn)
                Dim bfound As Boolean = False
                Dim db1 As DBase = Nothing
                Dim dr1 = cmd1.ExecuteReader
                Do While dr1.Read
                    Dim sfilepath, ssize, susage As String
                    ' sp_helpfile columns are read by position: 2 is the physical path, 4 the size
                    ' text, 7 the usage.
                    sfilepath = dr1.GetString(2)
                    ssize = dr1.GetString(4)
                    susage = dr1.GetString(7)
                    sfilepath = sfilepath.Trim
                    susage = susage.Trim
                    Dim sname = Path.GetFileName(sfilepath)
                    ' The name must be longer than the prefix: pcsec12.mdf has pcsec as its first
                    ' five characters and matches, while a file named exactly pcsec does not.
                    If sname.Length > lng Then
                        Dim sprefix As String
                        sprefix = sname.Substring(0, lng)
                        sprefix = sprefix.ToLower
                        If sprefix = prefix Then
                            ' One DBase per database, created on its first matching file; later
                            ' matching files of the same database are added to that entry.
                            If bfound = False Then
                                db1 = New DBase
                                db1.Database = db.Database
                                bfound = True
                            End If
                            Dim f1 = New DBFile
                            ' Any usage other than exactly "data only" is marked as a log file.
                            f1.Logfile = IIf(susage = "data only", False, True)
                            f1.FileName = sfilepath
                            ' Val reads the leading number of the size text, e.g. "1024 KB" gives
                            ' 1024.
                            f1.FileSize = Val(ssize)
                            db1.Add(f1)
                        End If
                    End If
                Loop
                dr1.Close()
                If bfound = True Then
                    ' A database with no prefixed file is left out entirely, even if it has other
                    ' files.
                    ralvavandb.Add(db1)
                End If
            Next
            If ralvavandb.Count = 0 Then
                Call LogWrite2(Utilities.LogEventType.Information, "Backup: Not found any ralvavan database (pcsec*)!")
                Return RetCode.RET_NO_DB_FOUND
            End If
            dbList.Clear()
            ' Folder choice: the engine's own setting, else the root folder plus the engine name
            ' (e.g. root\sql2005), else a fixed folder under My Documents.
            backDir = IIf(sSQLDesc = "sql2000", m_Settings.sBackupFolder, m_Settings.sBackup2005Folder)
            startdate = Now
            If backDir = String.Empty Then
                If Not (m_Settings.sSQLBackupRootFolder Is Nothing) And Not m_Settings.sSQLBackupRootFolder = "" Then
                    backDir = m_Settings.sSQLBackupRootFolder & "\" & sSQLDesc
                Else
                    backDir = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Ralvavan Saved Files\SQL backup"
                End If
            End If

            If Not Directory.Exists(backDir) Then
                Try
                    Directory.CreateDirectory(backDir)
                Catch ex As Exception
                    Call LogWrite2(Utilities.LogEventType.Error, "Backup: Folder: " & ex.Message)
                    Return RetCode.RET_CANT_CREATE_DIR
                End Try
            End If

            ' A trailing backslash lets folder and file names be joined by plain concatenation
            ' below.
            If Not backDir.EndsWith("\") Then backDir = backDir & "\"
            db = Nothing
            Dim Res As RetCode
            Dim i As Integer = 0

            For Each db In ralvavandb
                Res = KillSessions(conn, db)
                ' A failed session kill ends the run; later databases are never detached, and
                ' earlier ones were already attached again.
                If Not Res = RetCode.RET_SUCCESS Then Return Res
                Dim cmdDetach = New SqlClient.SqlCommand(db.DetachScript, conn)
                Try
                    cmdDetach.ExecuteNonQuery()
                    Call LogWrite2(Utilities.LogEventType.Information, "Backup: Database " & db.Database & " detached")
                    ' IsDetached decides at CONTINUE_HERE whether the attach script runs, so it is
                    ' set only after the detach succeeds.
                    db.IsDetached = True
                Catch ex As Exception
                    Call LogWrite2(Utilities.LogEventType.Error, "Backup: Detach: Couldn't detach database " & db.Database)
                    Call LogWrite2(Utilities.LogEventType.Error, "Backup: Detach: " & ex.Message)
                    GoTo CONTINUE_HERE
                End Try
                Dim dbdir As String
                ' Per-database folder named name_year_month_day with zero padding, e.g. month 3
                ' and day 5 give pcsec12_<year>_03_05. Runs on the same day share the folder.
                dbdir = backDir & db.Database & "_" & startdate.Year.ToString("d4") & "_" + startdate.Month.ToString("d2") & "_" + startdate.Day.ToString("d2")
                If Not Directory.Exists(dbdir) Then
                    Try
                        Directory.CreateDirectory(dbdir)
                    Catch ex As Exception
                        Call LogWrite2(Utilities.LogEventType.Error, "Backup: DBFolder: " & ex.Message)
                        ' The copy is skipped and the database attached again below.
                        GoTo CONTINUE_HERE
                    End Try
                End If
                If Not dbdir.EndsWith("\") Then dbdir = dbdir & "\"
                For Each df As DBFile In db.Files
                    Dim fname As String = dbdir & Path.GetFileName(df.FileName)
                    Call LogWrite2(Utilities.LogEventType.Information, "  Backup: Backup folder " & dbdir)
                    Try
                        ' An older copy in the folder is deleted first because File.Copy without
                        ' the overwrite flag throws when the target exists.
                        If File.Exists(fname) Then
                            Call LogWrite2(Utilities.LogEventType.Warning, "  Backup: File " & Path.GetFileName(fname) & " already exists and will overwrite")
                            File.Delete(fname)
                        End If
                        File.Copy(df.FileName, fname)
                        Call LogWrite2(Utilities.LogEventType.Information, "  Backup: File " & Path.GetFileName(fname) & " successfully copied")
                        df.IsBackuped = True
                    Catch ex As Exception
                        Call LogWrite2(Utilities.LogEventType.Error, "  Backup: Copy: " & ex.Message)
                        ' A failed copy jumps past the remaining files and past db.IsBackuped, so
                        ' Main counts this database as not backed up; it is still attached again.
                        GoTo CONTINUE_HERE
                    End Try
                Next
                db.IsBackuped = True
                Call LogWrite2(Utilities.LogEventType.Information, "Backup: Database " & db.Database & " successfully backed up")
CONTINUE_HERE:
                ' Reached by normal flow and by every GoTo. An attach that throws here goes to the
                ' outer Catch and ends the run with RET_GLOBAL_EXCEPTION.
                If db.IsDetached Then
                    Dim cmdAttach = New SqlClient.SqlCommand(db.AttachScript, conn)
                    cmdAttach.ExecuteNonQuery()
                    Call LogWrite2(Utilities.LogEventType.Information, "Backup: Database " & db.Database & " attached")
                End If
            Next

        Catch ex As Exception
            Call LogWrite2(Utilities.LogEventType.Error, "Backup: Global: " & ex.Message)
            Return RetCode.RET_GLOBAL_EXCEPTION
        Finally
            conn.Close()
        End Try

        Return RetCode.RET_SUCCESS

    End Function

    ''' <summary>
    ''' Backs up VistaDB files. sFile is the main database file, and each user row in its UserTable
    ''' points to a file named prefix plus UserId with .vdb3. Each file that opens is added to
    ''' ralvavandb, then copied into its own dated folder without any detach step. A failed copy
    ''' only skips that file, and the method still returns RET_SUCCESS; Main sees the gap through
    ''' IsBackuped.
    ''' </summary>
    Public Function BackupVista(ByVal sFile As String, ByRef m_Settings As BackupSettings) As RetCode
        Dim conn = New VistaDB.Provider.VistaDBConnection
        Dim dbList As New ArrayList
        Dim connStr As String = m_Settings.sVistaServer
        Dim lastdb As Integer = -1
        Dim db As DBase
        Dim backDir As String
        Dim startdate As Date
        Dim prefix As String = "pcsec"
        Dim lng As Integer = prefix.Length
        Dim suserrec As DbUser
        Dim slist As String
        conn.ConnectionString = connStr

        Try
            conn.Open()
            db = New DBase
            Dim f1 = New DBFile
            f1.Logfile = False
            ' FileName holds the connection string here; the copy step builds its source path from
            ' sFile instead.
            f1.FileName = conn.ConnectionString
            f1.Database = Path.GetFileNameWithoutExtension(sFile)
            db.Files.Add(f1)
            ralvavandb.Add(db)
        Catch ex As Exception
            Call LogWrite2(Utilities.LogEventType.Error, "BackupVista: Connect: " & ex.Message)
            Return RetCode.RET_CANT_CONNECT
        End Try

        Dim lstUsers As New ArrayList
        Dim recCount As Integer = 0
        slist = "SELECT UserID, Email, FirstName, LastName FROM UserTable order by UserID"
        Try
            Using cmdUsers As New VistaDB.Provider.VistaDBCommand(slist, conn)
                Dim dr = cmdUsers.ExecuteReader
                Do While dr.Read
                    suserrec = New DbUser
                    ' UserId is read as a 64-bit integer; null Email or name columns leave those
                    ' fields unset.
                    suserrec.UserId = dr.GetInt64(0)
                    If Not dr.IsDBNull(1) Then suserrec.Email = dr.GetString(1)
                    If Not dr.IsDBNull(2) Then suserrec.FirstName = dr.GetString(2)
                    If Not dr.IsDBNull(3) Then suserrec.LastName = dr.GetString(3)
                    lstUsers.Add(suserrec)
                    recCount = recCount + 1
                Loop
                dr.Close()
            End Using
        Catch ex As Exception
            Call LogWrite2(Utilities.LogEventType.Error, "BackupVista: " & ex.Message)
            ' Returning here leaves the main file in ralvavandb without IsBackuped, so Main's
            ' count marks the run as not successful.
            Return RetCode.RET_NO_DB_FOUND
        Finally
            conn.Close()
        End Try
        For Each suserrec In lstUsers
            Try
                ' Replaces the main file name in the connection string with the user's file name,
                ' e.g. user 42 gives pcsec42.vdb3. The open and close only check that the file
                ' opens; a user whose file fails is logged and skipped.
                conn.ConnectionString = m_Settings.sVistaServer.Replace(Path.GetFileName(sFile), prefix & suserrec.UserId.ToString & ".vdb3")
                conn.Open()
                conn.Close()
                db = New DBase
                Dim f1 = New DBFile
                f1.Logfile = False
                f1.FileName = conn.ConnectionString
                f1.Database = prefix & suserrec.UserId.ToString
                db.Files.Add(f1)
                ralvavandb.Add(db)
            Catch ex As Exception
                Call LogWrite2(Utilities.LogEventType.Error, "BackupVista: Connect: " & ex.Message)
            End Try
        Next

        If ralvavandb.Count = 0 Then
            Call LogWrite2(Utilities.LogEventType.Information, "BackupVista: Not found any ralvavan database (pcsec*)!")
            Return RetCode.RET_NO_DB_FOUND
        End If

        dbList.Clear()
        backDir = m_Settings.sBackupVistaFolder
        startdate = Now

        If backDir = String.Empty Then
            If Not (m_Settings.sSQLBackupRootFolder Is Nothing) And Not m_Settings.sSQLBackupRootFolder = "" Then
                backDir = m_Settings.sSQLBackupRootFolder & "\VistaDb"
            Else
                backDir = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Ralvavan Saved Files\SQL backup\VistaDb"
            End If
        End If

        ' Unlike Backup, a root folder that cannot be created falls back to My Documents instead
        ' of ending the method.
        If Not Directory.Exists(backDir) Then
            Try
                Directory.CreateDirectory(backDir)
            Catch ex As Exception
                Call LogWrite2(Utilities.LogEventType.Error, "BackupVista: Folder: " & ex.Message)
                backDir = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            End Try
        End If

        If Not backDir.EndsWith("\") Then backDir = backDir & "\"
        db = Nothing
        Dim i As Integer = 0

        For Each db In ralvavandb
            For Each dc As DBFile In db.Files
                Dim dbdir As String
                ' One folder per file, named after its Database value, e.g. pcsec42_<year>_03_05.
                dbdir = backDir & dc.Database & "_" & startdate.Year.ToString("d4") & "_" + startdate.Month.ToString("d2") & "_" + startdate.Day.ToString("d2")
                ' A dated folder that cannot be created ends the whole method with
                ' RET_CANT_CREATE_DIR, so no later file is copied.
                If Not Directory.Exists(dbdir) Then
                    Try
                        Directory.CreateDirectory(dbdir)
                    Catch ex As Exception
                        Call LogWrite2(Utilities.LogEventType.Error, "BackupVista: DBFolder: " & ex.Message)
                        Return RetCode.RET_CANT_CREATE_DIR
                    End Try
                End If
                If Not dbdir.EndsWith("\") Then dbdir = dbdir & "\"
                Call LogWrite2(Utilities.LogEventType.Information, "  BackupVista: Backup folder " & dbdir)
                Try
                    Dim fname As String = dbdir & dc.Database & ".vdb3"
                    If File.Exists(fname) Then
                        Call LogWrite2(Utilities.LogEventType.Warning, "  BackupVista: File " & Path.GetFileName(fname) & " already exists and will overwrite")
                        File.Delete(fname)
                    End If
                    Dim sname = Path.GetFileName(sFile)
                    ' The source is sFile's path with its file name swapped, e.g. a main file in
                    ' C:\data gives C:\data\pcsec42.vdb3 for user 42.
                    Dim sFileSrc As String = sFile.Replace(sname, dc.Database & ".vdb3")
                    File.Copy(sFileSrc, fname)
                    Call LogWrite2(Utilities.LogEventType.Information, "  BackupVista: File " & Path.GetFileName(fname) & " successfully copied")
                    dc.IsBackuped = True
                    ' Each DBase built above gets one file, so setting both flags here makes
                    ' Main's count match the files copied.
                    db.IsBackuped = True
                Catch ex As Exception
                    Call LogWrite2(Utilities.LogEventType.Error, "  BackupVista: Copy: " & ex.Message)
                    ' Continue For skips the success message and moves to the next file.
                    Continue For
                End Try
                Call LogWrite2(Utilities.LogEventType.Information, "BackupVista: Database " & dc.Database & " successfully backed up")
            Next
        Next
        Return RetCode.RET_SUCCESS

    End Function

#End Region

#Region "SQL processing"
    ''' <summary>
    ''' Turns each lstWebSQL entry into an engine object chosen by its engine name, ignoring case.
    ''' sql2000 and sql2005 both use MSSQLEngine, and any other name is logged as checked and then
    ''' skipped. Each engine receives the entry's description, prefix and connection, and reports
    ''' errors through ErrorMessage. A thread abort or interrupt ends the scan, keeping the engines
    ''' added so far.
    ''' </summary>
    Private Sub DoScanSQL()
        Try
            For i = 0 To lstWebSQL.Count - 1
                Dim ieng As IDbEngine = Nothing
                Call LogWrite2(Utilities.LogEventType.Information, "Checked Ralvavan SQL engine: " & lstWebSQL.Item(i).sEngine)
                Select Case lstWebSQL.Item(i).sEngine.ToLower
                    Case "vistadb"
                        ieng = New VistaDbEngine()
                    Case "sql2000"
                        ieng = New MSSQLEngine()
                    Case "sql2005"
                        ieng = New MSSQLEngine()
                End Select
                If ieng IsNot Nothing Then
                    ' Main later matches this description to pick Backup or BackupVista, so it
                    ' must stay the engine name.
                    ieng.SetDescription(lstWebSQL.Item(i).sEngine)
                    ieng.SetDbPicture(lstWebSQL.Item(i).sPrefix)
                    ieng.SetConnection(lstWebSQL.Item(i).sConnection)
                    AddHandler ieng.ErrorEvent, AddressOf ErrorMessage
                    lstSQL.Add(ieng)
                    Call LogWrite2(Utilities.LogEventType.Information, "Found Ralvavan SQL engine: " & lstWebSQL.Item(i).sEngine)
                End If
            Next
        Catch ex As Threading.ThreadAbortException
            ' Bail
        Catch ex As Threading.ThreadInterruptedException
            ' Bail
        End Try
    End Sub
#End Region

#Region "Event handlers"
    ''' <summary>
    ''' Handlers for the settings events wired in Main; they log at error and information level.
    ''' </summary>
    Public Sub LErrorEvent(ByVal description As String)
        Call LogWrite2(Utilities.LogEventType.Error, description)
    End Sub

    Public Sub LInfoEvent(ByVal description As String)
        LogWrite2(Utilities.LogEventType.Information, description)
    End Sub
#End Region

#Region "Main"
    ''' <summary>
    ''' Runs one pass. It resolves the program, log and settings paths, reads settings and builds
    ''' the engine list. Then it either fills the initial settings (install mode) or backs up every
    ''' engine, and finally saves settings. Install mode comes from -install or /install as the
    ''' first argument, or from all three server strings being empty.
    ''' </summary>
    Sub Main()
        Dim ret As Integer = 0
        Dim bInstall As Boolean = False

        Dim args As String() = System.Environment.GetCommandLineArgs
        ' Quotes are stripped and "vshost." removed, so "C:\app\tool.vshost.exe" yields tool,
        ' which names the log and report files.
        Dim sprogname As String = args(0).Replace(Chr(34), "")
        sprogname = sprogname.Replace("vshost.", "")
        sprogname = Path.GetFileNameWithoutExtension(sprogname)

        Dim backupdir As String = Utilities.GetBackupPath
        ' An empty stored path defaults to the program's folder and is stored back.
        If backupdir = "" Then
            backupdir = Path.GetDirectoryName(args(0).Replace(Chr(34), ""))
            Utilities.SetBackupPath(backupdir)
        End If

        Dim sSQLbackupdir As String = Utilities.GetSQLBackupPath
        If sSQLbackupdir = "" Then
            sSQLbackupdir = Path.GetDirectoryName(args(0).Replace(Chr(34), ""))
            Utilities.SetSQLBackupPath(sSQLbackupdir)
        End If

        ' The log folder must exist before the log path is set, so a failure here ends the run at
        ' once.
        If Not Utilities.BuildSpecialFolder(backupdir, Utilities.FolderType.Log) Then
            Call ErrorMessage("Main", "Can't create log folder")
            Exit Sub
        End If

        Dim Logfile As String = Utilities.ldir & sprogname & ".log"
        Utilities.LogPath(Logfile)
        Call LogWrite2(Utilities.LogEventType.Information, "Ralvavan console backup 2.2 started" & vbCrLf)

        Dim Reportfile As String = Utilities.ldir & sprogname & ".rpt"

        If args.Length > 1 Then
            ' LBound is 0 for this array, so this reads the first argument after the program path.
            ' Install mode moves both backup paths to My Documents.
            If args(LBound(args) + 1).Trim.ToLower = "-install" Or args(LBound(args) + 1).Trim.ToLower = "/install" Then
                bInstall = True
                backupdir = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
                Utilities.SetBackupPath(backupdir)
                sSQLbackupdir = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
                Utilities.SetSQLBackupPath(sSQLbackupdir)
            End If
        End If

        If Not Utilities.BuildSpecialFolder(backupdir, Utilities.FolderType.SettingFolder) Then
            Call ErrorMessage("Main", "Can't create settings folder")
            Exit Sub
        End If

        settings = New BackupSettings
        ' Starts True. An engine that fails or leaves a database without a copy sets it False.
        settings.bBackupSuccess = True

        AddHandler settings.LErrorEvent, AddressOf LErrorEvent
        AddHandler settings.LInfoEvent, AddressOf LInfoEvent

        If Utilities.RunningInstance() IsNot Nothing Then
            ret = RetCode.RET_ALREADY_RUNNING
            Call LogWrite2(Utilities.LogEventType.Error, "Initialization: Ralvavan backup already running")
            ' Ends before the backup and the success and save steps: the running one owns the settings.
            Exit Sub
        End If

        ' The settings file goes into Utilities.ldir, read after the settings folder was built.
        settings.sSettingsName = Utilities.ldir & settings.sSettingsName
        settings.ReadSettings(Not bInstall, False)
        settings.sProgramPath = args(0).Replace(Chr(34), "")
        settings.sProgramPath = settings.sProgramPath.Replace("vshost.", "")

        ' A bare program name gets the current directory in front, e.g. tool.exe run from C:\work
        ' becomes C:\work\tool.exe.
        If Path.GetDirectoryName(settings.sProgramPath) = "" Then
            Dim scurpath = System.Environment.CurrentDirectory
            If Not scurpath.EndsWith("\") Then scurpath = scurpath & "\"
            settings.sProgramPath = scurpath & settings.sProgramPath
        End If

        ' All three server strings missing or empty switch to install mode even without the
        ' argument.
        If (settings.sSQLServer Is Nothing Or settings.sSQLServer = "") And (settings.sSQL2005Server Is Nothing Or settings.sSQL2005Server = "") And (settings.sVistaServer Is Nothing Or settings.sVistaServer = "") Then
            bInstall = True
        End If

        lstWebSQL = New List(Of SQLProperty)
        If bInstall = True Then
            Call LogWrite2(Utilities.LogEventType.Warning, "Initial settings creation")
            settings.sVistaServer = ""
            settings.sSQLServer = ""
            settings.sSQL2005Server = ""
            settings.sSQLBackupRootFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Ralvavan Saved Files\SQL backup\"
            Try
                Dim sqlserv = New enumDb.Service

                Using dset = sqlserv.ElveTia
                    Using dtab = dset.Tables(0)
                        If dtab.TableName.Trim.ToLower = "error" Then 'we got error instead of information about db engine
                            For Each dr As DataRow In dtab.Rows
                                Call ErrorMessage("Main", dr(0).ToString)
                                ' Only the first error row is reported before the run ends.
                                Exit Sub
                            Next
                        End If
                        For Each dr As DataRow In dtab.Rows
                            Dim rec As New SQLProperty
                            rec.sEngine = dr("Engine").ToString
                            rec.sPrefix = dr("Prefix").ToString
                            rec.sConnection = dr("Connection").ToString
                            lstWebSQL.Add(rec)
                        Next
                        ' Skips adding servers from settings, which were just cleared, so the list
                        ' holds only the service's engines.
                        GoTo CONTINUE_HERE
                    End Using
                End Using
            Catch ex As Exception
                Call ErrorMessage("Main", "Couldn't connect to Web service for RALVAVAN enumeration")
                Call LogWrite2(Utilities.LogEventType.Error, "Main: " & ex.Message)
                Exit Sub
            End Try
        End If

        ' Outside install mode, each non-empty configured server string adds one engine entry with
        ' the fixed prefix.
        If (Not settings.sSQLServer Is Nothing And Not settings.sSQLServer = "") Then
            Dim rec1 As New SQLProperty
            rec1.sEngine = "sql2000"
            rec1.sPrefix = "pcsec"
            rec1.sConnection = settings.sSQLServer
            lstWebSQL.Add(rec1)
        End If
        If (Not settings.sSQL2005Server Is Nothing And Not settings.sSQL2005Server = "") Then
            Dim rec2 As New SQLProperty
            rec2.sEngine = "sql2005"
            rec2.sPrefix = "pcsec"
            rec2.sConnection = settings.sSQL2005Server
            lstWebSQL.Add(rec2)
        End If
        If (Not settings.sVistaServer Is Nothing And Not settings.sVistaServer = "") Then
            Dim rec3 As New SQLProperty
            rec3.sEngine = "vistadb"
            rec3.sPrefix = "pcsec"
            rec3.sConnection = settings.sVistaServer
            lstWebSQL.Add(rec3)
        End If

CONTINUE_HERE:

        ' Also reached when the service returned an empty table.
        If lstWebSQL.Count = 0 Then
            Call ErrorMessage("Main", "Not found Ralvavan Web service or any SQL engine!")
            Exit Sub
        End If

        lstSQL = New List(Of IDbEngine)

        Call DoScanSQL()

        If lstSQL.Count > 0 Then
            ' Install mode stores the found connections, saves and reloads settings, and then
            ' skips both the backup and the success step.
            If bInstall Then
                ' The engines found through the service become the configured servers.
                For Each iengine In lstSQL
                    Select Case iengine.GetDescription.ToLower
                        Case "sql2000" : settings.sSQLServer = iengine.GetConnection
                        Case "sql2005" : settings.sSQL2005Server = iengine.GetConnection
                        Case "vistadb" : settings.sVistaServer = iengine.GetConnection
                    End Select
                Next
                settings.dBackupDate = Now
                ' The stored date is seven days before the run, e.g. a run on day D stores D minus
                ' 7.
                settings.dBackupDate = settings.dBackupDate.AddDays(-7)
                settings.SaveSettings()
                settings.ReadSettings(bInstall, False)
                Call LogWrite2(Utilities.LogEventType.Information, "Initial settings succesfully filled")
                GoTo CONTINUE_HERE2
            Else
                For Each iengine In lstSQL
                    Dim szEng As String = iengine.GetDescription.ToLower
                    ' Cleared per engine so the count below covers only this engine's databases.
                    ralvavandb.Clear()
                    Select Case szEng
                        Case "vistadb"
                            iengine.SetConnection(iengine.GetConnection)
                            ret = BackupVista(iengine.GetDbFile, settings)
                        Case "sql2000"
                            ret = Backup(szEng, settings)
                        Case "sql2005"
                            ret = Backup(szEng, settings)
                    End Select
                    ' RET_NO_DB_FOUND is not a failure: with an empty list the flag keeps its
                    ' value, and with entries, as after the VistaDB user query fails, the count
                    ' decides.
                    If ret = RetCode.RET_SUCCESS Or ret = RetCode.RET_NO_DB_FOUND Then
                        Dim ndb As Integer = 0, db As DBase
                        If ralvavandb.Count = 0 Then
                            ' No database on this engine leaves the result of the engines before.
                        Else
                            ' e.g. three databases with two marked give ndb 2, which clears the
                            ' success flag below.
                            For Each db In ralvavandb
                                If db.IsBackuped = True Then
                                    ndb = ndb + 1
                                End If
                            Next
                            ' Stays True only when it is True and every database in the list has
                            ' IsBackuped set.
                            settings.bBackupSuccess = IIf(settings.bBackupSuccess, IIf(ndb = ralvavandb.Count, True, False), False)
                        End If
                    Else
                        ' Any other code marks the run as failed, though the remaining engines are
                        ' still processed.
                        settings.bBackupSuccess = False
                    End If
                Next
            End If
        Else
            Call ErrorMessage("Main", "Not found any Ralvavan database!")
            Exit Sub
        End If

CONTINUE_HERE1:

        ' dBackupDate moves to now only after a fully successful pass; otherwise the stored date
        ' is kept when settings are saved.
        If settings.bBackupSuccess Then
            settings.dBackupDate = Now
            Call LogWrite2(Utilities.LogEventType.Information, "Backup succesfully completed")
        End If

CONTINUE_HERE2:
        ' Settings are saved on every path that reaches here (the already-running one has ended above).
        settings.SaveSettings()
        Call LogWrite2(Utilities.LogEventType.Information, "Program stopped")
    End Sub
#End Region

End Module
