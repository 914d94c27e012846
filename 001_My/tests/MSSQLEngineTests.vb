''' <summary>
''' MSSQLEngine through SqlClient against the SQL Server stand-in (stubs/SqlServer), run in this process on a
''' free port with its own data folder, so that each test has its own PCSecretary database (the engine always
''' runs "USE PCSECRETARY").
''' </summary>
Public Class MSSQLEngineTests
    Implements IDisposable

    Private ReadOnly dir As String
    Private ReadOnly server As SqlServer.Server
    Private ReadOnly port As Integer
    Private ReadOnly errors As New List(Of String)

    Public Sub New()
        ' Each instance gets its own temp folder, named with a dash-free GUID, and Dispose deletes
        ' it with its contents.
        dir = Path.Combine(Path.GetTempPath(), "MSSQLEngineTests_" & Guid.NewGuid().ToString("N"))
        server = New SqlServer.Server(dir)
        ' Port 0 lets the server pick a free port. Every connection string uses the port that
        ' comes back. xUnit builds a new instance for each test, so each test starts a fresh
        ' server.
        port = server.Start(0)
        ' The database is created from master before any engine connects, because the engine runs
        ' USE PCSECRETARY.
        Run("master", "CREATE DATABASE [PCSecretary]")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' SqlClient keeps closed connections open in its pool. Clearing the pool first means the
        ' server is stopped and its folder deleted with no connection still holding on.
        SqlClient.SqlConnection.ClearAllPools()
        server.Stop()
        Directory.Delete(dir, True)
    End Sub

    Private Function ConnString(ByVal db As String) As String
        Return "Data Source=127.0.0.1," & port & ";Initial Catalog=" & db & ";User ID=sa;Password=pcsec;Connect Timeout=5"
    End Function

    ''' <summary>Runs each GO-separated batch of the script in db; returns the last batch's scalar.</summary>
    Private Function Run(ByVal db As String, ByVal script As String) As Object
        Dim result As Object = Nothing
        Using cn As New SqlClient.SqlConnection(ConnString(db))
            cn.Open()
            ' With Multiline, a batch only ends on a line that holds GO alone, in any case and
            ' with any surrounding whitespace. A GO inside a longer line does not split. Empty
            ' parts left by a leading or trailing GO are skipped, so the result is the scalar of
            ' the last non-empty batch, or Nothing for a blank script.
            For Each part As String In Text.RegularExpressions.Regex.Split(script, "^\s*GO\s*$", Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
                If part.Trim.Length > 0 Then result = New SqlClient.SqlCommand(part, cn).ExecuteScalar()
            Next
        End Using
        Return result
    End Function

    Private Function NewEngine(ByVal connection As String) As MSSQLEngine
        Dim engine As New MSSQLEngine
        ' Errors are stored as "source: message", so Assert.Empty shows the full text when an
        ' unexpected error appears.
        AddHandler engine.ErrorEvent, Sub(s As String, m As String) errors.Add(s & ": " & m)
        engine.SetConnection(connection)
        Return engine
    End Function

    <Fact>
    Public Sub SetConnection_TrueAgainstTheStandIn()
        Dim engine As New MSSQLEngine
        AddHandler engine.ErrorEvent, Sub(s As String, m As String) errors.Add(m)
        Assert.True(engine.SetConnection(ConnString("PCSecretary")))
        Assert.Equal(ConnString("PCSecretary"), engine.GetConnection())
        Assert.Empty(errors)
    End Sub

    <Fact>
    Public Sub SetConnection_FalseWithErrorEventOnAClosedPort()
        ' Binding a listener to port 0 and then stopping it yields a port nobody is listening on.
        ' The 3-second Connect Timeout keeps the failure short.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim closed As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Dim engine As New MSSQLEngine
        AddHandler engine.ErrorEvent, Sub(s As String, m As String) errors.Add(s)
        Assert.False(engine.SetConnection("Data Source=127.0.0.1," & closed & ";Initial Catalog=PCSecretary;User ID=sa;Password=pcsec;Connect Timeout=3"))
        ' Exactly one ErrorEvent is expected, and its source must be MSSQLEngine.SetConnection.
        Assert.Equal({"MSSQLEngine.SetConnection"}, errors.ToArray())
    End Sub

    <Fact>
    Public Sub GetPassword_CreatesParametersWhenAbsentAndReturnsEmpty()
        Dim engine As MSSQLEngine = NewEngine(ConnString("PCSecretary"))
        Assert.Equal("", engine.GetPassword())
        Assert.Empty(errors)
        ' The fresh database has no Parameters table, so this count proves that GetPassword
        ' created it as a user table.
        Assert.Equal(1, Convert.ToInt32(Run("PCSecretary", "select count(*) from dbo.sysobjects where id = object_id(N'[dbo].[Parameters]') and OBJECTPROPERTY(id, N'IsUserTable') = 1")))
        ' The unique index comes from the batch after the second GO of the creation script.
        Run("PCSecretary", "INSERT INTO Parameters ([Name], [Value]) VALUES('Hash', 'x')")
        ' The second Hash row must be rejected, which shows the unique index on Name exists.
        Assert.Throws(Of SqlClient.SqlException)(Sub() Run("PCSecretary", "INSERT INTO Parameters ([Name], [Value]) VALUES('Hash', 'y')"))
    End Sub

    <Fact>
    Public Sub SetPassword_ThenGetPasswordAndHintReadThemBack()
        Dim engine As MSSQLEngine = NewEngine(ConnString("PCSecretary"))
        Assert.True(engine.SetPassword("5F9706BFAF87B74CDA08AE7B830DC6D0", "the usual"))
        Assert.Equal("5F9706BFAF87B74CDA08AE7B830DC6D0", engine.GetPassword())
        Assert.Equal("the usual", engine.GetPasswordHint())
        ' A second call updates both rows instead of inserting.
        Assert.True(engine.SetPassword("0C9A8074F8640985DA6ABE73BA57ACCD", "a"))
        Assert.Equal("0C9A8074F8640985DA6ABE73BA57ACCD", engine.GetPassword())
        Assert.Equal("a", engine.GetPasswordHint())
        ' Two rows, the hash and the hint, must remain after the second SetPassword.
        Assert.Equal(2, Convert.ToInt32(Run("PCSecretary", "SELECT COUNT(*) FROM Parameters")))
        Assert.Empty(errors)
    End Sub

    <Fact>
    Public Sub EnumUsers_ListsUserTableInUserIdOrder()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test output folder until it reaches the folder that holds
        ' schema/PCSecretary.sql.
        While Not File.Exists(Path.Combine(root, "schema", "PCSecretary.sql"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Run("PCSecretary", File.ReadAllText(Path.Combine(root, "schema", "PCSecretary.sql")))
        ' UserID 7 is inserted before 3, so the order checked below comes from the engine, not
        ' from insert order. Ann's row has a NULL FirstName, which is expected back as "".
        Run("PCSecretary", "INSERT INTO UserTable (UserID, Email, FirstName, LastName) VALUES (7, 'b@example.com', NULL, 'Bee')" & vbCrLf &
            "INSERT INTO UserTable (UserID, Email, FirstName, LastName) VALUES (3, 'a@example.com', 'Ann', 'Ay')")
        Dim engine As MSSQLEngine = NewEngine(ConnString("PCSecretary"))
        Dim users As New ArrayList
        Assert.Equal(2, engine.EnumUsers(users))
        Dim first As DbUser = CType(users(0), DbUser)
        Dim second As DbUser = CType(users(1), DbUser)
        Assert.Equal({3L, 7L}, {first.UserId, second.UserId})
        Assert.Equal("Ann", first.FirstName)
        Assert.Equal("", second.FirstName)
        Assert.Equal("b@example.com", second.Email)
        Assert.Empty(errors)
    End Sub
End Class
