''' <summary>
''' The Setup dialog and the admin login.
''' </summary>
Public Class DialogTests

    <Fact>
    Public Sub OptionsOK_SavesTheChosenDaysTimeAndEngine()
        Dim tmp As String = NewRun()
        ' Both engines start unused, with sql2000 at index 0 and vistadb at index 1. Those are the
        ' indexes the asserts read back from lstWebSQL and lstSQL, so ticking row 1 is the only
        ' change the dialog sees.
        AddEngine("sql2000", ConnString("PCSecretary"), False)
        AddEngine("vistadb", "Data Source=" & Path.Combine(tmp, "pcsecretary.vdb3"), False)

        Using f As New FormOptions
            f.Show()
            ' With only CheckBox2 and CheckBox4 ticked, the expected days value is
            ' "Monday;Wednesday": two names joined by one semicolon with no trailing separator.
            f.CheckBox2.Checked = True
            f.CheckBox4.Checked = True
            ' Only the time of day from the picker is expected back, with two-digit fields, so 7,
            ' 5, 9 becomes "07:05:09".
            f.DateTimePicker1.Value = New Date(2026, 12, 15, 7, 5, 9)
            f.CheckedListBox1.SetItemChecked(1, True)
            f.Button4.PerformClick()
            Assert.Equal(DialogResult.OK, f.DialogResult)
        End Using

        ' A separate BackupSettings reads the file under the same settings name, so the asserts
        ' check what OK saved rather than the in-memory Main.m_Settings.
        Dim saved As New BackupSettings
        saved.sSettingsName = Main.m_Settings.sSettingsName
        saved.ReadSettings(True, False)
        Assert.Equal("Monday;Wednesday", saved.sBackupDays)
        Assert.Equal("07:05:09", saved.sBackupTime)
        ' The ticked vistadb row's connection goes to sVistaServer, while sSQLServer stays empty
        ' because the sql2000 row was left unticked.
        Assert.Equal(FormMain.lstWebSQL(1).sConnection, saved.sVistaServer)
        Assert.Equal("", saved.sSQLServer)
        ' The vistadb backup folder is the backup root set by NewRun plus the engine name, with a
        ' trailing separator, and OK must also create it.
        Assert.Equal(Path.Combine(tmp, "vistadb") & Path.DirectorySeparatorChar, saved.sBackupVistaFolder)
        Assert.True(Directory.Exists(saved.sBackupVistaFolder))
        ' The tick is expected on the engine object at the same index too, not only in the
        ' settings.
        Assert.True(FormMain.lstSQL(1).GetUsed())
    End Sub

    <Fact>
    Public Sub OptionsOK_AfterBrowseTakesTheNewBackupRoot()
        Dim tmp As String = NewRun()
        AddEngine("vistadb", "Data Source=" & Path.Combine(tmp, "pcsecretary.vdb3"), True)
        ' The vistadb connection is already in the settings, so the engine counts as in use before
        ' the dialog opens.
        Main.m_Settings.sVistaServer = FormMain.lstWebSQL(0).sConnection
        Dim root As String = Directory.CreateDirectory(Path.Combine(tmp, "root")).FullName
        ' The stored path is read before anything changes it, so the Finally block can restore it
        ' even when an assert fails.
        Dim sStored As String = Utilities.GetSQLBackupPath()

        Try
            Using f As New FormOptions, answers As New Answerer()
                f.Show()
                f.CheckBox2.Checked = True
                ' The folder typed in, then confirmed in the folder dialog (its OK by the answerer).
                f.TextBox1.Text = root
                f.Button1.PerformClick()
                f.Button4.PerformClick()
                Assert.Equal(DialogResult.OK, f.DialogResult)
            End Using
            ' OK puts the chosen root both into the shared sBackupSQL and into the stored backup
            ' path.
            Assert.Equal(root, FormMain.sBackupSQL)
            Assert.Equal(root, Utilities.GetSQLBackupPath())
        Finally
            Utilities.SetSQLBackupPath(sStored)
        End Try
        ' This runs after the restore, so it shows the vistadb folder was derived from the new
        ' root at OK time and kept in the settings.
        Assert.Equal(Path.Combine(root, "vistadb") & Path.DirectorySeparatorChar, Main.m_Settings.sBackupVistaFolder)
        Assert.True(Directory.Exists(Main.m_Settings.sBackupVistaFolder))
    End Sub

    <Fact>
    Public Sub OptionsTickingASqlEngine_ACancelledLoginUndoesTheTick()
        NewRun()
        ' The Answerer below gets no password, so its answer to the login is an empty password
        ' against the stored one.
        SetAdminPassword("s3cret", "usual")
        AddEngine("sql2000", ConnString("PCSecretary"), False)

        Using f As New FormOptions, answers As New Answerer()
            f.Show()
            ' The check handler runs inside SetItemChecked, so the login has already been refused
            ' and cancelled when the next line runs.
            f.CheckedListBox1.SetItemChecked(0, True)
            ' The empty password is refused; the test then closes the login like its Cancel.
            Assert.Contains("Wrong password" & Environment.NewLine & "Please try again", answers.Texts)
            ' The cancelled login must leave the row unticked and no backup folder in the
            ' settings.
            Assert.False(f.CheckedListBox1.GetItemChecked(0))
            Assert.Equal("", Main.m_Settings.sBackupFolder)
        End Using
    End Sub

    <Fact>
    Public Sub Login_AcceptsTheRightPassword()
        NewRun()
        SetAdminPassword("s3cret", "usual")
        AddEngine("sql2000", ConnString("PCSecretary"), True)
        ' FormLogin.sSQLServer names the engine whose stored password is checked; here it is the
        ' only registered engine.
        FormLogin.sSQLServer = "sql2000"

        Using f As New FormLogin
            f.Show()
            f.PasswordTextBox.Text = "s3cret"
            f.OK.PerformClick()
            Assert.Equal(DialogResult.OK, f.DialogResult)
        End Using
    End Sub

    <Fact>
    Public Sub Login_RefusesAWrongPasswordAndShowsTheHint()
        NewRun()
        SetAdminPassword("s3cret", "usual")
        AddEngine("sql2000", ConnString("PCSecretary"), True)
        FormLogin.sSQLServer = "sql2000"

        Using f As New FormLogin, answers As New Answerer()
            f.Show()
            f.PasswordTextBox.Text = "secret"
            f.OK.PerformClick()
            ' A wrong password gives no result and keeps the dialog open, so the user can try
            ' again.
            Assert.Equal(DialogResult.None, f.DialogResult)
            Assert.True(f.Visible)
            ' LinkLabel1_Click is not public, so reflection invokes it to show the hint.
            f.GetType().GetMethod("LinkLabel1_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {f.LinkLabel1, EventArgs.Empty})
            ' The order is exact: the refusal message first, then the hint stored by
            ' SetAdminPassword.
            Assert.Equal({"Wrong password" & Environment.NewLine & "Please try again", "The password hint is:" & Environment.NewLine & "usual"}, answers.Texts)
        End Using
    End Sub

    <Fact>
    Public Sub Login_WithoutAStoredPasswordSendsToTheAccountToolAndCancels()
        NewRun()
        AddEngine("sql2000", ConnString("PCSecretary"), True)
        ' The engine named here is not in lstSQL, and the test expects that to be handled as
        ' having no stored password.
        FormLogin.sSQLServer = "sql2005"

        Using f As New FormLogin, answers As New Answerer()
            f.Show()
            ' The dialog cancels itself while showing, before any password is typed, with exactly
            ' one message pointing to Manage Accounts.
            Assert.Equal(DialogResult.Cancel, f.DialogResult)
            Assert.Contains("Manage Accounts", answers.Texts.Single())
        End Using
    End Sub

End Class
