Imports System.IO
Imports System.Xml
Imports System.Globalization

''' <summary>
''' The backup settings shared by the backup service, PSBackup and PSBGui: servers, folders, days,
''' time and the last backup, kept as appSettings in the file sSettingsName (the caller puts the
''' settings folder in front of it).
''' </summary>
Public Class BackupSettings
    Public sSQLServer As String = ""
    Public sSQL2005Server As String = ""
    Public sVistaServer As String = ""
    Public sSQLBackupRootFolder As String = ""
    Public sBackupFolder As String = ""
    Public sBackup2005Folder As String = ""
    Public sBackupVistaFolder As String = ""
    Public sProgramPath As String = ""
    Public sSettingsName As String = "PSBSrv.exe.config"
    ''' <summary>
    ''' Day names joined by ";" from sDayTokens.
    ''' </summary>
    Public sBackupDays As String = ""
    ''' <summary>
    ''' "HH:mm:ss".
    ''' </summary>
    Public sBackupTime As String = "00:00:00"
    Public sDayTokens() As String = {"Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"}
    ''' <summary>
    ''' The result of the current run; not kept in the file.
    ''' </summary>
    Public bBackupSuccess As Boolean = False
    Public dBackupDate As Date = Date.MinValue

    Public Event LErrorEvent(ByVal description As String)
    Public Event LInfoEvent(ByVal description As String)

    Private Const sDateFormat As String = "yyyy-MM-dd HH:mm:ss"

    ''' <summary>
    ''' Reads the file. bReportErrors: a missing or unreadable file raises LErrorEvent (otherwise the
    ''' values stay as they are); bReportRead: LInfoEvent tells which file was read.
    ''' </summary>
    Public Sub ReadSettings(ByVal bReportErrors As Boolean, ByVal bReportRead As Boolean)
        Try
            Dim doc As New XmlDocument
            doc.Load(sSettingsName)
            For Each node As XmlNode In doc.SelectNodes("/configuration/appSettings/add")
                Dim sValue As String = node.Attributes("value").Value
                Select Case node.Attributes("key").Value
                    Case "SQLServer" : sSQLServer = sValue
                    Case "SQL2005Server" : sSQL2005Server = sValue
                    Case "VistaServer" : sVistaServer = sValue
                    Case "SQLBackupRootFolder" : sSQLBackupRootFolder = sValue
                    Case "BackupFolder" : sBackupFolder = sValue
                    Case "Backup2005Folder" : sBackup2005Folder = sValue
                    Case "BackupVistaFolder" : sBackupVistaFolder = sValue
                    Case "ProgramPath" : sProgramPath = sValue
                    Case "BackupDays" : sBackupDays = sValue
                    Case "BackupTime" : sBackupTime = sValue
                    Case "BackupDate" : dBackupDate = Date.ParseExact(sValue, sDateFormat, CultureInfo.InvariantCulture)
                End Select
            Next
            If bReportRead Then RaiseEvent LInfoEvent("Settings read from " & sSettingsName)
        Catch ex As Exception
            If bReportErrors Then RaiseEvent LErrorEvent("ReadSettings: " & sSettingsName & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the file; a failure raises LErrorEvent and is thrown on to the caller.
    ''' </summary>
    Public Sub SaveSettings()
        Try
            Dim settings As New XmlWriterSettings
            settings.Indent = True
            Using w As XmlWriter = XmlWriter.Create(sSettingsName, settings)
                w.WriteStartElement("configuration")
                w.WriteStartElement("appSettings")
                WriteValue(w, "SQLServer", sSQLServer)
                WriteValue(w, "SQL2005Server", sSQL2005Server)
                WriteValue(w, "VistaServer", sVistaServer)
                WriteValue(w, "SQLBackupRootFolder", sSQLBackupRootFolder)
                WriteValue(w, "BackupFolder", sBackupFolder)
                WriteValue(w, "Backup2005Folder", sBackup2005Folder)
                WriteValue(w, "BackupVistaFolder", sBackupVistaFolder)
                WriteValue(w, "ProgramPath", sProgramPath)
                WriteValue(w, "BackupDays", sBackupDays)
                WriteValue(w, "BackupTime", sBackupTime)
                WriteValue(w, "BackupDate", dBackupDate.ToString(sDateFormat, CultureInfo.InvariantCulture))
                w.WriteEndElement()
                w.WriteEndElement()
            End Using
            RaiseEvent LInfoEvent("Settings saved to " & sSettingsName)
        Catch ex As Exception
            RaiseEvent LErrorEvent("SaveSettings: " & sSettingsName & ": " & ex.Message)
            Throw
        End Try
    End Sub

    Private Sub WriteValue(ByVal w As XmlWriter, ByVal sKey As String, ByVal sValue As String)
        w.WriteStartElement("add")
        w.WriteAttributeString("key", sKey)
        w.WriteAttributeString("value", IIf(sValue Is Nothing, "", sValue))
        w.WriteEndElement()
    End Sub
End Class
