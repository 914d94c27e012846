Imports System.IO

''' <summary>
''' Startup module: the paths and settings PSBackup keeps, one engine per row of the local
''' service (lstWebSQL and lstSQL in the same order), then the main window.
''' </summary>
Module Main
    Public m_Settings As BackupSettings

    <STAThread()> _
    Public Sub Main()
        Application.EnableVisualStyles()
        FormMain.sBackupRoot = Utilities.GetBackupPath()
        ' With no stored path, My Documents is used and saved, as the import wizard does.
        If FormMain.sBackupRoot = "" Then
            FormMain.sBackupRoot = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            Utilities.SetBackupPath(FormMain.sBackupRoot)
        End If
        FormMain.sBackupSQL = Utilities.GetSQLBackupPath()

        If Not Utilities.BuildSpecialFolder(FormMain.sBackupRoot, Utilities.FolderType.Log) Then
            FormMain.ErrorMessage("Main", "Couldn't create log folder")
            Exit Sub
        End If
        ' The log takes the executable's name; the report is PSBackup.rpt in the same folder.
        FormMain.sLogName = Utilities.ldir & Path.GetFileName(Path.ChangeExtension(Application.ExecutablePath, ".log"))
        FormMain.sReportName = Utilities.ldir & FormMain.sReportName
        Utilities.LogPath(FormMain.sLogName)

        If Not Utilities.BuildSpecialFolder(FormMain.sBackupRoot, Utilities.FolderType.SettingFolder) Then
            FormMain.ErrorMessage("Main", "Couldn't create settings folder")
            Exit Sub
        End If
        m_Settings = New BackupSettings
        m_Settings.sSettingsName = Utilities.ldir & m_Settings.sSettingsName
        m_Settings.ReadSettings(True, False)
        ' With no stored SQL backup root, the one in the settings is shown.
        If FormMain.sBackupSQL = "" Then FormMain.sBackupSQL = m_Settings.sSQLBackupRootFolder

        FormMain.lstWebSQL = New List(Of SQLProperty)
        FormMain.lstSQL = New List(Of IDbEngine)
        Try
            Using ds As DataSet = New enumDb.Service().ElveTia()
                Dim dt As DataTable = ds.Tables(0)
                ' A table named "error" carries the service's failure text.
                If dt.TableName.Trim.ToLower = "error" Then
                    For Each dr As DataRow In dt.Rows
                        FormMain.ErrorMessage("Main", dr(0).ToString)
                        Exit For
                    Next
                    Exit Sub
                End If
                For Each dr As DataRow In dt.Rows
                    Dim p As New SQLProperty
                    p.sEngine = dr("Engine").ToString()
                    p.sPrefix = dr("Prefix").ToString()
                    p.sConnection = dr("Connection").ToString()
                    Dim eng As IDbEngine = Nothing
                    Dim sServer As String = ""
                    Select Case p.sEngine.ToLower
                        Case "vistadb"
                            eng = New VistaDbEngine
                            sServer = m_Settings.sVistaServer
                        Case "sql2000"
                            eng = New MSSQLEngine
                            sServer = m_Settings.sSQLServer
                        Case "sql2005"
                            eng = New MSSQLEngine
                            sServer = m_Settings.sSQL2005Server
                    End Select
                    ' Unknown engines are left out of both lists, so one index serves both.
                    If eng IsNot Nothing Then
                        eng.SetDescription(p.sEngine)
                        eng.SetDbPicture(p.sPrefix)
                        AddHandler eng.ErrorEvent, AddressOf FormMain.ErrorMessage
                        eng.SetConnection(p.sConnection)
                        eng.SetUsed(sServer <> "")
                        FormMain.lstWebSQL.Add(p)
                        FormMain.lstSQL.Add(eng)
                    End If
                Next
            End Using
        Catch ex As Exception
            FormMain.ErrorMessage("Main", "Couldn't connect to Web service for RALVAVAN enumeration")
            Utilities.LogWrite(Utilities.LogEventType.Error, "Main: " & ex.Message)
            Exit Sub
        End Try
        If FormMain.lstSQL.Count = 0 Then
            FormMain.ErrorMessage("Main", "Not found Ralvavan Web service or any SQL engine!")
            Exit Sub
        End If

        Application.Run(New FormMain)
        Utilities.LogWrite(Utilities.LogEventType.Information, "Program stopped")
    End Sub

End Module
