Imports VistaDB.Provider

''' <summary>
''' VistaDbEngine against a .vdb3 file made from schema/PCSecretary.sql in a temp folder.
''' </summary>
Public Class VistaDbEngineTests
    Private ReadOnly file As String
    Private ReadOnly errors As New List(Of String)

    Public Sub New()
        ' Each test instance gets its own file in a GUID-named temp folder, so tests never share a
        ' database.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "AppTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        file = Path.Combine(dir, "PCSecretary.vdb3")
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        While Not System.IO.File.Exists(Path.Combine(root, "schema", "PCSecretary.sql"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        End While
        ' The .vdb3 file is created by running the same schema script that the SQL Server tests
        ' load.
        SqlCore.TSqlBatch.RunScript(file, System.IO.File.ReadAllText(Path.Combine(root, "schema", "PCSecretary.sql")))
    End Sub

    Private Function NewEngine(ByVal connection As String) As VistaDbEngine
        Dim engine As New VistaDbEngine
        AddHandler engine.ErrorEvent, Sub(s As String, m As String) errors.Add(s & ": " & m)
        engine.SetConnection(connection)
        ' Errors are cleared after connecting, so assertions only see errors from later calls.
        ' This is also what leaves exactly one error in the bad-file test at 612.
        errors.Clear()
        Return engine
    End Function

    ''' <summary>
    ''' Each query opens its own connection to the file, apart from the engine's, so checks read
    ''' what the engine actually stored.
    ''' </summary>
    Private Function Scalar(ByVal sql As String) As Object
        Using con As New VistaDBConnection("Data Source=" & file)
            con.Open()
            Return New VistaDBCommand(sql, con).ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub SetConnection_TrueOnTheFileAndRecordsIt()
        Dim engine As New VistaDbEngine
        AddHandler engine.ErrorEvent, Sub(s As String, m As String) errors.Add(m)
        ' The quoted Data Source plus an extra Open Mode option must still give the bare path from
        ' GetDbFile, so the engine has to strip both quotes and options.
        Assert.True(engine.SetConnection("Data Source='" & file & "';Open Mode=NonexclusiveReadWrite"))
        Assert.Equal(file, engine.GetDbFile())
        Assert.Empty(errors)
    End Sub

    <Fact>
    Public Sub SetConnection_FalseWithErrorEventOnABadPath()
        Dim engine As New VistaDbEngine
        AddHandler engine.ErrorEvent, Sub(s As String, m As String) errors.Add(s)
        Dim missing As String = Path.Combine(Path.GetDirectoryName(file), "nowhere", "x.vdb3")
        ' The folder "nowhere" does not exist under the temp folder, so the open fails.
        Assert.False(engine.SetConnection("Data Source=" & missing))
        Assert.Equal("", engine.GetDbFile())
        Assert.Equal(New String() {"VistaEngine.SetConnection"}, errors.ToArray())
        ' After a failure GetDbFile is empty, while GetConnection still returns the string it was
        ' given. The error source is VistaEngine.SetConnection, without "Db".
        Assert.Equal("Data Source=" & missing, engine.GetConnection())
    End Sub

    <Fact>
    Public Sub SetPassword_RoundTripsHashAndHint_AndASecondCallUpdatesBothRows()
        Dim engine As VistaDbEngine = NewEngine("Data Source=" & file)
        ' The schema script leaves no hash row, so the first read gives "".
        Assert.Equal("", engine.GetPassword())
        Assert.True(engine.SetPassword("0c9669ec677a29edba9daea8a68227df", "first letter"))
        Assert.Equal("0c9669ec677a29edba9daea8a68227df", engine.GetPassword())
        Assert.Equal("first letter", engine.GetPasswordHint())

        Assert.True(engine.SetPassword("926bb8e6c62c823e63afbd414e9229a7", "second letter"))
        Assert.Equal("926bb8e6c62c823e63afbd414e9229a7", engine.GetPassword())
        Assert.Equal("second letter", engine.GetPasswordHint())
        ' Two rows after two calls shows the second SetPassword updated both rows instead of
        ' adding new ones.
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM Parameters")))
        Assert.Empty(errors)
    End Sub

    <Fact>
    Public Sub GetPassword_EmptyWithErrorEventWhenTheTableIsMissing()
        Dim engine As VistaDbEngine = NewEngine("Data Source=" & file)
        ' The table is dropped after the engine is connected. Unlike the SQL Server engine, which
        ' creates a missing Parameters table, this engine is expected to report an error. Only the
        ' source before the first colon is compared.
        Scalar("DROP TABLE Parameters")
        Assert.Equal("", engine.GetPassword())
        Assert.False(engine.SetPassword("h", "hint"))
        Assert.Equal(New String() {"VistaEngine.GetPasswordPhrase", "VistaEngine.SetPassword"}, errors.Select(Function(e) e.Split(":"c)(0)).ToArray())
    End Sub

    <Fact>
    Public Sub EnumUsers_FillsTheListInUserIdOrderAndReturnsItsCount()
        ' The ids go in out of order, with a NULL FirstName on 10 and a NULL LastName on 20, to
        ' check ordering and NULL-to-"" mapping.
        Scalar("INSERT INTO UserTable (UserID, Email, FirstName, LastName) VALUES (30, 'c@example.org', 'Cleo', 'Three') " &
               "INSERT INTO UserTable (UserID, Email, FirstName, LastName) VALUES (10, 'a@example.org', NULL, 'One') " &
               "INSERT INTO UserTable (UserID, Email, FirstName, LastName) VALUES (20, 'b@example.org', 'Bo', NULL)")
        Dim engine As VistaDbEngine = NewEngine("Data Source=" & file)
        Dim users As New ArrayList
        ' A non-DbUser entry is left in the list. The count of 3 and Cast(Of DbUser) then only
        ' pass if EnumUsers clears the list before filling it.
        users.Add("left over")

        Assert.Equal(3, engine.EnumUsers(users))
        Assert.Equal(New Long() {10, 20, 30}, users.Cast(Of DbUser).Select(Function(u) u.UserId).ToArray())
        Dim first As DbUser = CType(users(0), DbUser)
        Assert.Equal("a@example.org", first.Email)
        Assert.Equal("", first.FirstName)
        Assert.Equal("One", first.LastName)
        Assert.Equal("Bo", CType(users(1), DbUser).FirstName)
        Assert.Equal("", CType(users(1), DbUser).LastName)
        Assert.Empty(errors)
    End Sub

    <Fact>
    Public Sub EnumUsers_ReportsAFailureAndReturnsNone()
        ' The ".missing" suffix points at a file that does not exist. NewEngine clears the
        ' SetConnection error, so Single sees only the EnumUsers error.
        Dim engine As VistaDbEngine = NewEngine("Data Source=" & file & ".missing")
        Dim users As New ArrayList
        Assert.Equal(0, engine.EnumUsers(users))
        Assert.Equal("VistaEngine.EnumUsers", errors.Single().Split(":"c)(0))
    End Sub
End Class
