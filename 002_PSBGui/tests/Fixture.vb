Imports System.Data.SqlClient
Imports System.Reflection

''' <summary>
''' What the tests share: a fresh temp folder with the settings, log and report of one run, the
''' SQL Server stand-in, and a closer for the message boxes a path shows.
''' </summary>
Module Fixture

    ''' <summary>
    ''' A new folder under the temp folder with fresh settings, log and report there; the shared
    ''' lists start empty.
    ''' </summary>
    Function NewRun() As String
        Dim tmp As String = Path.Combine(Path.GetTempPath(), "psbgui-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(tmp)
        Main.m_Settings = New BackupSettings
        Main.m_Settings.sSettingsName = Path.Combine(tmp, "PSBSrv.exe.config")
        FormMain.sReportName = Path.Combine(tmp, "PSBackup.rpt")
        FormMain.sLogName = Path.Combine(tmp, "PSBGui.log")
        FormMain.sBackupSQL = tmp
        Utilities.LogPath(FormMain.sLogName)
        FormMain.lstWebSQL = New List(Of SQLProperty)
        FormMain.lstSQL = New List(Of IDbEngine)
        ' A backup ends the sessions on its databases, pooled ones included.
        SqlConnection.ClearAllPools()
        Return tmp
    End Function

    ''' <summary>
    ''' Adds one engine row, as Main does: the service row and its engine at the same index.
    ''' </summary>
    Function AddEngine(ByVal sEngine As String, ByVal sConnection As String, ByVal bUsed As Boolean) As IDbEngine
        Dim p As New SQLProperty
        p.sEngine = sEngine
        p.sPrefix = "pcsec"
        p.sConnection = sConnection
        Dim eng As IDbEngine = IIf(sEngine = "vistadb", New VistaDbEngine, New MSSQLEngine)
        eng.SetDescription(sEngine)
        eng.SetDbPicture("pcsec")
        eng.SetConnection(sConnection)
        eng.SetUsed(bUsed)
        FormMain.lstWebSQL.Add(p)
        FormMain.lstSQL.Add(eng)
        Return eng
    End Function

    ReadOnly Property SqlPort() As String
        Get
            Dim s As String = Environment.GetEnvironmentVariable("SQLSERVER_PORT")
            Return IIf(String.IsNullOrEmpty(s), "14330", s)
        End Get
    End Property

    Function ConnString(ByVal sDatabase As String) As String
        Return "Data Source=127.0.0.1," & SqlPort & ";Initial Catalog=" & sDatabase & ";User ID=sa;Password=pcsec;Connect Timeout=30"
    End Function

    Function SqlScalar(ByVal sql As String) As Object
        Using conn As New SqlConnection(ConnString("master"))
            conn.Open()
            Using cmd As New SqlCommand(sql, conn)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A new account database pcsec&lt;n&gt; on the stand-in; returns its name.
    ''' </summary>
    Function NewAccountDatabase() As String
        Dim db As String = "pcsec" & (DateTime.Now.Ticks Mod 100000000).ToString()
        SqlScalar("CREATE DATABASE [" & db & "]")
        Return db
    End Function

    Function DatabaseNames() As List(Of String)
        Dim names As New List(Of String)
        Using conn As New SqlConnection(ConnString("master"))
            conn.Open()
            Using cmd As New SqlCommand("exec sp_databases", conn)
                Using r As SqlDataReader = cmd.ExecuteReader()
                    While r.Read()
                        names.Add(r.GetString(0).ToLower)
                    End While
                End Using
            End Using
        End Using
        Return names
    End Function

    ''' <summary>
    ''' Answers the modal windows a path shows while it lives (a timer on the form thread, which runs
    ''' inside their own loops): message boxes are closed and their texts kept; the admin login gets
    ''' the password and OK; the folder dialog gets OK.
    ''' </summary>
    Class Answerer
        Implements IDisposable
        Public ReadOnly Texts As New List(Of String)
        Public Logins As Integer = 0
        ''' <summary>The progress window is closed once its text shows this.</summary>
        Public CancelProgressOn As String = ""
        Private ReadOnly answered As New List(Of Form)
        Private ReadOnly sPassword As String
        Private WithEvents oTimer As New Timer With {.Interval = 20}

        Public Sub New(Optional ByVal password As String = "")
            sPassword = password
            oTimer.Start()
        End Sub

        Private Sub oTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles oTimer.Tick
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                If f.GetType().Name = "MessageBoxForm" Then
                    Dim fi As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    Texts.Add(CStr(fi.GetValue(f)))
                    f.Close()
                ElseIf f.GetType().Name = "DialogForm" AndAlso Not answered.Contains(f) Then
                    answered.Add(f)
                    Dim ok As Button = f.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK")
                    f.BeginInvoke(New MethodInvoker(AddressOf ok.PerformClick))
                ElseIf TypeOf f Is FormProgress AndAlso CancelProgressOn <> "" AndAlso CType(f, FormProgress).Label.Text.Contains(CancelProgressOn) Then
                    ' The user's cancel: closing the progress window.
                    CancelProgressOn = ""
                    f.Close()
                ElseIf TypeOf f Is FormLogin AndAlso f.Modal AndAlso f.Visible Then
                    ' A login still open after its answer was refused is cancelled.
                    ' The click is posted: a message box it opens must not run inside this tick.
                    Dim login As FormLogin = CType(f, FormLogin)
                    If answered.Contains(f) Then
                        login.BeginInvoke(New MethodInvoker(AddressOf login.Cancel.PerformClick))
                    Else
                        answered.Add(f)
                        Logins += 1
                        login.PasswordTextBox.Text = sPassword
                        login.BeginInvoke(New MethodInvoker(AddressOf login.OK.PerformClick))
                    End If
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            oTimer.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' The PCSecretary database on the stand-in with this admin password, written as the account
    ''' tool writes it.
    ''' </summary>
    Sub SetAdminPassword(ByVal sPassword As String, ByVal sHint As String)
        If Not DatabaseNames().Contains("pcsecretary") Then SqlScalar("CREATE DATABASE PCSecretary")
        Dim eng As New MSSQLEngine
        eng.SetConnection(ConnString("PCSecretary"))
        eng.GetPassword()
        Assert.True(eng.SetPassword(Utilities.MD5Hash2(sPassword), sHint))
    End Sub

    ''' <summary>
    ''' Takes the database off the stand-in's list again, so later runs do not back it up.
    ''' </summary>
    Sub DropAccountDatabase(ByVal db As String)
        SqlScalar("exec sp_detach_db @dbname='" & db & "'")
    End Sub

End Module
