' Lets the user choose the backup root folder, the weekdays and time of day for backups, and which
' database engines from FormMain.lstWebSQL take part, then writes these choices into
' Main.m_Settings. Load fills the controls from the settings and builds lstSQLState, which keeps
' each engine's state at load (bOldState) next to the state chosen now (bNewState). Ticking an
' engine may first ask for a login, and it sets or clears that engine's backup folder setting at
' once. Button4 compares old and new states, updates server connections and folders, builds the
' day list and time string, and saves the settings when its bResult flag was raised.
Imports System.IO
Public Class FormOptions
    ''' <summary>
    ''' One SQLState per entry of FormMain.lstWebSQL, in the same order, filled by FillSQLList;
    ''' bOldState records whether the engine had a server setting at load, and bNewState records
    ''' whether it is ticked now.
    ''' </summary>
    Dim lstSQLState As IList(Of SQLState) = Nothing
    ''' <summary>
    ''' Stays True until FillSQLList has filled the list in Load, so CheckedListBox1_ItemCheck does
    ''' nothing while items are being added with their starting check marks.
    ''' </summary>
    Private bFirst As Boolean = True


    ''' <summary>
    ''' The state list is created here so FillSQLList can add to it during Load.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        lstSQLState = New List(Of SQLState)
    End Sub



    ''' <summary>
    ''' Cancels without saving, but any values already written to Main.m_Settings by Button1 or by
    ''' ticking an engine stay in memory.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Fills the controls from the current settings; the engine list is filled before bFirst is
    ''' cleared, so the ItemCheck handler only reacts to the user's own clicks.
    ''' </summary>
    Private Sub FormOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TextBox1.Text = FormMain.sBackupSQL
        Dim i, j As Integer
        Dim lstDays() As String
        Dim sDay As String

        Try
            Cursor = Cursors.WaitCursor
            FillSQLList()
            bFirst = False
        Finally
            Cursor = Cursors.Default
        End Try

        i = 0

        '<BackupDays>
        lstDays = Split(Main.m_Settings.sBackupDays, ";")
        ' Split on an empty sBackupDays gives one empty element, which the blank check below
        ' skips, so no box is ticked.
        If lstDays.Length > 0 Then
            For i = LBound(lstDays) To UBound(lstDays)
                sDay = lstDays(i).Trim
                If sDay <> "" Then
                    ' Each day is matched without regard to case against sDayTokens, and its index
                    ' picks the box; for example, with sBackupDays "Monday; friday" and tokens in
                    ' the order the box comments give, CheckBox2 and CheckBox6 are ticked.
                    For j = LBound(Main.m_Settings.sDayTokens) To UBound(Main.m_Settings.sDayTokens)
                        If sDay.ToUpper = Main.m_Settings.sDayTokens(j).ToUpper Then
                            Select Case j
                                Case 0
                                    CheckBox1.Checked = True ' "Sunday"
                                Case 1
                                    CheckBox2.Checked = True 'Monday
                                Case 2
                                    CheckBox3.Checked = True 'Tuesday
                                Case 3
                                    CheckBox4.Checked = True 'Wednesday
                                Case 4
                                    CheckBox5.Checked = True 'Thursday
                                Case 5
                                    CheckBox6.Checked = True 'Friday
                                Case 6
                                    CheckBox7.Checked = True 'Saturday
                            End Select
                        End If
                    Next j
                End If
            Next i
        End If
        '</BackupDays>
        '<BackupTime>
        Dim dt As Date = Date.Now
        ' Today's date only carries the stored time of day into the picker; Button4_Click reads
        ' back only hour, minute and second.
        DateTimePicker1.Value = Convert.ToDateTime(dt.ToShortDateString & " " & Main.m_Settings.sBackupTime)
        '</BackupTime>

        '<DefaultSQLBackupPath>
        If Main.m_Settings.sSQLBackupRootFolder Is Nothing Or Main.m_Settings.sSQLBackupRootFolder = "" Then
            ' Runs only when no root folder is stored yet: the current default folder is created
            ' if needed, and if creating it throws, My Documents is used instead.
            If Not Directory.Exists(FormMain.sBackupSQL) Then
                Try
                    Directory.CreateDirectory(FormMain.sBackupSQL)
                Catch ex As Exception
                    'Set the default backup folder to mydocuments
                    FormMain.sBackupSQL = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                End Try
            End If
            ' The chosen default is shown and also written to the settings, so a first run gets a
            ' stored root folder even if the user changes nothing.
            TextBox1.Text = FormMain.sBackupSQL
            Main.m_Settings.sSQLBackupRootFolder = FormMain.sBackupSQL
        End If

    End Sub


    ''' <summary>
    ''' Ticks every weekday box.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        CheckBox1.Checked = True
        CheckBox2.Checked = True
        CheckBox3.Checked = True
        CheckBox4.Checked = True
        CheckBox5.Checked = True
        CheckBox6.Checked = True
        CheckBox7.Checked = True
    End Sub

    ''' <summary>
    ''' Finds an engine name in FormMain.lstWebSQL without regard to case and returns its index, or
    ''' -1 when there is none; Button4 also uses this index on FormMain.lstSQL, so both lists must
    ''' keep the same order.
    ''' </summary>
    Public Function GetSQLIdx(ByVal sqlengine As String) As Integer
        Dim i As Integer
        GetSQLIdx = -1
        For i = 0 To FormMain.lstWebSQL.Count - 1
            If FormMain.lstWebSQL(i).sEngine.ToLower = sqlengine.ToLower Then
                Return i
            End If
        Next

    End Function
    ''' <summary>
    ''' Adds one list item per engine, ticked when that engine's server setting is not empty, and
    ''' records the same fact as bOldState.
    ''' </summary>
    Public Function FillSQLList() As Integer
        Dim i As Integer
        Dim oState As SQLState
        CheckedListBox1.Items.Clear()
        For i = 0 To FormMain.lstWebSQL.Count - 1
            oState = New SQLState
            oState.sSQLEngine = FormMain.lstWebSQL(i).sEngine

            ' Only the names sql2000, sql2005 and vistadb get a list item; any other engine still
            ' gets a SQLState entry but no item in the list.
            Select Case FormMain.lstWebSQL(i).sEngine.ToLower
                Case "sql2000"
                    If Main.m_Settings.sSQLServer <> "" Then
                        CheckedListBox1.Items.Add(FormMain.lstWebSQL(i).sEngine, CheckState.Checked)
                        oState.bOldState = True

                    Else
                        CheckedListBox1.Items.Add(FormMain.lstWebSQL(i).sEngine, CheckState.Unchecked)
                        oState.bOldState = False

                    End If
                Case "sql2005"
                    If Main.m_Settings.sSQL2005Server <> "" Then
                        CheckedListBox1.Items.Add(FormMain.lstWebSQL(i).sEngine, CheckState.Checked)
                        oState.bOldState = True
                    Else
                        CheckedListBox1.Items.Add(FormMain.lstWebSQL(i).sEngine, CheckState.Unchecked)
                        oState.bOldState = False

                    End If
                Case "vistadb"
                    If Main.m_Settings.sVistaServer <> "" Then
                        CheckedListBox1.Items.Add(FormMain.lstWebSQL(i).sEngine, CheckState.Checked)
                        oState.bOldState = True

                    Else
                        CheckedListBox1.Items.Add(FormMain.lstWebSQL(i).sEngine, CheckState.Unchecked)
                        oState.bOldState = False
                    End If

            End Select
            ' bNewState starts False for every engine; Button4 sets it True for each item still
            ' ticked when saving.
            oState.bNewState = False
            lstSQLState.Add(oState)
        Next i

        CheckedListBox1.SelectedIndex = 0
        ' The result is the count of FormMain.lstSQL, not the number of items added; Load does not
        ' use it.
        Return FormMain.lstSQL.Count
    End Function


    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        '<Procedure -name "Button4_Click" -category "fuse">
        '<Summary>
        'Event handler for Button4 clicking, save settings
        '<Date>14 Aug 2009</Date>
        '</Summary>
        Dim sDays As String = ""
        Dim bResult As Boolean
        Dim sEngine As String
        Dim sTime As String
        Dim sEngineName As String = ""
        Dim shr, sMin, sSec As Integer
        Dim cbIdx As Integer

        '<BuildBackupDays>
        If CheckBox1.Checked Then
            sDays += "Sunday"
            If sDays <> "" Then sDays += ";"
        End If
        If CheckBox2.Checked Then
            sDays += "Monday"
            If sDays <> "" Then sDays += ";"
        End If
        If CheckBox3.Checked Then
            sDays += "Tuesday"
            If sDays <> "" Then sDays += ";"
        End If
        If CheckBox4.Checked Then
            sDays += "Wednesday"
            If sDays <> "" Then sDays += ";"
        End If
        If CheckBox5.Checked Then
            sDays += "Thursday"
            If sDays <> "" Then sDays += ";"
        End If

        If CheckBox6.Checked Then
            sDays += "Friday"
        End If

        ' The separator after Friday is added whether or not Friday was ticked; for example, with
        ' only Thursday ticked this gives "Thursday;;", and the Replace below turns it into
        ' "Thursday;".
        If sDays <> "" Then sDays += ";"
        If CheckBox7.Checked Then
            sDays += "Saturday"
        End If
        ' After this step at most one separator is left at the end and is removed; for example,
        ' Sunday plus Friday gives "Sunday;Friday;" and then "Sunday;Friday", and Saturday alone
        ' gives "Saturday".
        sDays = sDays.Replace(";;", ";")
        If sDays.EndsWith(";") Then
            'Remove last
            sDays = sDays.Substring(0, sDays.LastIndexOf(";"))
        End If

        ' Marks every ticked engine as wanted; unticked engines keep the bNewState from
        ' FillSQLList or from the last ItemCheck.
        For cbIdx = 0 To CheckedListBox1.CheckedItems.Count - 1
            sEngine = CheckedListBox1.CheckedItems(cbIdx).ToString
            'find the state
            For Each oState As SQLState In lstSQLState
                If oState.sSQLEngine = sEngine Then
                    oState.bNewState = True
                End If
            Next oState
        Next cbIdx
        bResult = False
        For Each oState As SQLState In lstSQLState
            sEngine = oState.sSQLEngine.ToLower
            'create backup folder
            If TextBox1.Text <> FormMain.sBackupSQL Then
                ' Only when the root folder differs from FormMain.sBackupSQL, each wanted engine
                ' gets its backup folder built under the new root, and the per-engine setting is
                ' taken from Utilities.ldir as left by BuildBackupFolder.
                If oState.bNewState Then
                    bResult = True
                    ' sEngineName keeps the engine name as listed; sEngine is its lower case.
                    sEngineName = oState.sSQLEngine
                    If Not Utilities.BuildBackupFolder(TextBox1.Text, sEngineName) Then
                        FormMain.ErrorMessage("FormOptions.Button4_Click", "Can't create backup folder")
                    End If

                    Select Case sEngine
                        Case "vistadb"
                            Main.m_Settings.sBackupVistaFolder = Utilities.ldir
                        Case "sql2000"
                            Main.m_Settings.sBackupFolder = Utilities.ldir
                        Case "sql2005"
                            Main.m_Settings.sBackup2005Folder = Utilities.ldir
                    End Select
                End If
            End If
            'end creating backup folder
            If oState.bOldState <> oState.bNewState Then
                ' For an engine whose state changed, its index in FormMain.lstWebSQL is found; an
                ' engine not found is skipped.
                cbIdx = GetSQLIdx(sEngine)
                If cbIdx = -1 Then Continue For


                bResult = True
                ' The same index is used for FormMain.lstSQL; turning an engine on stores its
                ' connection string from lstWebSQL as the server setting, and turning it off
                ' stores an empty string.
                FormMain.lstSQL(cbIdx).SetUsed(oState.bNewState)
                Select Case sEngine
                    Case "vistadb"

                        Main.m_Settings.sVistaServer = IIf(oState.bNewState = False, "", FormMain.lstWebSQL(cbIdx).sConnection)

                    Case "sql2000"

                        Main.m_Settings.sSQLServer = IIf(oState.bNewState = False, "", FormMain.lstWebSQL(cbIdx).sConnection)

                    Case "sql2005"

                        Main.m_Settings.sSQL2005Server = IIf(oState.bNewState = False, "", FormMain.lstWebSQL(cbIdx).sConnection)

                End Select

            End If

            ' Every unwanted engine has its backup folder cleared and raises bResult, so the
            ' settings are saved whenever at least one engine is off.
            If oState.bNewState = False Then
                bResult = True
                Select Case sEngine
                    Case "vistadb"
                        Main.m_Settings.sBackupVistaFolder = ""

                    Case "sql2000"
                        Main.m_Settings.sBackupFolder = ""

                    Case "sql2005"
                        Main.m_Settings.sBackup2005Folder = ""

                End Select
            End If
        Next


        ' This comes after the loop because the loop compares TextBox1 with the old
        ' FormMain.sBackupSQL to decide whether to build folders under the new root.
        If TextBox1.Text <> FormMain.sBackupSQL Then
            FormMain.sBackupSQL = TextBox1.Text
            Utilities.SetSQLBackupPath(FormMain.sBackupSQL)
        End If

        '</CheckDBEngine>
        If CheckedListBox1.CheckedItems.Count = 0 Then
            ' Choosing Cancel here or at the day check below returns before the settings are saved
            ' and keeps the form open, though the in-memory changes made above remain.
            Dim q As DialogResult = MsgBox("Not found any Ralvavan backup!" & vbCrLf & "Do you want continue anyway?", MsgBoxStyle.Question + MsgBoxStyle.OkCancel, "PC Secretary backup")
            If q <> Windows.Forms.DialogResult.OK Then
                CheckedListBox1.Select()
                Return
            End If

        End If
        '</CheckBackupEngine>
        '<BuildBackupDay>
        sDays = sDays.Trim
        If Len(sDays) = 0 Then
            Dim q As DialogResult = MsgBox("Not found any backup day!" & vbCrLf & "Do you want continue anyway?", MsgBoxStyle.Question + MsgBoxStyle.OkCancel, "PC Secretary backup")
            If q <> Windows.Forms.DialogResult.OK Then
                CheckBox1.Select()
                Return
            End If

        End If
        '</CheckBackupDay>
        '<CommitBackupDay>
        If Main.m_Settings.sBackupDays <> sDays Then
            ' The day string is stored only when it differs, so an unchanged list does not raise
            ' bResult.
            Main.m_Settings.sBackupDays = sDays
            bResult = True
        End If
        '</CommitBackupDay>

        '<BuildBackupTime>
        With DateTimePicker1.Value
            shr = .Hour
            sMin = .Minute
            sSec = .Second
        End With
        ' Each part is padded to two digits; for example, 9:05:00 becomes "09:05:00", the format
        ' Load expects to read back.
        sTime = shr.ToString("d2") & ":" & sMin.ToString("d2") & ":" & sSec.ToString("d2")
        '</BuildBackupTime>
        '<CommitBackupTime>
        If Main.m_Settings.sBackupTime <> sTime Then
            Main.m_Settings.sBackupTime = sTime
            bResult = True
        End If
        '</CommitBackupTime>
        If bResult Then Main.m_Settings.SaveSettings()


        ' Setting DialogResult closes the form when it is shown as a dialog and reports OK to the
        ' caller.
        DialogResult = DialogResult.OK

    End Sub

    ''' <summary>
    ''' Opens the folder browser at the current path when that folder exists and copies a confirmed
    ''' choice into both the text box and the settings.
    ''' </summary>
    Private Sub Button1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim oRes As DialogResult

        If Directory.Exists(TextBox1.Text.Trim) Then
            FolderBrowserDialog1.SelectedPath = TextBox1.Text.Trim
        End If
        oRes = FolderBrowserDialog1.ShowDialog()

        If oRes = Windows.Forms.DialogResult.OK Then
            TextBox1.Text = FolderBrowserDialog1.SelectedPath
            ' Written to the settings at once, so the path stays in memory even if the dialog is
            ' then cancelled; FormMain takes it on OK, which compares against its old path.
            Main.m_Settings.sSQLBackupRootFolder = TextBox1.Text
        End If
    End Sub

    ''' <summary>
    ''' Runs before the check state changes; e.NewValue is the state the item is about to take, so
    ''' changing it here cancels the click.
    ''' </summary>
    Private Sub CheckedListBox1_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles CheckedListBox1.ItemCheck
        Dim sEngine As String, oState As SQLState, oRes As DialogResult
        Dim oFormLogin As FormLogin
        ' Ignores the checks that FillSQLList makes while the list is being filled.
        If bFirst Then Return
        sEngine = CheckedListBox1.Items(e.Index).ToString.ToLower

        For Each oState In lstSQLState
            If oState.sSQLEngine.ToLower = sEngine Then
                ' For sql2000 and sql2005 the engine name is passed to FormLogin through its
                ' shared sSQLServer, and a login dialog is shown; vistadb clears it and needs no
                ' login.
                Select Case sEngine
                    Case "vistadb"
                        FormLogin.sSQLServer = ""
                    Case "sql2000"
                        FormLogin.sSQLServer = sEngine
                    Case "sql2005"
                        FormLogin.sSQLServer = sEngine
                End Select
                If FormLogin.sSQLServer <> "" Then
                    oFormLogin = New FormLogin
                    Try
                        oRes = oFormLogin.ShowDialog()
                        ' If the login is not confirmed, the item keeps its current check mark and
                        ' nothing else changes.
                        If oRes <> DialogResult.OK Then
                            e.NewValue = e.CurrentValue
                            Return
                        End If
                    Finally
                        oFormLogin.Dispose()
                    End Try

                End If

                ' The new state is recorded at once, so later clicks and Button4 see it; ticking
                ' builds the engine's backup folder under the path now in TextBox1, and unticking
                ' clears the stored folder.
                oState.bNewState = IIf(e.NewValue = CheckState.Checked, True, False)
                If oState.bNewState Then
                    'create backup folder
                    If Not Utilities.BuildBackupFolder(TextBox1.Text, sEngine) Then
                        FormMain.ErrorMessage("FormOptions: CheckedListBox1_ItemCheck", "Couldn't create backup folder")
                    End If
                    Select Case sEngine.ToLower
                        Case "sql2000"
                            Main.m_Settings.sBackupFolder = Utilities.ldir
                        Case "sql2005"
                            Main.m_Settings.sBackup2005Folder = Utilities.ldir
                        Case "vistadb"
                            Main.m_Settings.sBackupVistaFolder = Utilities.ldir
                    End Select
                Else
                    Select Case sEngine.ToLower
                        Case "sql2000"
                            Main.m_Settings.sBackupFolder = ""
                        Case "sql2005"
                            Main.m_Settings.sBackup2005Folder = ""
                        Case "vistadb"
                            Main.m_Settings.sBackupVistaFolder = ""

                    End Select
                End If
                ' Stops at the first engine whose name matches the clicked item.
                Exit For

            End If
        Next
    End Sub



End Class
