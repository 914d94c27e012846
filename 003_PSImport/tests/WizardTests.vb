Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports PSImport
Imports Xunit

''' <summary>
''' The import wizard (FormMain) against the EnumDb and SQL Server stand-ins: page 1 lists the
''' accounts after the admin login, page 2 backs the chosen one up, page 3 imports database files
''' into it. The login dialog and the message boxes it opens are answered by a timer; what they
''' said is read from the log.
''' </summary>
Public Class WizardTests
    Implements IDisposable

    Private Const Password As String = "import-secret"
    Private ReadOnly tmp As String = Path.Combine(Path.GetTempPath(), "psimport-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly logFile As String
    Private ReadOnly conn As String
    ' Account A (the one imported into) and B (where the imported files come from): same number of digits.
    Private ReadOnly idA As Integer = 50000 + New Random().Next(40000)
    Private ReadOnly idB As Integer = idA + 1
    Private ReadOnly wizard As FormMain

    Public Sub New()
        Directory.CreateDirectory(tmp)
        logFile = Path.Combine(tmp, "psimport.log")
        Utilities.LogPath(logFile)
        ' The sql2005 engine as Main takes it from the service.
        Dim engine As DataRow
        Using ds As DataSet = New enumDb.Service().ElveTia()
            engine = ds.Tables(0).Select("Engine = 'sql2005'")(0)
        End Using
        conn = New SqlConnectionStringBuilder(engine("Connection").ToString()) With {.InitialCatalog = "master", .Pooling = False}.ConnectionString
        ' The PCSecretary database as the README makes it, when the server has none yet (before the
        ' engine connects to it: the client's pool holds on to a failed login).
        If Not Exec("master", "exec sp_databases").Rows.Cast(Of DataRow)().Any(Function(r) r(0).ToString().ToLower() = "pcsecretary") Then
            Exec("master", "CREATE DATABASE PCSecretary")
            Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            Do Until File.Exists(Path.Combine(dir.FullName, "schema/PCSecretary.sql"))
                dir = dir.Parent
            Loop
            For Each batch As String In Regex.Split(File.ReadAllText(Path.Combine(dir.FullName, "schema/PCSecretary.sql")), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                If batch.Trim() <> "" Then Exec("PCSecretary", batch)
            Next
        End If
        Dim q As New MSSQLEngine
        q.SetDescription(engine("Engine").ToString())
        q.SetDbPicture(engine("Prefix").ToString())
        q.SetConnection(engine("Connection").ToString())
        FormMain.lstSQL = New List(Of IDbEngine) From {q}
        Assert.True(FormMain.lstSQL(0).SetPassword(Utilities.MD5Hash2(Password), "the hint"))
        Exec("PCSecretary", "INSERT INTO UserTable (UserID, Email, FirstName, LastName) VALUES (@id, @mail, 'Ann', 'Import')", idA, "a" & idA & "@test.example")
        NewAccountDatabase(idA)
        wizard = New FormMain()
        wizard.Show()
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        wizard.Close()
        wizard.Dispose()
        Exec("PCSecretary", "DELETE FROM UserTable WHERE UserID = @id", idA)
        For Each id As Integer In {idA, idB}
            Try
                Dim files As String() = DatabaseFiles(id)
                Exec("master", "exec sp_detach_db @dbname='pcsec" & id & "'")
                Array.ForEach(files, AddressOf File.Delete)
            Catch ex As SqlException
            End Try
        Next
        Directory.Delete(tmp, True)
    End Sub

    <Fact>
    Public Sub Page1ListsTheAccountsAfterTheAdminLogin()
        NextPage()
        Assert.True(Find("wpEnum").Visible, File.ReadAllText(logFile))
        Dim row As ListViewItem = AccountRow(idA)
        Assert.Equal("a" & idA & "@test.example", row.SubItems(1).Text)
        Assert.Equal("Import", row.SubItems(3).Text)
    End Sub

    <Fact>
    Public Sub Page2BacksTheChosenAccountUpIntoADatedFolder()
        Dim backup As String = Directory.CreateDirectory(Path.Combine(tmp, "backup")).FullName
        NextPage()
        AccountRow(idA).Selected = True
        Find("TextBox4").Text = backup
        NextPage()
        Assert.True(Find("wpBrowse").Visible, File.ReadAllText(logFile))
        Dim day As String = Path.Combine(backup, "pcsec" & idA & Now.ToString("_yyyy_MM_dd"))
        Assert.Equal({"pcsec" & idA & ".mdf", "pcsec" & idA & "_log.ldf"},
                     Directory.GetFiles(day).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        ' Attached again afterwards.
        Assert.Equal(idA, Owner(idA))
    End Sub

    <Fact>
    Public Sub Page2AttachesTheAccountAgainWhenItsDatedFolderCannotBeMade()
        Dim backup As String = Directory.CreateDirectory(Path.Combine(tmp, "backup")).FullName
        ' A file where the dated folder should go.
        File.WriteAllText(Path.Combine(backup, "pcsec" & idA & Now.ToString("_yyyy_MM_dd")), "")
        NextPage()
        AccountRow(idA).Selected = True
        Find("TextBox4").Text = backup
        NextPage()
        Assert.True(Find("wpEnum").Visible)
        Assert.Equal(idA, Owner(idA))
    End Sub

    <Fact>
    Public Sub Page2KeepsThePageWithNoAccountSelected()
        NextPage()
        CType(Find("CheckBox1"), CheckBox).Checked = False
        For Each item As ListViewItem In CType(Find("ListView1"), ListView).Items
            item.Selected = False
        Next
        NextPage()
        Assert.True(Find("wpEnum").Visible)
        Assert.Contains("Select a user account", File.ReadAllText(logFile))
    End Sub

    <Fact>
    Public Sub Page3ImportsAnotherAccountsFilesIntoTheChosenAccount()
        ToPage3(FilesOfB())
        NextPage(DialogResult.Yes)
        Assert.True(Find("wpFinish").Visible, File.ReadAllText(logFile))
        Assert.Equal("Successfully imported database pcsec" & idA & vbCrLf &
                     String.Format("Imported database id {0} changed to {1}", idB, idA), Find("TextBox3").Text)
        Assert.Equal(idB, Owner(idA))
        Assert.Equal({"pcsec" & idA & ".mdf", "pcsec" & idA & "_1.ldf"},
                     DatabaseFiles(idA).Select(Function(f) Path.GetFileName(f).ToLower()).OrderBy(Function(f) f))
    End Sub

    <Fact>
    Public Sub Page3AttachesTheAccountAgainWhenAFileCannotBeCopied()
        Dim import As String = FilesOfB()
        ' A folder where the copy of the log file should go, beside the account's database files;
        ' Mono copies into a folder, so the folder holds a file of the copied name.
        Dim blocker As String = Directory.CreateDirectory(Path.Combine(Path.GetDirectoryName(DatabaseFiles(idA)(0)), "pcsec" & idA & "_1.ldf")).FullName
        File.WriteAllText(Path.Combine(blocker, "pcsec" & idB & "_1.ldf"), "")
        Try
            ToPage3(import)
            NextPage(DialogResult.Yes)
            Assert.True(Find("wpBrowse").Visible)
            Assert.Contains("Can't copy database file", File.ReadAllText(logFile))
            Assert.NotEmpty(DatabaseFiles(idA))
        Finally
            Directory.Delete(blocker, True)
        End Try
    End Sub

    <Fact>
    Public Sub Page3RefusesFilesOfSeveralAccounts()
        Page3Refuses("(several Id)", "pcsec" & idA & ".mdf", "pcsec" & (idA + 7) & "_log.ldf")
    End Sub

    <Fact>
    Public Sub Page3RefusesASingleFile()
        Page3Refuses("Not enough files(1)", "pcsec" & idA & ".mdf", "pcsec" & idA & ".txt")
    End Sub

    ''' <summary>
    ''' Page 3 with a folder holding the named files stays, with the message, and leaves the
    ''' account's database as it was.
    ''' </summary>
    Private Sub Page3Refuses(ByVal message As String, ByVal ParamArray names() As String)
        Dim import As String = Directory.CreateDirectory(Path.Combine(tmp, "import")).FullName
        For Each name As String In names
            File.WriteAllText(Path.Combine(import, name), "x")
        Next
        ToPage3(import)
        NextPage(DialogResult.OK)
        Assert.True(Find("wpBrowse").Visible)
        Assert.Contains(message, File.ReadAllText(logFile))
        Assert.Equal(idA, Owner(idA))
    End Sub

    ''' <summary>
    ''' Account B's database files, taken off the server into the import folder, with a log file
    ''' named otherwise than A's; returns that folder.
    ''' </summary>
    Private Function FilesOfB() As String
        NewAccountDatabase(idB)
        Dim files As String() = DatabaseFiles(idB)
        Exec("master", "exec sp_detach_db @dbname='pcsec" & idB & "'")
        Dim import As String = Directory.CreateDirectory(Path.Combine(tmp, "import")).FullName
        For Each f As String In files
            File.Move(f, Path.Combine(import, Path.GetFileName(f).Replace("_log", "_1")))
        Next
        Return import
    End Function

    ''' <summary>Page 1 and 2 (account A, no backup) to page 3 with the import folder filled in.</summary>
    Private Sub ToPage3(ByVal folder As String)
        NextPage()
        AccountRow(idA).Selected = True
        CType(Find("CheckBox1"), CheckBox).Checked = False
        NextPage()
        Assert.True(Find("wpBrowse").Visible, File.ReadAllText(logFile))
        Find("TextBox2").Text = folder
    End Sub

    ''' <summary>
    ''' Clicks the wizard's Next. The admin login gets the password, and every message box
    ''' the given answer.
    ''' </summary>
    Private Sub NextPage(Optional ByVal answer As DialogResult = DialogResult.OK)
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   t.Stop()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       If TypeOf f Is FormLogin Then
                                           f.Controls.Find("PasswordTextBox", True)(0).Text = Password
                                           CType(f.Controls.Find("OK", True)(0), Button).PerformClick()
                                       ElseIf f.Modal Then
                                           f.DialogResult = answer
                                       End If
                                   Next
                                   t.Start()
                               End Sub
            t.Start()
            CType(Find("btnNext"), Button).PerformClick()
        End Using
        Application.DoEvents()
    End Sub

    Private Function Find(ByVal name As String) As Control
        Return wizard.Controls.Find(name, True)(0)
    End Function

    Private Function AccountRow(ByVal id As Integer) As ListViewItem
        Return CType(Find("ListView1"), ListView).Items.Cast(Of ListViewItem)().Single(Function(i) i.Text = id.ToString())
    End Function

    ''' <summary>A database pcsec&lt;id&gt; whose table Marker holds the id.</summary>
    Private Sub NewAccountDatabase(ByVal id As Integer)
        Exec("master", "CREATE DATABASE pcsec" & id)
        Exec("pcsec" & id, "CREATE TABLE Marker (Owner int)")
        Exec("pcsec" & id, "INSERT INTO Marker (Owner) VALUES (@id)", id)
    End Sub

    Private Function Owner(ByVal id As Integer) As Integer
        Return CInt(Exec("pcsec" & id, "SELECT Owner FROM Marker").Rows(0)(0))
    End Function

    Private Function DatabaseFiles(ByVal id As Integer) As String()
        Return Exec("pcsec" & id, "exec sp_helpfile").Rows.Cast(Of DataRow)().Select(Function(r) r(2).ToString().Trim()).ToArray()
    End Function

    ''' <summary>Runs sql in database db; the arguments are @id and @mail in that order.</summary>
    Private Function Exec(ByVal db As String, ByVal sql As String, ByVal ParamArray args() As Object) As DataTable
        Using cn As New SqlConnection(conn)
            cn.Open()
            Using use As New SqlCommand("use [" & db & "]", cn)
                use.ExecuteNonQuery()
            End Using
            Using cmd As New SqlCommand(sql, cn)
                Dim names As String() = {"@id", "@mail"}
                For i As Integer = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue(names(i), args(i))
                Next
                Dim t As New DataTable
                Using r As SqlDataReader = cmd.ExecuteReader()
                    t.Load(r)
                End Using
                Return t
            End Using
        End Using
    End Function

End Class
