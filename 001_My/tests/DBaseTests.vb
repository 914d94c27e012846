''' <summary>
''' The attach and detach scripts that the backup programs send to SQL Server.
''' </summary>
Public Class DBaseTests

    ''' <summary>
    ''' Only the name, size and log flag are set here; Database is left empty so the test at 372 can
    ''' check that DBase.Add copies the database name onto each file.
    ''' </summary>
    Private Shared Function NewFile(ByVal name As String, ByVal size As Long, ByVal log As Boolean) As DBFile
        Dim f As New DBFile
        f.FileName = name
        f.FileSize = size
        f.Logfile = log
        Return f
    End Function

    <Fact>
    Public Sub Add_BuildsTheAttachScriptWithEveryFileAndSumsTheSize()
        ' Two files of 3145728 and 1048576 bytes give the expected DbSize of 4194304. The attach
        ' script is expected to number the files @filename1, @filename2 in the order they were
        ' added, joined by a comma with no space.
        Dim db As New DBase
        db.Database = "pcsec7"
        db.Add(NewFile("C:\Data\pcsec7.mdf", 3145728, False))
        db.Add(NewFile("C:\Data\pcsec7_log.ldf", 1048576, True))

        Assert.Equal("exec sp_attach_db @dbname='pcsec7', @filename1='C:\Data\pcsec7.mdf',@filename2='C:\Data\pcsec7_log.ldf'", db.AttachScript)
        Assert.Equal(4194304L, db.DbSize)
        Assert.Equal(2, db.Files.Count)
        Assert.Equal("pcsec7", CType(db.Files(1), DBFile).Database)
        Assert.True(CType(db.Files(1), DBFile).Logfile)
    End Sub

    <Fact>
    Public Sub Add_DoublesAQuoteInAFilePathSoTheScriptStaysOneLiteral()
        Dim db As New DBase
        db.Database = "pcsec7"
        ' The single quote in O'Brien must come out doubled in the script, so the whole path stays
        ' one T-SQL string literal.
        db.Add(NewFile("C:\Users\O'Brien\pcsec7.mdf", 1024, False))

        Assert.Equal("exec sp_attach_db @dbname='pcsec7', @filename1='C:\Users\O''Brien\pcsec7.mdf'", db.AttachScript)
    End Sub

    <Fact>
    Public Sub DatabaseSetter_BuildsTheDetachScript()
        Dim db As New DBase
        ' Setting only Database is expected to build the detach script at once, while the attach
        ' script stays empty until a file is added.
        db.Database = "pcsec12"
        Assert.Equal("exec sp_detach_db @dbname='pcsec12'", db.DetachScript)
        Assert.Equal("", db.AttachScript)
    End Sub
End Class
