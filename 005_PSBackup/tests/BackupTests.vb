Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Data.SqlClient
Imports Xunit

''' <summary>
''' PSBackup.exe run as its users run it: a copy in a temp folder (HOME there too, so the stored paths
''' and My Documents are the test's own), against a SQL Server stand-in of the test's own
''' (stubs/SqlServer on a free loopback port), VistaDB files the test builds, and the EnumDb stand-in.
''' </summary>
Public Class BackupTests
    Implements IDisposable

    ''' <summary>
    ''' Per-test root folder, used as HOME and as the working directory of every run; the uploaded
    ''' results, backup root and server data all live under it, and Dispose deletes it.
    ''' </summary>
    Private ReadOnly sDir As String
    ''' <summary>
    ''' The program runs from this copy of the build output, so settings it keeps beside its exe
    ''' belong to this test alone.
    ''' </summary>
    Private ReadOnly sProg As String
    ''' <summary>
    ''' Date part of the dated backup folder names: four-digit year, two-digit month and day joined
    ''' by underscores, appended to "&lt;db&gt;_".
    ''' </summary>
    Private ReadOnly sStamp As String = Now.ToString("yyyy_MM_dd")
    ''' <summary>
    ''' Server process from the latest StartSqlServer call; Dispose kills it.
    ''' </summary>
    Private oServer As Process
    ''' <summary>
    ''' Fixed old backup date written by NewSettings: failing runs must leave it as is, and
    ''' successful runs replace it with today.
    ''' </summary>
    Private Shared ReadOnly dOld As New Date(2000, 1, 1)

    Public Sub New()
        ' A GUID in "N" format is 32 hex digits with no dashes, so tests running in parallel never
        ' share a folder.
        sDir = Path.Combine(Path.GetTempPath(), "psbackuptest" & Guid.NewGuid().ToString("N"))
        sProg = Path.Combine(sDir, "prog")
        Directory.CreateDirectory(sProg)
        Dim sBin As String = Path.GetDirectoryName(GetType(BackupTests).Assembly.Location)
        ' Copies every file of the test's bin folder, so the program and all its assemblies sit
        ' together in sProg.
        For Each sFile As String In Directory.GetFiles(sBin)
            File.Copy(sFile, Path.Combine(sProg, Path.GetFileName(sFile)))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is killed first so its data files are no longer held open when the folder is
        ' deleted.
        If oServer IsNot Nothing AndAlso Not oServer.HasExited Then oServer.Kill()
        ' A failed delete is ignored so cleanup never hides the test's own result.
        Try
            Directory.Delete(sDir, True)
        Catch ex As Exception
        End Try
    End Sub

    <Fact>
    Public Sub BackupRunCopiesSqlDatabasesAndAttachesThemAgain()
        ' Both names match pcsec*, the only databases the program treats as account databases.
        Dim sConn As String = StartSqlServer("pcsec7", "pcsec8")
        Dim s As BackupSettings = NewSettings()
        s.sSQLServer = sConn
        s.SaveSettings()

        ' No arguments means a plain backup run.
        Dim sOut As String = RunBackup("")

        For Each sDb As String In {"pcsec7", "pcsec8"}
            ' Expected layout: <root>\sql2000\<db>_<stamp>\ holding the .mdf and the _log.ldf
            ' file.
            Dim sCopy As String = Path.Combine(sDir, "backup", "sql2000", sDb & "_" & sStamp)
            Assert.True(File.Exists(Path.Combine(sCopy, sDb & ".mdf")), sOut)
            Assert.True(File.Exists(Path.Combine(sCopy, sDb & "_log.ldf")), sOut)
        Next
        Assert.True(sOut.Contains("Backup succesfully completed"), sOut)
        ' The same list as before the run shows each database was detached for the copy and
        ' attached again.
        Assert.Equal({"master", "pcsec7", "pcsec8"}, Databases(sConn))
        ' Re-reads the file the program wrote; a successful run moves the date from dOld to today.
        s.ReadSettings(True, False)
        Assert.Equal(Today, s.dBackupDate.Date)
    End Sub

    <Fact>
    Public Sub BackupRunCopiesVistaDbFiles()
        Dim sVista As String = Path.Combine(sDir, "vista")
        Directory.CreateDirectory(sVista)
        Dim sMain As String = Path.Combine(sVista, "pcsecretary.vdb3")
        ' The user IDs 3 and 4 in the main file match the pcsec3 and pcsec4 files made next, and
        ' all three files must be copied.
        SqlCore.TSqlBatch.RunScript(sMain, "CREATE TABLE UserTable (UserID bigint, Email varchar(100), FirstName varchar(50), LastName varchar(50))" & vbLf & "GO" & vbLf &
            "INSERT INTO UserTable (UserID, Email) VALUES (3, 'three@example.com')" & vbLf & "INSERT INTO UserTable (UserID, Email) VALUES (4, 'four@example.com')")
        For Each sId As String In {"3", "4"}
            SqlCore.TSqlBatch.RunScript(Path.Combine(sVista, "pcsec" & sId & ".vdb3"), "CREATE TABLE GlobalID (ID int)")
        Next
        Dim s As BackupSettings = NewSettings()
        s.sVistaServer = "Data Source=" & sMain
        s.SaveSettings()

        Dim sOut As String = RunBackup("")

        For Each sDb As String In {"pcsecretary", "pcsec3", "pcsec4"}
            Assert.True(File.Exists(Path.Combine(sDir, "backup", "VistaDb", sDb & "_" & sStamp, sDb & ".vdb3")), sOut)
        Next
        Assert.True(sOut.Contains("Backup succesfully completed"), sOut)
    End Sub

    <Fact>
    Public Sub InstallWritesTheEnginesOfTheServiceIntoTheSettings()
        Dim sEngines As String = Environment.GetEnvironmentVariable("ENUMDB_SETTINGS")
        Assert.False(String.IsNullOrEmpty(sEngines), "the EnumDb stand-in is not started (stubs/EnumDb/ci-start.sh)")

        Dim sOut As String = RunBackup("-install")

        Dim s As New BackupSettings
        ' With -install the settings are found under HOME (sDir), not beside the exe as
        ' NewSettings places them.
        s.sSettingsName = Path.Combine(sDir, "Ralvavan Saved Files", "Settings", s.sSettingsName)
        s.ReadSettings(True, False)
        For Each sLine As String In File.ReadAllLines(sEngines)
            If sLine.StartsWith("#") OrElse sLine.Trim = "" Then Continue For
            ' Each line is split on "|": field 0 is the engine and the connection string runs from
            ' field 3 on, joined again because it may itself hold "|". For example
            ' "sql2000|a|b|Data Source=x" gives "Data Source=x".
            Dim f() As String = sLine.Split("|"c)
            Dim sConn As String = String.Join("|", f.Skip(3))
            Select Case f(0)
                Case "sql2000" : Assert.Equal(sConn, s.sSQLServer)
                Case "sql2005" : Assert.Equal(sConn, s.sSQL2005Server)
                Case "vistadb" : Assert.Equal(sConn, s.sVistaServer)
            End Select
        Next
        ' Install sets the last backup date to a week back.
        Assert.Equal(Today.AddDays(-7), s.dBackupDate.Date)
        Assert.Contains("Initial settings succesfully filled", sOut)
        Assert.DoesNotContain("Backup succesfully completed", sOut)
    End Sub

    <Fact>
    Public Sub DatedFolderThatCannotBeMadeFailsTheRunAndLeavesTheDatabaseAttached()
        Dim sConn As String = StartSqlServer("pcsec7")
        Dim s As BackupSettings = NewSettings()
        s.sSQLServer = sConn
        s.SaveSettings()
        ' A file where the database's dated folder should go.
        Directory.CreateDirectory(Path.Combine(sDir, "backup", "sql2000"))
        ' A plain file holding the dated folder's name makes creating that folder fail.
        File.WriteAllText(Path.Combine(sDir, "backup", "sql2000", "pcsec7_" & sStamp), "")

        Dim sOut As String = RunBackup("")

        Assert.Contains("Backup: DBFolder:", sOut)
        Assert.DoesNotContain("Backup succesfully completed", sOut)
        ' Still listed after the failed run, so the database was attached again or never detached.
        Assert.Equal({"master", "pcsec7"}, Databases(sConn))
    End Sub

    <Fact>
    Public Sub ServerThatCannotBeReachedFailsTheRunAndKeepsTheLastBackupDate()
        Dim s As BackupSettings = NewSettings()
        ' The port was just released by FreePort, so nothing listens there; the 3-second timeout
        ' keeps the failing run short.
        s.sSQLServer = "Data Source=127.0.0.1," & FreePort() & ";Initial Catalog=master;User ID=sa;Password=pcsec;Connect Timeout=3"
        s.SaveSettings()

        Dim sOut As String = RunBackup("")

        Assert.Contains("Backup: Connect:", sOut)
        Assert.DoesNotContain("Backup succesfully completed", sOut)
        s.ReadSettings(True, False)
        ' Compared in full, time included, so any write of the date would show.
        Assert.Equal(dOld, s.dBackupDate)
    End Sub

    <Fact>
    Public Sub ServerWithoutAccountDatabasesIsNoFailure()
        Dim s As BackupSettings = NewSettings()
        ' No names given, so the server holds only master.
        s.sSQLServer = StartSqlServer()
        s.SaveSettings()

        Dim sOut As String = RunBackup("")

        Assert.Contains("Not found any ralvavan database (pcsec*)!", sOut)
        Assert.True(sOut.Contains("Backup succesfully completed"), sOut)
    End Sub

    <Fact>
    Public Sub OpenSessionOnTheDatabaseIsKilledBeforeTheDetach()
        Dim sConn As String = StartSqlServer("pcsec9")
        Dim s As BackupSettings = NewSettings()
        s.sSQLServer = sConn
        s.SaveSettings()
        ' Pooling=false ties this connection to one real server session that stays open through
        ' the whole run.
        Using other As New SqlConnection(sConn & ";Pooling=false")
            other.Open()
            Dim oCmd As New SqlCommand("use pcsec9", other)
            oCmd.ExecuteNonQuery()
            oCmd.CommandText = "select @@spid"
            ' The session id is what the program must report killing.
            Dim spid As Integer = Convert.ToInt32(oCmd.ExecuteScalar())

            Dim sOut As String = RunBackup("")

            Assert.Contains("Session " & spid & " for database pcsec9 was killed", sOut)
            Assert.True(File.Exists(Path.Combine(sDir, "backup", "sql2000", "pcsec9_" & sStamp, "pcsec9.mdf")), sOut)
            Assert.True(sOut.Contains("Backup succesfully completed"), sOut)
        End Using
    End Sub

    <Fact>
    Public Sub SecondRunWhileOneRunsClaimsNoSuccessAndWritesNoSettings()
        ' The first run hangs on a server that takes the connection and never answers.
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        ' Port 0 lets the system choose a free port; the listener never accepts, so connections
        ' pend with no answer.
        silent.Start()
        Dim s As BackupSettings = NewSettings()
        ' The 60-second timeout keeps the first run waiting on this server while the second one
        ' starts.
        s.sSQLServer = "Data Source=127.0.0.1," & CType(silent.LocalEndpoint, IPEndPoint).Port & ";Initial Catalog=master;User ID=sa;Password=pcsec;Connect Timeout=60"
        s.SaveSettings()
        Dim sOut As String
        Using first As Process = StartBackup("")
            ' Waits up to 300 × 100 ms = 30 s until the first run's connection is pending, proof
            ' it has reached the server step.
            For i As Integer = 1 To 300
                If silent.Pending() Then Exit For
                Threading.Thread.Sleep(100)
            Next
            sOut = RunBackup("")
            ' The first run is killed, so it also writes neither success nor settings.
            first.Kill()
        End Using
        silent.Stop()

        Assert.Contains("Ralvavan backup already running", sOut)
        Assert.DoesNotContain("Backup succesfully completed", sOut)
        ' The second run must not leave this config file in the working folder.
        Assert.False(File.Exists(Path.Combine(sDir, "PSBSrv.exe.config")))
        s.ReadSettings(True, False)
        Assert.Equal(dOld, s.dBackupDate)
    End Sub

#Region "Helpers"
    ''' <summary>
    ''' Settings where the program looks with no stored path (beside the exe), backup root in the test folder.
    ''' </summary>
    Private Function NewSettings() As BackupSettings
        Dim s As New BackupSettings
        Dim sFolder As String = Path.Combine(sProg, "Ralvavan Saved Files", "Settings")
        Directory.CreateDirectory(sFolder)
        ' sSettingsName starts as a bare file name; prefixing the folder makes SaveSettings write
        ' where the program looks.
        s.sSettingsName = Path.Combine(sFolder, s.sSettingsName)
        s.sSQLBackupRootFolder = Path.Combine(sDir, "backup")
        s.dBackupDate = dOld
        Return s
    End Function

    Private Function RunBackup(ByVal sArgs As String) As String
        Using p As Process = StartBackup(sArgs)
            ' Output is read to the end before waiting, so a full output pipe cannot block the
            ' child while the test waits on it.
            Dim sOut As String = p.StandardOutput.ReadToEnd()
            ' Fails the test if the run takes over 120000 ms (two minutes).
            Assert.True(p.WaitForExit(120000))
            Return sOut
        End Using
    End Function

    Private Function StartBackup(ByVal sArgs As String) As Process
        ' The exe path is quoted so a temp path with spaces stays one argument.
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(sProg, "PSBackup.exe") & """ " & sArgs)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.WorkingDirectory = sDir
        ' HOME is the test folder, so My Documents and any stored paths resolve inside it.
        psi.EnvironmentVariables("HOME") = sDir
        ' MONO_IOMAP=all makes Mono ignore case and accept backslashes in file paths.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(psi)
    End Function

    ''' <summary>
    ''' Makes the databases in a data folder and serves it; returns the connection string.
    ''' </summary>
    Private Function StartSqlServer(ByVal ParamArray databases() As String) As String
        Dim sData As String = Path.Combine(sDir, "data")
        ' The server executable is found four folders above the test's bin folder.
        Dim sExe As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(BackupTests).Assembly.Location), "../../../../stubs/SqlServer/bin/Debug/SqlServer.exe"))
        For Each sDb As String In databases
            ' Runs the server in exec mode on the data folder for one database, with the script
            ' fed over standard input.
            Dim psi As New ProcessStartInfo("mono", String.Format("""{0}"" exec ""{1}"" {2} -", sExe, sData, sDb))
            psi.UseShellExecute = False
            psi.RedirectStandardInput = True
            Using p As Process = Process.Start(psi)
                ' Each database gets a GlobalID table; closing stdin ends the script.
                p.StandardInput.Write("CREATE TABLE GlobalID (ID int)")
                p.StandardInput.Close()
                p.WaitForExit()
                ' A nonzero exit code means the database was not made.
                Assert.Equal(0, p.ExitCode)
            End Using
        Next
        Dim port As Integer = FreePort()
        ' Serves the data folder on the free port until killed in Dispose.
        oServer = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}""", sExe, port, sData)) With {.UseShellExecute = False})
        ' Polls up to 100 × 100 ms = 10 s until the port accepts a connection.
        For i As Integer = 1 To 100
            Try
                Using c As New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return "Data Source=127.0.0.1," & port & ";Initial Catalog=master;User ID=sa;Password=pcsec;Connect Timeout=10"
    End Function

    Private Shared Function FreePort() As Integer
        ' Port 0 asks the system for a free port, which is released again on Stop.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    Private Shared Function Databases(ByVal sConn As String) As String()
        Dim lst As New List(Of String)
        Using c As New SqlConnection(sConn & ";Pooling=false")
            c.Open()
            ' Each row of sp_databases has the name in column 0; names are lowercased and sorted
            ' so they compare to the tests' ordered arrays.
            Using r As SqlDataReader = New SqlCommand("exec sp_databases", c).ExecuteReader()
                While r.Read()
                    lst.Add(r.GetString(0).ToLower)
                End While
            End Using
        End Using
        lst.Sort()
        Return lst.ToArray()
    End Function
#End Region
End Class
