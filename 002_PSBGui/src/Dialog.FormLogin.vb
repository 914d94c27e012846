''' <summary>
''' Login dialog that checks a typed password against the stored hash of the database engine whose
''' description matches the shared sSQLServer. On load it takes that engine's password hash and hint
''' from FormMain.lstSQL, and closes with Cancel if no hash was found. OK hashes the trimmed entry
''' and closes with OK only on a match; the link shows the hint.
''' </summary>
Public Class FormLogin

    ''' <summary>
    ''' Shared so a caller can set it before showing the form; it is matched case-insensitively
    ''' against each engine's trimmed description.
    ''' </summary>
    Public Shared sSQLServer As String = String.Empty
    Private sPassword As String = String.Empty
    Private sPasswordHint As String = String.Empty

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub FormLogin_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        UsernameTextBox.Text = sSQLServer
        ' The first matching engine wins; Exit For stops the scan there.
        For Each db As IDbEngine In FormMain.lstSQL
            If db.GetDescription().Trim().ToLower() = sSQLServer.ToLower() Then
                sPassword = db.GetPassword()
                sPasswordHint = db.GetPasswordHint()
                Exit For
            End If
        Next
        PasswordTextBox.Focus()
        ' Empty both when no engine matched and when the matched engine returned an empty
        ' password.
        If sPassword = String.Empty Then
            MessageBox.Show("Is this your first time? Please use 'Manage Accounts' Tool in Toolbox to register the Administrative password before you can manage the RALVAVAN databases.")
            ' Reusing the cancel handler closes the dialog during Load with a Cancel result.
            Cancel_Click(sender, e)
        End If
    End Sub

    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK.Click
        Dim sPass As String = PasswordTextBox.Text.Trim()
        Dim sMD5 As String
        sMD5 = Utilities.MD5Hash2(sPass)
        If sMD5 <> sPassword Then
            MessageBox.Show("Wrong password" & System.Environment.NewLine & "Please try again", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            PasswordTextBox.Focus()
            ' Blocks the UI thread for half a second after each failed attempt.
            System.Threading.Thread.Sleep(500)
        Else
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub LinkLabel1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkLabel1.Click
        If sPasswordHint = String.Empty Then
            MessageBox.Show("The password hint is empty", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("The password hint is:" & System.Environment.NewLine & sPasswordHint, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub LinkLabel_help_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel_help.LinkClicked
        MessageBox.Show("If the password hint is empty, you have not registered the administrative password yet. Use the 'Manage Accounts' tool (in the toolbox) to register the password then come back and try again.")
    End Sub
End Class
