''' <summary>
''' The main window: the last report, and the backup run on the SQL Server stand-in.
''' </summary>
Public Class FormMainTests

    <Fact>
    Public Sub RefreshStatus_ShowsTheLastReportAndItsSuccess()
        NewRun()
        ' The report holds an info line, a warning, a success line and one line without the
        ' bracketed stamp and kind, so the three expected items mean the malformed line is
        ' skipped.
        File.WriteAllLines(FormMain.sReportName, {
            "[15.12.2026 02:30:00] [i] Ralvavan backup 2.5 started",
            "[15.12.2026 02:30:01] [!] KillSessions: Session 52 for database pcsec7 was killed",
            "[15.12.2026 02:30:05] [i] Backup succesfully completed",
            "not a report line"})
        Using f As New FormMain
            f.Show()
            Assert.Equal(3, f.ListView1.Items.Count)
            ' The item text is what follows the kind tag, and the stamp inside the first brackets
            ' becomes the second column.
            Assert.Equal("KillSessions: Session 52 for database pcsec7 was killed", f.ListView1.Items(1).Text)
            ' The [!] tag gives image 1; an [e] line gives 2 in the next test.
            Assert.Equal(1, f.ListView1.Items(1).ImageIndex)
            Assert.Equal("15.12.2026 02:30:01", f.ListView1.Items(1).SubItems(1).Text)
            ' A warning before the success line still leaves the run shown as successful.
            Assert.True(f.PictureBox1.Visible)
            Assert.False(f.PictureBox2.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub RefreshStatus_AnErrorLineAfterTheSuccessLineShowsErrors()
        NewRun()
        File.WriteAllLines(FormMain.sReportName, {
            "[15.12.2026 02:30:05] [i] Backup succesfully completed",
            "[15.12.2026 02:30:06] [e] Backup: Connect: refused"})
        Using f As New FormMain
            f.Show()
            ' An error after the success line turns the status to PictureBox2, so the outcome
            ' depends on what follows the success line and not only on its presence.
            Assert.Equal(2, f.ListView1.Items(1).ImageIndex)
            Assert.True(f.PictureBox2.Visible)
            Assert.False(f.PictureBox1.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub RefreshStatus_WithoutReportSaysSoAndShowsUnknown()
        NewRun()
        Using f As New FormMain
            f.Show()
            ' With no report file, one placeholder line and the unknown picture PictureBox3 are
            ' shown.
            Assert.Equal("Not found info about last backup", f.ListView1.Items(0).Text)
            Assert.True(f.PictureBox3.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub BackupItem_AfterTheLoginCopiesEachDatabaseAttachesItAgainAndShowsTheReport()
        Dim tmp As String = NewRun()
        SetAdminPassword("s3cret", "usual")
        Dim db As String = NewAccountDatabase()
        ' The server connection points at master, where databases are listed, and the destination
        ' ends with a separator; SaveSettings writes both under the settings name from NewRun.
        Main.m_Settings.sSQLServer = ConnString("master")
        Main.m_Settings.sBackupFolder = Path.Combine(tmp, "sql2000") & Path.DirectorySeparatorChar
        Main.m_Settings.SaveSettings()
        AddEngine("sql2000", ConnString("PCSecretary"), True)

        Using f As New FormMain, answers As New Answerer("s3cret")
            f.Show()
            ' MozItem2 starts the backup, and the Answerer gives the right password, so exactly
            ' one login and no message boxes are expected.
            ClickItem(f, f.MozItem2)
            Assert.Equal(1, answers.Logins)
            Assert.Empty(answers.Texts)
            Assert.True(f.PictureBox1.Visible)
            Assert.Contains(f.ListView1.Items.Cast(Of ListViewItem), Function(i) i.Text = "Backup: Database " & db & " attached")
        End Using
        ' The database is detached right after the form closes, before the file asserts, so a
        ' failing assert does not leave it for later runs.
        DropAccountDatabase(db)

        ' Each copy goes into a folder named after the database, an underscore and today's date as
        ' yyyy_MM_dd, holding the .mdf and the _log.ldf.
        Dim sDir As String = Path.Combine(tmp, "sql2000", db & "_" & Now.ToString("yyyy_MM_dd"))
        Assert.True(File.Exists(Path.Combine(sDir, db & ".mdf")))
        Assert.True(File.Exists(Path.Combine(sDir, db & "_log.ldf")))
        Dim saved As New BackupSettings
        saved.sSettingsName = Main.m_Settings.sSettingsName
        saved.ReadSettings(True, False)
        ' The run must also save today as the backup date.
        Assert.Equal(Now.Date, saved.dBackupDate.Date)
    End Sub

    <Fact>
    Public Sub BackupItem_ACancelStopsTheCopyAndTheDatabasesAreAttachedAgainUncounted()
        Dim tmp As String = NewRun()
        SetAdminPassword("s3cret", "usual")
        Dim db As String = NewAccountDatabase()
        ' Backed up after the cancel: it is detached, gets no copy and is attached again.
        Dim dbNext As String = NewAccountDatabase()
        ' A large log file keeps the copy going long enough to cancel it.
        Using fs As New FileStream(LogFileOf(db), FileMode.Open)
            fs.SetLength(256 * 1024 * 1024)
        End Using
        Main.m_Settings.sSQLServer = ConnString("master")
        Main.m_Settings.sBackupFolder = Path.Combine(tmp, "sql2000") & Path.DirectorySeparatorChar
        Main.m_Settings.SaveSettings()
        AddEngine("sql2000", ConnString("PCSecretary"), True)

        Using f As New FormMain, answers As New Answerer("s3cret")
            ' The Answerer closes the progress window once its label shows the log file's name
            ' followed by ": ", which happens while that file is being copied.
            answers.CancelProgressOn = db & "_log.ldf: "
            f.Show()
            ClickItem(f, f.MozItem2)
        End Using
        ' Attachment is read before both databases are dropped, and asserted only after the drops,
        ' so a failing assert still leaves the server clean.
        Dim bAttached As Boolean = DatabaseNames().Contains(db) AndAlso DatabaseNames().Contains(dbNext)
        DropAccountDatabase(db)
        DropAccountDatabase(dbNext)

        Dim sLog As String = File.ReadAllText(FormMain.sLogName)
        Assert.True(bAttached)
        ' The cancel is logged for the file in progress and again for the next database's .mdf,
        ' with no [e] line and no success line for the cancelled file or database.
        Assert.Contains("User cancel backup: " & db & "_log.ldf", sLog)
        Assert.Contains("User cancel backup: " & dbNext & ".mdf", sLog)
        Assert.DoesNotContain("[e]", sLog)
        Assert.DoesNotContain("File " & db & "_log.ldf successfully copied", sLog)
        Assert.DoesNotContain("Database " & db & " successfully backed up", sLog)
    End Sub

    <Fact>
    Public Sub Backup_AFailedCopyOrDatedFolderIsNotCountedAndTheDatabaseIsAttachedAgain()
        Dim tmp As String = NewRun()
        Dim db As String = NewAccountDatabase()
        Dim dbNoDir As String = NewAccountDatabase()
        Main.m_Settings.sSQLServer = ConnString("master")
        Main.m_Settings.sBackupFolder = Path.Combine(tmp, "sql2000") & Path.DirectorySeparatorChar
        Main.m_Settings.SaveSettings()
        ' No admin password is set and no Answerer runs here, so calling browBackupClick directly
        ' is expected to need no login or message box.
        AddEngine("sql2000", Main.m_Settings.sSQLServer, True)
        ' A folder where the copy of the data file should go makes that copy fail.
        Directory.CreateDirectory(Path.Combine(tmp, "sql2000", db & "_" & Now.ToString("yyyy_MM_dd"), db & ".mdf"))
        ' A file where the other database's dated folder should go makes that folder fail.
        File.WriteAllText(Path.Combine(tmp, "sql2000", dbNoDir & "_" & Now.ToString("yyyy_MM_dd")), "")

        Using f As New FormMain
            f.browBackupClick()
        End Using
        Dim bAttached As Boolean = DatabaseNames().Contains(db) AndAlso DatabaseNames().Contains(dbNoDir)
        DropAccountDatabase(db)
        DropAccountDatabase(dbNoDir)

        Dim sReport As String = File.ReadAllText(FormMain.sReportName)
        ' The failed .mdf copy gets no success lines, but the database is still reported as
        ' attached again.
        Assert.DoesNotContain("File " & db & ".mdf successfully copied", sReport)
        Assert.DoesNotContain("Database " & db & " successfully backed up", sReport)
        Assert.Contains("Database " & db & " attached", sReport)
        ' The dated folder that could not be made is reported on a "Backup: DBFolder: " line, and
        ' that database is attached again as well.
        Assert.Contains("Backup: DBFolder: ", sReport)
        Assert.Contains("Database " & dbNoDir & " attached", sReport)
        Assert.True(bAttached)
    End Sub

    ''' <summary>
    ''' Runs sp_helpfile in the database and returns the trimmed physical path from the third column
    ''' of the first file ending in _log.ldf, or "" when none does.
    ''' </summary>
    Private Function LogFileOf(ByVal db As String) As String
        Using conn As New Data.SqlClient.SqlConnection(ConnString(db))
            conn.Open()
            Using cmd As New Data.SqlClient.SqlCommand("exec sp_helpfile", conn), r As Data.SqlClient.SqlDataReader = cmd.ExecuteReader()
                While r.Read()
                    If r.GetString(2).Trim.EndsWith("_log.ldf") Then Return r.GetString(2).Trim
                End While
            End Using
        End Using
        Return ""
    End Function

    ''' <summary>
    ''' A click on a side-bar item: the side bar selects it and raises ItemClick.
    ''' </summary>
    Private Sub ClickItem(ByVal f As FormMain, ByVal item As Pabo.MozBar.MozItem)
        ' OnItemClicked is not public, so reflection on MozPane invokes it on the form's MozPane1
        ' with the item as its only argument.
        GetType(Pabo.MozBar.MozPane).GetMethod("OnItemClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
            .Invoke(f.MozPane1, {item})
    End Sub

End Class
