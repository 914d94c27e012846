Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

Namespace Utilities

    ''' <summary>
    ''' Shared helpers of the VB programs: the log and report files, the backup paths kept between
    ''' runs (HKCU\Software\Ralvavan\Backup), the special folders, the single-instance check and the
    ''' password hash.
    ''' </summary>
    Public Module Runtime

        Public Enum LogEventType
            Information
            Warning
            [Error]
        End Enum

        Public Enum FolderType
            Log
            SettingFolder
        End Enum

        ''' <summary>
        ''' The folder last built by BuildSpecialFolder or BuildBackupFolder, ending in a separator.
        ''' </summary>
        Public ldir As String = ""

        Private sLogFile As String = ""
        Private sRptFile As String = ""
        Private sHlpFile As String = ""
        Private ReadOnly oLock As New Object
        Private Const sRegKey As String = "Software\Ralvavan\Backup"
        Private Const sProductFolder As String = "Ralvavan Saved Files"

#Region "Log and report"
        ''' <summary>
        ''' The flag written in a log or report line: i, ! and e; x for any other type.
        ''' </summary>
        Public Function GetMark(ByVal eventtype As LogEventType) As String
            Select Case eventtype
                Case LogEventType.Information
                    Return "i"
                Case LogEventType.Warning
                    Return "!"
                Case LogEventType.Error
                    Return "e"
                Case Else
                    Return "x"
            End Select
        End Function

        ''' <summary>
        ''' Sets the log file; its folder is made when missing.
        ''' </summary>
        Public Sub LogPath(ByVal sPath As String)
            sLogFile = sPath
            MakeFolderOf(sPath)
        End Sub

        ''' <summary>
        ''' Starts a new report file: the report holds the lines of one run.
        ''' </summary>
        Public Sub RptPath(ByVal sPath As String)
            sRptFile = sPath
            MakeFolderOf(sPath)
            SyncLock oLock
                Try
                    File.WriteAllText(sRptFile, "")
                Catch ex As Exception
                End Try
            End SyncLock
        End Sub

        Public Sub HlpPath(ByVal sPath As String)
            sHlpFile = sPath
        End Sub

        ''' <summary>
        ''' Appends "[time] [mark] text" to the log file.
        ''' </summary>
        Public Sub LogWrite(ByVal eventtype As LogEventType, ByVal ln As String)
            AppendLine(sLogFile, eventtype, ln)
        End Sub

        ''' <summary>
        ''' Appends "[time] [mark] text" to the report file.
        ''' </summary>
        Public Sub ReportWrite(ByVal eventtype As LogEventType, ByVal ln As String)
            AppendLine(sRptFile, eventtype, ln)
        End Sub

        ''' <summary>
        ''' Writes the line to both the log and the report.
        ''' </summary>
        Public Sub RLogWrite(ByVal eventtype As LogEventType, ByVal ln As String)
            LogWrite(eventtype, ln)
            ReportWrite(eventtype, ln)
        End Sub

        Private Sub AppendLine(ByVal sFile As String, ByVal eventtype As LogEventType, ByVal ln As String)
            If sFile = "" Then Return
            SyncLock oLock
                Try
                    File.AppendAllText(sFile, String.Format("[{0}] [{1}] {2}", DateTime.Now, GetMark(eventtype), ln) & vbCrLf)
                Catch ex As Exception
                End Try
            End SyncLock
        End Sub

        Private Sub MakeFolderOf(ByVal sPath As String)
            Try
                Dim sDir As String = Path.GetDirectoryName(sPath)
                If sDir <> "" AndAlso Not Directory.Exists(sDir) Then Directory.CreateDirectory(sDir)
            Catch ex As Exception
            End Try
        End Sub
#End Region

#Region "Stored paths"
        Public Function GetBackupPath() As String
            Return GetStored("BackupPath")
        End Function

        Public Sub SetBackupPath(ByVal sPath As String)
            SetStored("BackupPath", sPath)
        End Sub

        Public Function GetSQLBackupPath() As String
            Return GetStored("SQLBackupPath")
        End Function

        Public Sub SetSQLBackupPath(ByVal sPath As String)
            SetStored("SQLBackupPath", sPath)
        End Sub

        Private Function GetStored(ByVal sName As String) As String
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(sRegKey)
                If key Is Nothing Then Return ""
                Return CStr(key.GetValue(sName, ""))
            End Using
        End Function

        Private Sub SetStored(ByVal sName As String, ByVal sValue As String)
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(sRegKey)
                key.SetValue(sName, IIf(sValue Is Nothing, "", sValue))
            End Using
        End Sub
#End Region

#Region "Folders"
        ''' <summary>
        ''' Makes "root\Ralvavan Saved Files\Logs" or "...\Settings" and sets ldir to it.
        ''' </summary>
        Public Function BuildSpecialFolder(ByVal sRoot As String, ByVal folder As FolderType) As Boolean
            Dim sName As String = IIf(folder = FolderType.Log, "Logs", "Settings")
            Return BuildFolder(Path.Combine(Path.Combine(sRoot, sProductFolder), sName))
        End Function

        ''' <summary>
        ''' Makes "root\engine" (the folder PSBackup falls back to) and sets ldir to it.
        ''' </summary>
        Public Function BuildBackupFolder(ByVal sRoot As String, ByVal sEngine As String) As Boolean
            Return BuildFolder(Path.Combine(sRoot, sEngine))
        End Function

        Private Function BuildFolder(ByVal sDir As String) As Boolean
            Try
                Directory.CreateDirectory(sDir)
            Catch ex As Exception
                Return False
            End Try
            If Not sDir.EndsWith(Path.DirectorySeparatorChar) Then sDir = sDir & Path.DirectorySeparatorChar
            ldir = sDir
            Return True
        End Function
#End Region

        ''' <summary>
        ''' Another running process of this program, or Nothing.
        ''' </summary>
        Public Function RunningInstance() As Process
            Dim current As Process = Process.GetCurrentProcess()
            Dim sExe As String = Path.GetFileName(Reflection.Assembly.GetEntryAssembly().Location)
            For Each p As Process In Process.GetProcesses()
                If p.Id = current.Id Then Continue For
                Try
                    ' Under Mono a program runs as "mono", so the main module names the program.
                    If p.ProcessName.ToLower = Path.GetFileNameWithoutExtension(sExe).ToLower _
                        OrElse (p.ProcessName.ToLower.StartsWith("mono") AndAlso CommandLineOf(p.Id).Contains(sExe)) Then
                        Return p
                    End If
                Catch ex As Exception
                End Try
            Next
            Return Nothing
        End Function

        Private Function CommandLineOf(ByVal pid As Integer) As String
            Dim sCmd As String = "/proc/" & pid & "/cmdline"
            If Not File.Exists(sCmd) Then Return ""
            Return File.ReadAllText(sCmd).Replace(ChrW(0), " ")
        End Function

        ''' <summary>
        ''' MD5 of the UTF-8 text as 32 lower-case hex digits.
        ''' </summary>
        Public Function MD5Hash2(ByVal sText As String) As String
            Dim sb As New StringBuilder
            Using md5 As MD5 = MD5.Create()
                For Each b As Byte In md5.ComputeHash(Encoding.UTF8.GetBytes(sText))
                    sb.Append(b.ToString("x2"))
                Next
            End Using
            Return sb.ToString
        End Function

    End Module

End Namespace
