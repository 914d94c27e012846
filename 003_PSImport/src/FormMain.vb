' Backs up one user's database on a SQL Server instance and then replaces it with database files
' taken from a folder, as a three-page wizard. The connect page picks an engine from lstSQL, reads
' the user table and scans every database with sp_helpfile for files whose names start with
' sPicture, pairing each user with the database named after their id. The enum page records the
' chosen user in RalvavanUserChoice and can back that database up by detaching it, copying its
' files and attaching it again. The browse page checks the import files, detaches the database,
' copies the files into its folder under the chosen id and attaches it with sp_attach_db. Later
' pages read RalvavanUsers, RalvavanUserChoice, sSQLServer and the prefix fields set by earlier
' ones.
Imports Gui.Wizard
Imports System.IO
Imports System.Data.SqlClient
Imports Utilities

Public Class FormMain

    ''' <summary>
    ''' RalvavanUsers holds only users that were matched to a database. RalvavanUserChoice is an
    ''' index into it, or -1 when nothing is chosen.
    ''' </summary>
    Dim RalvavanUsers As New ArrayList
    Dim RalvavanUserChoice As Int32 = -1
    ''' <summary>
    ''' File-name prefix that marks a matched database file. The connect, enum and browse handlers
    ''' can replace it with the chosen engine's GetDbPicture value.
    ''' </summary>
    Dim sPicture As String = "pcsec"
    ''' <summary>
    ''' Prefix length used to cut the leading characters of a file name. Each place that reassigns
    ''' sPicture also reassigns this from it, so the cut length matches the prefix.
    ''' </summary>
    Dim nPicture As Int32 = sPicture.Length

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Description of the chosen engine as typed or picked in ComboBox1. The enum and browse
    ''' handlers use it to find the same engine in lstSQL again.
    ''' </summary>
    Public Shared sSQLServer As String = ""
    ''' <summary>
    ''' Follows CheckBox1. When False, the enum page skips the backup and moves on at once.
    ''' </summary>
    Public Shared bBackupRequires As Boolean = True
    ''' <summary>
    ''' Default backup root under the user's Documents folder. The enum page overwrites it with
    ''' TextBox4 before a backup.
    ''' </summary>
    Public Shared sBackupFolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\Ralvavan Saved Files\SQL backup\"
    ''' <summary>
    ''' Starts as the same folder as sBackupFolder. The browse page overwrites it with TextBox2.
    ''' </summary>
    Public Shared sImportFolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\Ralvavan Saved Files\SQL backup\"
    Public Shared sBackupRoot As String = String.Empty
    Public Enum FolderType
        FT_LogFolder
        FT_SettingsFolder
    End Enum
    ''' <summary>
    ''' Returned by KillSessions and DbBackup. Every caller shown compares the result only with
    ''' RET_SUCCESS, so the other values tell nothing apart beyond failure.
    ''' </summary>
    Public Enum RetCode
        RET_SUCCESS
        RET_ALREADY_RUNNING
        RET_WRONG_DB_STRING
        RET_NO_DB_FOUND
        RET_CANT_CREATE_DIR
        RET_CANT_COPY_DB
        RET_CANT_CONNECT
        RET_GLOBAL_EXCEPTION
        RET_WRONG_SPID
        RET_WRONG_SP_WHO
        RET_CANT_KILL_SESSION
    End Enum
    Public Shared lstWebSQL As System.Collections.Generic.IList(Of SQLProperty) = Nothing
    ''' <summary>
    ''' Engines offered in ComboBox1. It must be filled before the form loads, because OnLoad walks
    ''' it and selects its first entry.
    ''' </summary>
    Public Shared lstSQL As System.Collections.Generic.IList(Of IDbEngine) = Nothing
    Public Shared sLogName As String = ""
    Public Shared sReportName As String = "PSBackup.rpt"
    Public Shared sConfigName As String = "PSBSrv.exe.config"

    ''' <summary>
    ''' Writes the message to the log first and then shows it in a modal box, so the handler that
    ''' called it waits until the user closes the box.
    ''' </summary>
    Public Shared Sub ErrorMessage(ByVal sSource As String, ByVal sMsg As String)
        LogWrite(LogEventType.Error, sSource & ": " & sMsg)
        MsgBox(sSource & ": " & sMsg, MsgBoxStyle.Exclamation, "RALVAVAN import wizard")
    End Sub

    ''' <summary>
    ''' Connects with Windows authentication and counts the databases that hold at least one file
    ''' whose name starts with sPicture. The matching DBase objects are built and then dropped, so
    ''' only the count leaves the method. A failed connection or any error during the scan returns
    ''' 0, which is the same value as finding none.
    ''' </summary>
    Public Function EnumDatabases(ByVal sSQLServer As String) As Int32
        Dim DbConn As New SqlConnection
        Dim DbaseItem As DBase
        Dim DbaseList As New ArrayList
        Dim RalvavanDbaseList As New ArrayList
        Dim sConnection As String
        ' The server name is put inside double quotes in the data source, so a name holding spaces
        ' or a backslash instance part stays one value.
        sConnection = "packet size=4096;integrated security=SSPI;persist security info=True;data source=""" & sSQLServer & """;"
        DbConn.ConnectionString = sConnection
        Dim DbCmd As SqlCommand
        Dim dataReader As SqlDataReader
        'access to SQL server
        Try
            ' An open failure is only logged. No message box is shown here.
            DbConn.Open()
        Catch e As Exception
            LogWrite(LogEventType.Error, "EnumDatabases: " & e.Message)
            Return 0
        End Try
        ' sp_databases returns one row per database, and its first column is the database name.
        DbCmd = New SqlCommand("exec sp_databases", DbConn)
        'get all database list
        Try
            dataReader = DbCmd.ExecuteReader()
            While dataReader.Read()
                DbaseItem = New DBase
                DbaseItem.Database = dataReader.GetString(0)
                DbaseList.Add(DbaseItem)
            End While
            dataReader.Close()
            DbCmd.Dispose()
            'Checking each database for having database ralvavan files
            For Each DbaseItem In DbaseList
                Dim sUseDb As String
                ' Any closing bracket in the name is doubled so the name stays inside the
                ' brackets. For example a]b becomes [a]]b].
                sUseDb = "use [" & DbaseItem.Database.Replace("]", "]]") & "]"
                Dim DbCommand As SqlCommand = New SqlCommand(sUseDb, DbConn)
                ' Switches the connection to that database, because sp_helpfile describes only the
                ' current database's files.
                DbCommand.ExecuteNonQuery()

                Dim DbFileCmd As SqlCommand = New SqlCommand("exec sp_helpfile", DbConn)
                Dim DbFileReader As SqlDataReader
                Dim bRalvavan As Boolean = False
                Dim Dbase2 As DBase = Nothing
                'Get MDF and LDF files
                DbFileReader = DbFileCmd.ExecuteReader()
                While DbFileReader.Read()
                    ' Columns of sp_helpfile: 2 is the physical file path, 4 is the size text and
                    ' 7 is the usage.
                    Dim sFilename As String = DbFileReader.GetString(2)
                    Dim sFileSize As String = DbFileReader.GetString(4)
                    Dim sLogfile As String = DbFileReader.GetString(7)
                    sFilename = sFilename.Trim()
                    sLogfile = sLogfile.Trim()
                    Dim sBase As String = System.IO.Path.GetFileName(sFilename)
                    'file name equal database name
                    If sBase.Length > nPicture Then
                        Dim sFilePrefix As String = sBase.Substring(0, nPicture)
                        sFilePrefix = sFilePrefix.ToLower()
                        If sFilePrefix = sPicture Then
                            If Not bRalvavan Then
                                Dbase2 = New DBase
                                Dbase2.Database = DbaseItem.Database
                                bRalvavan = True
                            End If
                            Dim FileItem = New DBFile
                            ' Any usage text other than data only counts as a log file.
                            FileItem.Logfile = IIf(sLogfile = "data only", False, True)
                            FileItem.FileName = sFilename
                            ' Val reads the leading number of the size text, so 2048 KB becomes
                            ' 2048.
                            FileItem.FileSize = Val(sFileSize)
                            Dbase2.Add(FileItem)
                        End If
                    End If
                End While
                DbFileReader.Close()
                ' A database goes into the list only if at least one of its files matched. Its
                ' DBase then holds only the matching files, not every file of the database.
                If bRalvavan Then
                    RalvavanDbaseList.Add(Dbase2)
                End If
            Next
            DbaseList.Clear()
        Catch e As Exception
            LogWrite(LogEventType.Error, "EnumDatabases: " & e.Message)
            Return 0
        Finally
            ' Runs on success and on every caught error, so the connection is closed on both
            ' paths.
            DbConn.Close()
        End Try
        Return RalvavanDbaseList.Count
    End Function

    Public Function KillSessions(ByRef conn As SqlConnection, ByRef db As DBase) As RetCode

        Dim result As RetCode = RetCode.RET_SUCCESS
        Dim DbSessionList As New ArrayList

        'Get database sessions
        Dim DbCmd As New SqlCommand("exec sp_who", conn)
        Try
            ' Stays -1 only if the read below fails, and that path returns at once.
            Dim iSpid As Int32 = -1
            Dim GetSpid As New SqlCommand("select @@spid", conn)
            ' Moves this connection off the target database, so the later detach on the same
            ' connection is not blocked by this session.
            Dim DbCommand As New SqlCommand("use master", conn)
            Try
                ' @@spid is converted to a 16-bit value, the same width as the spid read from
                ' sp_who below.
                iSpid = Convert.ToInt16(GetSpid.ExecuteScalar)
                DbCommand.ExecuteNonQuery()
            Catch e As Exception
                LogWrite(LogEventType.Error, "KillSessions: @@SPID: " & e.Message)
                Return RetCode.RET_WRONG_SPID
            End Try
            Dim DbReader As SqlDataReader
            'Get MDF and LDF files
            DbReader = DbCmd.ExecuteReader()
            ' Columns of sp_who: 0 is spid, 6 is dbname and 7 is cmd. Rows without a database name
            ' are ignored.
            Do While DbReader.Read()
                Dim DbSession As New DBSession
                If DbReader.IsDBNull(6) = False Then
                    DbSession.spid = DbReader.GetInt16(0)
                    DbSession.dbname = DbReader.GetString(6)
                    DbSession.cmd = DbReader.GetString(7)
                    ' These cmd values belong to server background tasks or sessions already
                    ' rolling back. They are skipped and never sent a KILL.
                    Select Case DbSession.cmd.Trim.ToUpper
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
                    ' The caller's own session is never killed. Database names are compared
                    ' trimmed and case-insensitively.
                    If DbSession.spid <> iSpid Then
                        If DbSession.dbname.Trim.ToLower = db.Database.Trim.ToLower Then
                            DbSessionList.Add(DbSession)
                        End If
                    End If
                End If
            Loop
            DbReader.Close()
            DbCmd.Dispose()
        Catch e As Exception
            LogWrite(LogEventType.Error, "KillSessions: sp_who: " & e.Message)
            Return RetCode.RET_WRONG_SP_WHO
        End Try

        'Close database sessions
        If DbSessionList.Count > 0 Then
            ' Each session is killed in turn. A failure on the first KILL of any session returns
            ' at once, and later sessions are left alone.
            For Each sess As DBSession In DbSessionList
                Dim sKillCommand As String = "KILL " & sess.spid.ToString
                Dim DbCommand As New SqlCommand(sKillCommand, conn)
                Dim SessionGone As Boolean = False
                ' The first KILL ends the session, and the loop then repeats the same KILL
                ' every 500 ms, up to 100 times (about 50 seconds). A repeat that throws is
                ' taken to mean the session id no longer exists. So SessionGone = True is the
                ' outcome logged as a kill, and using up all 100 tries is logged as a failure.
                Try
                    DbCommand.ExecuteNonQuery()
                    Dim i As Int32 = 0
                    While True
                        Try
                            DbCommand.ExecuteNonQuery()
                            System.Threading.Thread.Sleep(500)
                            i += 1
                            If i = 100 Then
                                Exit While
                            End If
                        Catch ex As Exception
                            SessionGone = True
                            Exit While
                        End Try
                    End While
                Catch e As Exception
                    LogWrite(LogEventType.Error, "KillSessions: " & e.Message)
                    Return RetCode.RET_WRONG_SP_WHO
                End Try
                If Not SessionGone Then
                    LogWrite(LogEventType.Error, "KillSessions: Can't kill session " & sess.spid.ToString & " for database " & db.Database)
                Else
                    LogWrite(LogEventType.Warning, "KillSessions: Session " & sess.spid.ToString & " for database " & db.Database & " was killed")
                End If
            Next
        End If
        ' result is never changed, so reaching this line always reports success.
        Return result
    End Function

    ''' <summary>
    ''' Kills the sessions on the chosen user's database, detaches it, copies its files into a
    ''' dated subfolder of sBackupFolder and attaches it again. RalvavanUserChoice must index
    ''' RalvavanUsers. A failed detach, dated folder or copy is shown to the user and still ends
    ''' in RET_SUCCESS, so only DB.IsBackuped tells whether every file was copied.
    ''' </summary>
    Public Function DbBackup(ByVal sConn As String) As RetCode
        Dim DbConn As New SqlConnection
        DbConn.ConnectionString = sConn
        Try
            DbConn.Open()
        Catch e As Exception
            ErrorMessage("DbBackup", e.Message)
            Return RetCode.RET_CANT_CONNECT
        End Try
        Try
            Me.Cursor = Cursors.WaitCursor
            ' An empty sBackupFolder falls back to the process's current directory.
            Dim sFolder As String = sBackupFolder
            Dim dNow As Date = Now
            If sFolder = String.Empty Then
                sFolder = Environment.CurrentDirectory()
            End If
            ' A folder that cannot be created ends the backup before anything is detached.
            If Not IO.Directory.Exists(sFolder) Then
                Try
                    IO.Directory.CreateDirectory(sFolder)
                Catch e As Exception
                    ErrorMessage("DbBackup", e.Message)
                    Return RetCode.RET_CANT_CREATE_DIR
                End Try
            End If
            ' The trailing backslash lets the day folder be built by plain concatenation.
            If Not sFolder.EndsWith("\") Then
                sFolder += "\"
            End If
            Dim user As DbUser
            Dim DB As DBase
            Dim ret As RetCode
            ' RalvavanUsers is an untyped ArrayList, so the item is converted to DbUser here. A
            ' choice of -1 would throw into the Global catch below.
            user = RalvavanUsers(RalvavanUserChoice)
            DB = user.DB
            'killing users sessions
            ret = KillSessions(DbConn, DB)
            If ret <> RetCode.RET_SUCCESS Then
                ErrorMessage("DbBackup", "Couldn't kill users sessions before backup" & vbCrLf & "MS SQL database " & DB.Database)
                Return ret
            End If
            ' DBase supplies the detach and attach T-SQL itself. This method only runs them.
            Dim DbCommand = New SqlCommand(DB.DetachScript, DbConn)
            Try
                DbCommand.ExecuteNonQuery()
                LogWrite(LogEventType.Information, " Database " & DB.Database & " detached")
                ' IsDetached drives the attach at AttachBack. It is set only after the detach
                ' succeeded, so a failed detach never leads to an attach.
                DB.IsDetached = True
            Catch e As Exception
                LogWrite(LogEventType.Error, "DbBackup: Couldn't detach database " & DB.Database)
                ErrorMessage("DbBackup", e.Message)
                GoTo AttachBack
            End Try

            ' The folder name is the database name plus year, month and day, padded to 4, 2 and 2
            ' digits, so month 3 becomes 03. Two backups made on the same day share one folder.
            Dim sDayFolder As String = sFolder & DB.Database & "_" & dNow.Year.ToString("d4") & "_" & dNow.Month.ToString("d2") & "_" & dNow.Day.ToString("d2")
            If Not IO.Directory.Exists(sDayFolder) Then
                Try
                    IO.Directory.CreateDirectory(sDayFolder)
                Catch e As Exception
                    ErrorMessage("DbBackup", e.Message)
                    ' The detached database is attached again at AttachBack; IsBackuped stays False.
                    GoTo AttachBack
                End Try
            End If
            If Not sDayFolder.EndsWith("\") Then
                sDayFolder += "\"
            End If
            'Backup files from database folder to backup folder
            Dim Db_file As DBFile
            For Each Db_file In DB.Files
                ' Only the file name is kept, so each file lands flat in the day folder whatever
                ' its source directory.
                Dim sDestination = sDayFolder & System.IO.Path.GetFileName(Db_file.FileName)
                LogWrite(LogEventType.Information, "  Backup folder " & sDayFolder)
                Try
                    ' File.Copy without the overwrite flag throws if the target exists, so an
                    ' older copy from the same day is deleted first.
                    If IO.File.Exists(sDestination) Then
                        LogWrite(LogEventType.Information, "  File " & System.IO.Path.GetFileName(sDestination) & " already exists and will overwrite")
                        IO.File.Delete(sDestination)
                    End If
                    IO.File.Copy(Db_file.FileName, sDestination)
                    LogWrite(LogEventType.Information, "  File " & System.IO.Path.GetFileName(sDestination) & " successfully copied")
                    Db_file.IsBackuped = True
                Catch e As Exception
                    ErrorMessage("DbBackup", e.Message)
                    ' A copy failure still reaches AttachBack, where the detached database is
                    ' attached again. Files copied before the failure stay in the folder with
                    ' IsBackuped True.
                    GoTo AttachBack
                End Try
            Next Db_file
            ' Reached only when every file was copied. The GoTo paths jump past this line.
            DB.IsBackuped = True
            LogWrite(LogEventType.Information, "Database " & DB.Database & " successfully backed up")
AttachBack:
            If DB.IsDetached Then
                Dim DbAttachCmd As New SqlCommand(DB.AttachScript, DbConn)
                ' If the attach throws, the outer Catch returns RET_GLOBAL_EXCEPTION and the
                ' database stays detached.
                DbAttachCmd.ExecuteNonQuery()
                LogWrite(LogEventType.Information, "Database " & DB.Database & " attached")
            End If
        Catch e As Exception
            LogWrite(LogEventType.Error, "DbBackup: Global: " & e.Message)
            Return RetCode.RET_GLOBAL_EXCEPTION
        Finally
            ' The cursor is reset on every return path, including the early returns inside the
            ' Try.
            Me.Cursor = Cursors.Default
            DbConn.Close()
        End Try
        Return RetCode.RET_SUCCESS
    End Function

    ''' <summary>
    ''' Fills ComboBox1 with each engine's description in lstSQL order. An empty lstSQL makes the
    ''' SelectedIndex line below throw.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Me.ComboBox1.Items.Clear()
        For i As Int32 = 0 To lstSQL.Count - 1
            Me.ComboBox1.Items.Add(lstSQL(i).GetDescription)
        Next
        Me.ComboBox1.SelectedIndex = 0
        ' Turns the literal four-character text \r\n in the label into real line breaks.
        Me.Label17.Text = Me.Label17.Text.Replace("\r\n", vbCrLf)
    End Sub

    ''' <summary>
    ''' Runs when the user leaves the connect page. Pointing e.Page back at wpConnect keeps the
    ''' wizard on that page. Success needs a login, at least one user row, at least one database
    ''' with prefixed files and at least one user whose id names such a database. The matched users
    ''' fill RalvavanUsers and ListView1.
    ''' </summary>
    Private Sub wpConnect_CloseFromNext(ByVal sender As Object, ByVal e As Gui.Wizard.PageEventArgs) Handles wpConnect.CloseFromNext
        Dim DbConn As New SqlConnection
        Dim DbaseList As ArrayList
        Dim RalvavanDbaseList As ArrayList
        Dim sconn As String = String.Empty
        sSQLServer = Me.ComboBox1.Text.Trim
        ' The chosen engine supplies both the connection string and the file-name prefix.
        ' sPicture and nPicture are always reassigned together so the length matches the
        ' prefix. If no engine matches, sconn stays empty and the Open below fails into the
        ' Catch.
        For Each Sql As IDbEngine In lstSQL
            If Sql.GetDescription.Trim.ToLower = sSQLServer.ToLower Then
                sconn = Sql.GetConnection
                sPicture = Sql.GetDbPicture
                nPicture = sPicture.Length
                Exit For
            End If
        Next
        Dim DbUserList As ArrayList
        ' FormLogin reads the server name from this shared field, so it is set before the dialog
        ' is created.
        FormLogin.sSQLServer = sSQLServer
        Using dlgLogin As New FormLogin
            ' Cancelling the login keeps the wizard on the connect page and changes nothing else.
            If dlgLogin.ShowDialog() <> DialogResult.OK Then
                e.Page = Me.wpConnect
                Return
            End If
        End Using

        Me.TextBox4.Text = sBackupFolder
        Me.TextBox2.Text = sImportFolder
        LogWrite(LogEventType.Information, "  SQL server: " & sSQLServer)
        DbaseList = New ArrayList
        DbUserList = New ArrayList
        RalvavanDbaseList = New ArrayList
        DbConn.ConnectionString = sconn
        ' Cleared before the scan, so coming back to this page rebuilds the list instead of adding
        ' to it.
        RalvavanUsers.Clear()
        'Getting all database list
        Try
            Dim DbCmd As SqlCommand
            ' The user table is read from this fixed main database on the same connection.
            Dim sUseDb As String = "use pcsecretary"
            DbCmd = New SqlCommand(sUseDb, DbConn)
            Dim sSql As String
            Dim DbServerUser As SqlCommand
            Dim UserItem As DbUser
            Cursor = Cursors.WaitCursor
            DbConn.Open()
            'Get user info from main database 
            DbCmd.ExecuteNonQuery()

            ' with (nolock) reads without waiting on locks. ORDER BY UserID sets the row order of
            ' the list view.
            sSql = "SELECT UserID, Email, FirstName, LastName FROM UserTable with (nolock) order by UserID"
            DbServerUser = New SqlCommand(sSql, DbConn)
            Dim DbUserReader As SqlDataReader = DbServerUser.ExecuteReader()
            Do While (DbUserReader.Read())
                UserItem = New DbUser
                ' GetInt64 needs UserID to be a bigint column, otherwise it throws into the outer
                ' Catch.
                UserItem.UserId = DbUserReader.GetInt64(0)
                If DbUserReader.IsDBNull(1) = False Then
                    UserItem.Email = DbUserReader.GetString(1)
                End If
                If DbUserReader.IsDBNull(2) = False Then
                    UserItem.FirstName = DbUserReader.GetString(2)
                End If
                If DbUserReader.IsDBNull(3) = False Then
                    UserItem.LastName = DbUserReader.GetString(3)
                End If
                DbUserList.Add(UserItem)
            Loop
            DbUserReader.Close()
            DbServerUser.Dispose()

            If DbUserList.Count = 0 Then
                ErrorMessage("wpConnect_CloseFromNext", "Can't find any user account!")
                Me.ComboBox1.Focus()
                e.Page = Me.wpConnect
                Return
            End If

            Dim DbListCmd As SqlCommand

            ' Same database scan as EnumDatabases, but here the matched DBase objects are kept.
            DbListCmd = New SqlCommand("exec sp_databases", DbConn)
            Dim DbListReader As SqlDataReader = DbListCmd.ExecuteReader()
            While DbListReader.Read()
                Dim DbaseItem As DBase = New DBase
                DbaseItem.Database = DbListReader.GetString(0)
                DbaseList.Add(DbaseItem)
            End While
            DbListReader.Close()
            DbListCmd.Dispose()

            ' Each database is made current in turn. After the loop the connection stays in the
            ' last database listed.
            For Each DbaseEntry As DBase In DbaseList
                Dim Db_useCommand As SqlCommand
                Db_useCommand = New SqlCommand("use [" & DbaseEntry.Database.Replace("]", "]]") & "]", DbConn)
                Db_useCommand.ExecuteNonQuery()
                Dim DbFileCmd As SqlCommand = New SqlCommand("exec sp_helpfile", DbConn)
                Dim DbFileReader As SqlDataReader
                Dim bRalvavan As Boolean = False
                Dim Dbase2 As DBase = Nothing
                DbFileReader = DbFileCmd.ExecuteReader()
                While DbFileReader.Read()
                    Dim sFilename As String = DbFileReader.GetString(2)
                    Dim sFileSize As String = DbFileReader.GetString(4)
                    Dim sLogfile As String = DbFileReader.GetString(7)
                    sFilename = sFilename.Trim
                    sLogfile = sLogfile.Trim
                    Dim sBase As String = System.IO.Path.GetFileName(sFilename)
                    If sBase.Length > nPicture Then
                        Dim sFilePrefix As String = sBase.Substring(0, nPicture)
                        sFilePrefix = sFilePrefix.ToLower
                        If sFilePrefix = sPicture Then
                            If Not bRalvavan Then
                                Dbase2 = New DBase
                                Dbase2.Database = DbaseEntry.Database
                                bRalvavan = True
                            End If
                            Dim Db_file = New DBFile
                            Db_file.Logfile = IIf(sLogfile = "data only", False, True)
                            Db_file.FileName = sFilename
                            Db_file.FileSize = Val(sFileSize)
                            Dbase2.Add(Db_file)
                        End If
                    End If
                End While
                DbFileReader.Close()
                If bRalvavan Then
                    RalvavanDbaseList.Add(Dbase2)
                End If
            Next
            DbaseList.Clear()
            ' Each empty stage shows its own message and keeps the wizard on the connect page.
            If RalvavanDbaseList.Count = 0 Then
                ErrorMessage("wpConnect_CloseFromNext", "Can't find any RALVAVAN database!")
                Me.ComboBox1.Focus()
                e.Page = Me.wpConnect
                Return
            End If
            ' A user matches the database whose name equals PCSec plus the id, compared in
            ' lowercase. For UserId 42 the wanted name is pcsec42, so a database PCSec42 matches
            ' and PCSec420 does not.
            For Each DbUser1 As DbUser In DbUserList
                Dim sDatabase As String = String.Format("PCSec{0}", DbUser1.UserId)
                sDatabase = sDatabase.ToLower()
                For Each Dbase2 As DBase In RalvavanDbaseList
                    Dim sDatabase2 As String = Dbase2.Database.ToLower()
                    If sDatabase = sDatabase2 Then
                        DbUser1.DB = Dbase2
                        RalvavanUsers.Add(DbUser1)
                        ' A user is added at most once, paired with the first equal database in
                        ' the list.
                        Exit For
                    End If
                Next
            Next
            RalvavanDbaseList.Clear()
            If RalvavanUsers.Count = 0 Then
                ErrorMessage("wpConnect_CloseFromNext", "Can't find any RALVAVAN user database!")
                Me.ComboBox1.Focus()
                e.Page = Me.wpConnect
                Return
            End If
            Dim iImage As Int32 = 0
            Me.ListView1.Items.Clear()
            For Each DbUser2 As DbUser In RalvavanUsers
                Dim ltItem As ListViewItem = New ListViewItem(DbUser2.UserId.ToString())
                ' Image 0 and image 1 alternate from row to row: rows 0, 2, 4 get 0 and rows 1, 3
                ' get 1.
                ltItem.ImageIndex = iImage Mod 2
                ltItem.SubItems.Add(DbUser2.Email)
                ltItem.SubItems.Add(DbUser2.FirstName)
                ltItem.SubItems.Add(DbUser2.LastName)
                Me.ListView1.Items.Add(ltItem)
                iImage += 1
            Next
            Me.ListView1.Focus()
            ' RalvavanUsers was checked non-empty above, so row 0 exists.
            Me.ListView1.Items(0).Selected = True
        Catch ex As Exception
            ' The full exception text, stack trace included, goes to both the log and the box.
            ErrorMessage("wpConnect_CloseFromNext", ex.ToString)
            Me.ComboBox1.Focus()
            e.Page = Me.wpConnect
        Finally
            ' Runs on every early Return above too, so both the connection and the cursor are
            ' restored.
            DbConn.Close()
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Opens the folder browser at the current backup folder when it exists, and writes back only a
    ''' confirmed choice.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Me.FolderBrowserDialog1.Description = "Browse for backup folder:"
        If IO.Directory.Exists(Me.TextBox4.Text.Trim) Then
            Me.FolderBrowserDialog1.SelectedPath = Me.TextBox4.Text.Trim
        End If

        If Me.FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
            Me.TextBox4.Text = Me.FolderBrowserDialog1.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Turns the backup on or off and enables the folder box and its button to match.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        bBackupRequires = Me.CheckBox1.Checked
        Me.TextBox4.Enabled = bBackupRequires
        Me.Button3.Enabled = bBackupRequires
    End Sub

    ''' <summary>
    ''' Runs when the user leaves the user list. It turns the selected row into an index in
    ''' RalvavanUsers and, if backups are on, backs that database up. It stays on the page when
    ''' nothing is selected, the folder is missing, DbBackup fails or not every file was copied.
    ''' </summary>
    Private Sub wpEnum_CloseFromNext(ByVal sender As Object, ByVal e As Gui.Wizard.PageEventArgs) Handles wpEnum.CloseFromNext
        Dim id As Int32 = -1
        Dim i As Integer
        ' Only the first selected row counts. Its text is the UserId written by the connect page.
        For i = 0 To ListView1.Items.Count - 1
            Dim item As ListViewItem = ListView1.Items(i)
            If item.Selected Then
                id = CInt(item.Text)
                Exit For
            End If
        Next i
        ' Reset before the search, so an earlier choice cannot carry over when no row matches.
        RalvavanUserChoice = -1
        For i = 0 To RalvavanUsers.Count - 1
            Dim user As DbUser = CType(RalvavanUsers(i), DbUser)
            If user.UserId = id Then
                RalvavanUserChoice = i
                Exit For
            End If
        Next i
        If RalvavanUserChoice = -1 Then
            ErrorMessage("wpEnum_CloseFromNext", "Select a user account")
            Me.ListView1.Focus()
            e.Page = Me.wpEnum
            Return
        End If
        If bBackupRequires Then
            sBackupFolder = Me.TextBox4.Text.Trim
            ' An empty folder passes this check, and DbBackup then uses the current directory.
            If sBackupFolder <> String.Empty Then
                If Not IO.Directory.Exists(sBackupFolder) Then
                    ErrorMessage("wpEnum_CloseFromNext", "Backup folder " & sBackupFolder & " doesn't exists")
                    Me.ComboBox1.Focus()
                    e.Page = Me.wpEnum
                    Return
                End If
            End If
            'backup selected user database
            Dim sconn As String = String.Empty
            ' The connection string is taken again from the engine named by sSQLServer. If none
            ' matches it stays empty and DbBackup fails to connect.
            For Each Sql As IDbEngine In lstSQL
                If Sql.GetDescription.Trim.ToLower = sSQLServer.ToLower Then
                    sconn = Sql.GetConnection
                    sPicture = Sql.GetDbPicture
                    nPicture = sPicture.Length
                    Exit For
                End If
            Next
            ' Any non-success code keeps the wizard here. DbBackup has already shown its own
            ' message.
            If DbBackup(sconn) <> RetCode.RET_SUCCESS Then
                Me.ListView1.Focus()
                e.Page = Me.wpEnum
                Return
            End If
            Dim SelUser As DbUser = RalvavanUsers(RalvavanUserChoice)
            Dim SelDbase As DBase = SelUser.DB
            ' Needed because DbBackup returns success even when a detach, the day folder or a copy
            ' failed.
            If SelDbase.IsBackuped Then
                LogWrite(LogEventType.Information, "Backup succesfully completed")
            Else
                ErrorMessage("wpEnum_CloseFromNext", "Couldn't backup RALVAVAN user database " & vbCrLf & SelDbase.Database)
                Me.ListView1.Focus()
                e.Page = Me.wpEnum
                Return
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same folder browser as the backup button, but for the import folder in TextBox2.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.FolderBrowserDialog1.Description = "Browse for database folder:"
        If IO.Directory.Exists(Me.TextBox2.Text.Trim) Then
            Me.FolderBrowserDialog1.SelectedPath = Me.TextBox2.Text.Trim
        End If

        If Me.FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
            Me.TextBox2.Text = Me.FolderBrowserDialog1.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Runs when the user leaves the import page. It checks the files in the import folder,
    ''' replaces the chosen user's database with them and attaches the result. Each failure points
    ''' the wizard back at wpBrowse.
    ''' </summary>
    Private Sub wpBrowse_CloseFromNext(ByVal sender As Object, ByVal e As Gui.Wizard.PageEventArgs) Handles wpBrowse.CloseFromNext
        sImportFolder = Me.TextBox2.Text.Trim()
        Dim sFolder As String = sImportFolder
        Dim DbConn As New SqlConnection
        'get folder to store database back
        If sFolder = String.Empty Then
            ' An empty import folder falls back to the current directory.
            sFolder = IO.Directory.GetCurrentDirectory()
        End If
        Dim DbFileList = New ArrayList
        Dim iCnt As Int32
        Dim Ext As String
        Dim sLdfExt As String = ".ldf"
        Dim sMdfExt As String = ".mdf"
        Try
            Dim DbBackupList As String()
            ' Only files whose names begin with pcsec are listed. The extension is checked below.
            DbBackupList = IO.Directory.GetFiles(sFolder, "pcsec*.*")
            If DbBackupList.Length = 0 Then
                ErrorMessage("wpBrowse_CloseFromNext", "Couldn't find backup RALVAVAN database!")
                Me.TextBox2.Focus()
                e.Page = Me.wpBrowse
                Return
            End If
            Dim sSearch As String = "pcsec"
            Dim iUserId As Int32 = -1
            Dim iSearch As Int32 = sSearch.Length
            Dim sItem As String
            For Each File As String In DbBackupList
                Dim filename As String = System.IO.Path.GetFileNameWithoutExtension(File)
                Ext = System.IO.Path.GetExtension(File).Trim.ToLower
                ' Only .mdf and .ldf files count, in any letter case. Others are logged and
                ' skipped, not rejected.
                If Ext <> sLdfExt And Ext <> sMdfExt Then
                    LogWrite(LogEventType.Information, "  Wrong DB file extension: '" & File & "'")
                    Continue For
                End If
                ' The id is the part before the first underscore. pcsec42_log.ldf gives filename
                ' pcsec42_log, then pcsec42, then 42 below.
                Dim sSub As String() = Split(filename, "_")
                Dim sFileId As String = sSub(0).Trim
                'Test length
                If Len(sFileId) <= iSearch Then
                    ErrorMessage("wpBrowse_CloseFromNext", "Wrong backup RALVAVAN database file name (length)!" & vbCrLf & filename)
                    Me.TextBox2.Focus()
                    e.Page = Me.wpBrowse
                    Return
                End If
                'Test filename
                sItem = sFileId.Substring(0, iSearch).Trim.ToLower()
                If sItem <> sSearch Then
                    ErrorMessage("wpBrowse_CloseFromNext", "Wrong backup RALVAVAN database file name (name)!" & vbCrLf & filename)
                    Me.TextBox2.Focus()
                    e.Page = Me.wpBrowse
                    Return
                End If
                ' Whatever follows the prefix must convert to an Int32, so pcsec42a fails with the
                ' number message.
                sItem = sFileId.Substring(iSearch).Trim()
                Dim iFileId As Integer
                Try
                    iFileId = System.Convert.ToInt32(sItem)
                Catch xcp As System.Exception
                    ErrorMessage("wpBrowse_CloseFromNext", "Wrong backup RALVAVAN database file name (number)!" & vbCrLf & filename)
                    Me.TextBox2.Focus()
                    e.Page = Me.wpBrowse
                    Return
                End Try
                ' The first valid file sets the id. Every later file must carry the same id, or
                ' the whole import is refused.
                If iUserId <> -1 Then
                    If iFileId <> iUserId Then
                        ErrorMessage("wpBrowse_CloseFromNext", "Wrong backup RALVAVAN database name (several Id)!" & vbCrLf & filename)
                        Me.TextBox2.Focus()
                        e.Page = Me.wpBrowse
                        Return
                    End If
                Else
                    iUserId = iFileId
                End If
                DbFileList.Add(File)
            Next
            ' Two valid files are needed, but their mix is not checked, so two .mdf files also
            ' pass.
            If DbFileList.Count < 2 Then
                ErrorMessage("wpBrowse_CloseFromNext", "Not enough files(" & DbFileList.Count.ToString() & ") for backup RALVAVAN database!")
                Me.TextBox2.Focus()
                e.Page = Me.wpBrowse
                Return
            End If
            ' Needs RalvavanUserChoice from the enum page. With -1 the lookup throws into the
            ' outer Catch.
            Dim SelUser As DbUser = RalvavanUsers(RalvavanUserChoice)
            Dim SameUserId As Boolean = IIf(iUserId = SelUser.UserId, True, False)
            Dim SelDbase As DBase = SelUser.DB
            'Importing database has another userid than current
            If Not SameUserId Then
                ' Files from another id can still be imported into the chosen user's database once
                ' the user agrees.
                Dim sAns As DialogResult = MsgBox("Do you import database with another UserId = " & SelUser.UserId.ToString() & "?", MsgBoxStyle.YesNo, "RALVAVAN import wizard")
                If sAns <> DialogResult.Yes Then
                    LogWrite(LogEventType.Information, "RALVAVAN database UserId(" & iUserId.ToString() & ") not equal UserId(" & SelUser.UserId.ToString() & ") - user cancel import")
                    Me.TextBox2.Focus()
                    e.Page = Me.wpBrowse
                    Return
                End If
            End If
            'get current connection of SQL server
            Dim sconn As String = String.Empty
            ' Finds the engine again only for its connection string. If none matches, the Open
            ' below fails with the connect message.
            For Each Sql As IDbEngine In lstSQL
                If Sql.GetDescription.Trim.ToLower = sSQLServer.ToLower Then
                    sconn = Sql.GetConnection
                    sSearch = Sql.GetDbPicture
                    nPicture = sSearch.Length
                    Exit For
                End If
            Next
            DbConn.ConnectionString = sconn
            Try
                DbConn.Open()
            Catch ex As Exception
                ErrorMessage("wpBrowse_CloseFromNext", "Can't connect to database " & sSQLServer)
                Me.TextBox2.Focus()
                e.Page = Me.wpBrowse
                Return
            End Try
            ' Sessions are killed on the same connection that detaches and attaches, and it is
            ' left in master.
            If KillSessions(DbConn, SelDbase) <> RetCode.RET_SUCCESS Then
                ErrorMessage("wpBrowse_CloseFromNext", "Couldn't kill users sessions before backup" & vbCrLf & "MS SQL database " & SelDbase.Database)
                e.Page = Me.wpBrowse
                Return
            End If
            Dim DbCommand = New SqlCommand(SelDbase.DetachScript, DbConn)
            Try
                DbCommand.ExecuteNonQuery()
                LogWrite(LogEventType.Information, "  Database " & SelDbase.Database & " detached")
                SelDbase.IsDetached = True
            Catch ex As Exception
                DbConn.Close()
                ErrorMessage("wpBrowse_CloseFromNext", "Can't detach database " & SelDbase.Database)
                LogWrite(LogEventType.Error, "wpBrowse_CloseFromNext: " & ex.Message)
                Me.TextBox2.Focus()
                e.Page = Me.wpBrowse
                Return
            End Try

            ' The files go into the folder of the current database's first file. Every DBase
            ' reached through RalvavanUsers has at least one file, so Files(0) exists.
            Dim Db_File As DBFile = CType((SelDbase.Files(0)), DBFile)
            Dim bError As Boolean = False
            ' The target folder is where the database's first file lives now.
            Dim sDbFolder As String = System.IO.Path.GetDirectoryName(Db_File.FileName)
            If Not sDbFolder.EndsWith("\") Then
                sDbFolder = sDbFolder & "\"
            End If
            ' Grows into sp_attach_db @dbname='name', @filename1='...', @filename2='...' with one
            ' entry per copied file.
            Dim DbHdr As String = "exec sp_attach_db @dbname='" & SelDbase.Database & "', "
            iCnt = 0
            For Each sFilename As String In DbFileList
                ' iCnt counts every listed file, including one that is not copied, so the
                ' @filename number is the file's position in DbFileList.
                iCnt = iCnt + 1
                Dim sfile As String
                sfile = sDbFolder & System.IO.Path.GetFileName(sFilename)
                ' The whole path is lowercased and the old id is swapped for the chosen user's id.
                ' Importing id 17 for user 42 turns ...\PCSec17_log.ldf into ...\pcsec42_log.ldf.
                ' With equal ids only the case changes.
                sfile = sfile.ToLower().Replace("pcsec" & iUserId.ToString(), "pcsec" & SelUser.UserId.ToString())
                'Directing database mdf and ldf files to database folder
                If sFilename.Trim.ToLower <> sfile.Trim.ToLower Then
                    If IO.File.Exists(sfile) Then
                        Try
                            IO.File.Delete(sfile)
                            LogWrite(LogEventType.Information, "  File '" & sfile & "' deleted")
                        Catch ex As Exception
                            bError = True
                            ErrorMessage("wpBrowse_CloseFromNext", "Can't delete database file " & sfile)
                            LogWrite(LogEventType.Error, "wpBrowse_CloseFromNext: " & ex.Message)
                            ' By this point the database is detached and earlier files may
                            ' already be replaced. This jump leads to a return after the
                            ' database is attached again on its own files.
                            GoTo EndOfCopy
                        End Try
                    End If
                    Try
                        IO.File.Copy(sFilename, sfile)
                        LogWrite(LogEventType.Information, "  Backup file '" & sFilename & "' restored as '" & sfile & "'")
                    Catch ex As Exception
                        bError = True
                        ErrorMessage("wpBrowse_CloseFromNext", "Can't copy database file " & sfile)
                        LogWrite(LogEventType.Error, "wpBrowse_CloseFromNext: " & ex.Message)
                        GoTo EndOfCopy
                    End Try
                    ' Single quotes in the path are doubled so the value stays inside its SQL
                    ' string literal.
                    DbHdr = DbHdr + String.Format("@filename{0}='{1}',", iCnt, sfile.Replace("'", "''"))
                End If
            Next
EndOfCopy:
            ' Drops the comma after the last file entry so the attach statement is valid.
            If DbHdr.EndsWith(",") Then
                DbHdr = DbHdr.Substring(0, DbHdr.Length - 1)
            End If
            ' On a delete or copy error the database is attached again with its own script instead
            ' of DbHdr.
            If bError Then
                Dim DbReattachCmd As New SqlCommand(SelDbase.AttachScript, DbConn)
                DbReattachCmd.ExecuteNonQuery()
                DbConn.Close()
                ErrorMessage("wpBrowse_CloseFromNext", "Couldn't set attach conditions for database " & SelDbase.Database)
                Me.TextBox2.Focus()
                e.Page = Me.wpBrowse
                Return
            End If
            'Attaching database
            Try
                ' The attach runs DbHdr, built above from the files just copied into the
                ' database folder.
                Dim DbAttachCmd As New SqlCommand(DbHdr, DbConn)
                DbAttachCmd.ExecuteNonQuery()
            Catch ex As Exception
                DbConn.Close()
                ErrorMessage("wpBrowse_CloseFromNext", "Can't attach database " & SelDbase.Database)
                Me.TextBox2.Focus()
                e.Page = Me.wpBrowse
                Return
            End Try
            ' Reached only after the attach built from DbHdr succeeded.
            LogWrite(LogEventType.Information, "  Database " & SelDbase.Database & " attached")
            Me.TextBox3.Text = "Successfully imported database " & SelDbase.Database
            ' When the ids differ, the result box also records the old and new id.
            If Not SameUserId Then
                Me.TextBox3.Text &= vbCrLf
                Me.TextBox3.Text &= String.Format("Imported database id {0} changed to {1}", iUserId, SelUser.UserId)
                LogWrite(LogEventType.Information, String.Format("  Imported database id {0} changed to {1}", iUserId, SelUser.UserId))
            End If
            LogWrite(LogEventType.Information, "Successfully imported database " & SelDbase.Database)
        Catch ex As Exception
            ErrorMessage("wpBrowse_CloseFromNext", ex.Message)
            Me.TextBox2.Focus()
            e.Page = Me.wpBrowse
        Finally
            ' Close on a connection that is already closed does nothing, so this is harmless after
            ' the earlier Close calls.
            DbConn.Close()
        End Try
    End Sub

End Class
