''' <summary>
''' Plain About box: program name, version and an OK button.
''' </summary>
Public Class FormAbout
    Inherits System.Windows.Forms.Form

    Friend WithEvents LabelName As System.Windows.Forms.Label
    Friend WithEvents LabelVersion As System.Windows.Forms.Label
    Friend WithEvents OK As System.Windows.Forms.Button

    Public Sub New()
        MyBase.New()
        ' The controls are built and laid out in code with fixed pixel positions inside a 314 by
        ' 99 client area.
        Me.LabelName = New System.Windows.Forms.Label
        Me.LabelVersion = New System.Windows.Forms.Label
        Me.OK = New System.Windows.Forms.Button
        Me.LabelName.Location = New System.Drawing.Point(12, 12)
        Me.LabelName.Size = New System.Drawing.Size(290, 20)
        Me.LabelName.Text = "Ralvavan database backup & scheduler"
        Me.LabelVersion.Location = New System.Drawing.Point(12, 36)
        Me.LabelVersion.Size = New System.Drawing.Size(290, 20)
        ' Name and version come from the entry assembly's attributes through Application.
        Me.LabelVersion.Text = Application.ProductName & " " & Application.ProductVersion
        ' Setting DialogResult makes a click close a form shown with ShowDialog and return OK.
        Me.OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OK.Location = New System.Drawing.Point(227, 64)
        Me.OK.Size = New System.Drawing.Size(75, 23)
        Me.OK.Text = "OK"
        Me.AcceptButton = Me.OK
        ' The same button serves as Cancel, so Esc also closes the box with an OK result.
        Me.CancelButton = Me.OK
        Me.ClientSize = New System.Drawing.Size(314, 99)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.LabelName, Me.LabelVersion, Me.OK})
        ' The box is a fixed dialog with no maximize or minimize and no taskbar entry, and it
        ' opens centred on its owner.
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "About"
    End Sub
End Class
