Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Wizard1 As Gui.Wizard.Wizard
    Friend WithEvents wpConnect As Gui.Wizard.WizardPage
    Friend WithEvents InfoContainer1 As Gui.Wizard.InfoContainer
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents wpEnum As Gui.Wizard.WizardPage
    Friend WithEvents Header1 As Gui.Wizard.Header
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents wpBrowse As Gui.Wizard.WizardPage
    Friend WithEvents Header2 As Gui.Wizard.Header
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents wpFinish As Gui.Wizard.WizardPage
    Friend WithEvents InfoContainer2 As Gui.Wizard.InfoContainer
    Friend WithEvents LinkLabel2 As System.Windows.Forms.LinkLabel
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.Wizard1 = New Gui.Wizard.Wizard
        Me.wpEnum = New Gui.Wizard.WizardPage
        Me.Button3 = New System.Windows.Forms.Button
        Me.TextBox4 = New System.Windows.Forms.TextBox
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.ListView1 = New System.Windows.Forms.ListView
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.Header1 = New Gui.Wizard.Header
        Me.wpConnect = New Gui.Wizard.WizardPage
        Me.InfoContainer1 = New Gui.Wizard.InfoContainer
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.ComboBox1 = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.wpFinish = New Gui.Wizard.WizardPage
        Me.InfoContainer2 = New Gui.Wizard.InfoContainer
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.LinkLabel2 = New System.Windows.Forms.LinkLabel
        Me.TextBox3 = New System.Windows.Forms.TextBox
        Me.Label24 = New System.Windows.Forms.Label
        Me.Label17 = New System.Windows.Forms.Label
        Me.wpBrowse = New Gui.Wizard.WizardPage
        Me.Button2 = New System.Windows.Forms.Button
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Header2 = New Gui.Wizard.Header
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.Label1 = New System.Windows.Forms.Label
        Me.Wizard1.SuspendLayout()
        Me.wpEnum.SuspendLayout()
        Me.wpConnect.SuspendLayout()
        Me.InfoContainer1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.wpFinish.SuspendLayout()
        Me.InfoContainer2.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.wpBrowse.SuspendLayout()
        Me.SuspendLayout()
        '
        'Wizard1
        '
        Me.Wizard1.BackColor = System.Drawing.Color.White
        Me.Wizard1.Controls.Add(Me.wpEnum)
        Me.Wizard1.Controls.Add(Me.wpConnect)
        Me.Wizard1.Controls.Add(Me.wpBrowse)
        Me.Wizard1.Controls.Add(Me.wpFinish)
        Me.Wizard1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Wizard1.Location = New System.Drawing.Point(0, 0)
        Me.Wizard1.Name = "Wizard1"
        Me.Wizard1.Pages.AddRange(New Gui.Wizard.WizardPage() {Me.wpConnect, Me.wpEnum, Me.wpBrowse, Me.wpFinish})
        Me.Wizard1.Size = New System.Drawing.Size(538, 400)
        Me.Wizard1.TabIndex = 0
        '
        'wpEnum
        '
        Me.wpEnum.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(166, Byte), Integer))
        Me.wpEnum.Controls.Add(Me.Button3)
        Me.wpEnum.Controls.Add(Me.TextBox4)
        Me.wpEnum.Controls.Add(Me.CheckBox1)
        Me.wpEnum.Controls.Add(Me.ListView1)
        Me.wpEnum.Controls.Add(Me.Header1)
        Me.wpEnum.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wpEnum.IsFinishPage = False
        Me.wpEnum.Location = New System.Drawing.Point(0, 0)
        Me.wpEnum.Name = "wpEnum"
        Me.wpEnum.Size = New System.Drawing.Size(538, 352)
        Me.wpEnum.TabIndex = 2
        '
        'Button3
        '
        Me.Button3.BackColor = System.Drawing.Color.Lavender
        Me.Button3.Location = New System.Drawing.Point(478, 320)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(33, 23)
        Me.Button3.TabIndex = 4
        Me.Button3.Text = "..."
        Me.ToolTip1.SetToolTip(Me.Button3, "Browse for backup folder")
        Me.Button3.UseVisualStyleBackColor = False
        '
        'TextBox4
        '
        Me.TextBox4.Location = New System.Drawing.Point(79, 322)
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.Size = New System.Drawing.Size(382, 21)
        Me.TextBox4.TabIndex = 3
        Me.TextBox4.Text = "TextBox4"
        Me.ToolTip1.SetToolTip(Me.TextBox4, "Backup folder")
        '
        'CheckBox1
        '
        Me.CheckBox1.Checked = True
        Me.CheckBox1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CheckBox1.Location = New System.Drawing.Point(12, 292)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(438, 24)
        Me.CheckBox1.TabIndex = 2
        Me.CheckBox1.Text = "3. Before import, where to backup the database from the selected account:"
        Me.ToolTip1.SetToolTip(Me.CheckBox1, "Backup existing user database")
        '
        'ListView1
        '
        Me.ListView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4})
        Me.ListView1.FullRowSelect = True
        Me.ListView1.GridLines = True
        Me.ListView1.HideSelection = False
        Me.ListView1.Location = New System.Drawing.Point(8, 81)
        Me.ListView1.MultiSelect = False
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(514, 205)
        Me.ListView1.SmallImageList = Me.ImageList1
        Me.ListView1.TabIndex = 1
        Me.ListView1.UseCompatibleStateImageBehavior = False
        Me.ListView1.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "UserId"
        Me.ColumnHeader1.Width = 63
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "e-mail"
        Me.ColumnHeader2.Width = 152
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "First name"
        Me.ColumnHeader3.Width = 129
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Last Name"
        Me.ColumnHeader4.Width = 158
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "")
        Me.ImageList1.Images.SetKeyName(1, "")
        '
        'Header1
        '
        Me.Header1.BackColor = System.Drawing.SystemColors.Control
        Me.Header1.CausesValidation = False
        Me.Header1.Description = "From the list below select an account for receiving the import files. The old dat" & _
            "a will be  replaced."
        Me.Header1.Image = CType(resources.GetObject("Header1.Image"), System.Drawing.Image)
        Me.Header1.Location = New System.Drawing.Point(0, 0)
        Me.Header1.Name = "Header1"
        Me.Header1.Size = New System.Drawing.Size(536, 64)
        Me.Header1.TabIndex = 0
        Me.Header1.Title = "2. Select an user account"
        '
        'wpConnect
        '
        Me.wpConnect.Controls.Add(Me.InfoContainer1)
        Me.wpConnect.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wpConnect.IsFinishPage = False
        Me.wpConnect.Location = New System.Drawing.Point(0, 0)
        Me.wpConnect.Name = "wpConnect"
        Me.wpConnect.Size = New System.Drawing.Size(538, 352)
        Me.wpConnect.TabIndex = 1
        '
        'InfoContainer1
        '
        Me.InfoContainer1.BackColor = System.Drawing.Color.White
        Me.InfoContainer1.Controls.Add(Me.GroupBox1)
        Me.InfoContainer1.Image = CType(resources.GetObject("InfoContainer1.Image"), System.Drawing.Image)
        Me.InfoContainer1.Location = New System.Drawing.Point(0, 0)
        Me.InfoContainer1.Name = "InfoContainer1"
        Me.InfoContainer1.PageTitle = "Welcome to RALVAVAN Wizard"
        Me.InfoContainer1.Size = New System.Drawing.Size(536, 352)
        Me.InfoContainer1.TabIndex = 0
        '
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(166, Byte), Integer))
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.ComboBox1)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Location = New System.Drawing.Point(170, 97)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(352, 158)
        Me.GroupBox1.TabIndex = 9
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Step 1:"
        '
        'ComboBox1
        '
        Me.ComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox1.Location = New System.Drawing.Point(77, 116)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(239, 21)
        Me.ComboBox1.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.ComboBox1, "List of the available local SQL server engine types")
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(17, 90)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(203, 23)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Select a  database engine type:"
        '
        'wpFinish
        '
        Me.wpFinish.Controls.Add(Me.InfoContainer2)
        Me.wpFinish.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wpFinish.IsFinishPage = True
        Me.wpFinish.Location = New System.Drawing.Point(0, 0)
        Me.wpFinish.Name = "wpFinish"
        Me.wpFinish.Size = New System.Drawing.Size(538, 352)
        Me.wpFinish.TabIndex = 4
        '
        'InfoContainer2
        '
        Me.InfoContainer2.BackColor = System.Drawing.Color.White
        Me.InfoContainer2.Controls.Add(Me.Label24)
        Me.InfoContainer2.Controls.Add(Me.PictureBox1)
        Me.InfoContainer2.Controls.Add(Me.LinkLabel2)
        Me.InfoContainer2.Controls.Add(Me.Label17)
        Me.InfoContainer2.Controls.Add(Me.TextBox3)
        Me.InfoContainer2.Image = CType(resources.GetObject("InfoContainer2.Image"), System.Drawing.Image)
        Me.InfoContainer2.Location = New System.Drawing.Point(0, 0)
        Me.InfoContainer2.Name = "InfoContainer2"
        Me.InfoContainer2.PageTitle = "Import Completed"
        Me.InfoContainer2.Size = New System.Drawing.Size(536, 352)
        Me.InfoContainer2.TabIndex = 2
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(184, 56)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(16, 16)
        Me.PictureBox1.TabIndex = 17
        Me.PictureBox1.TabStop = False
        '
        'LinkLabel2
        '
        Me.LinkLabel2.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.LinkLabel2.Location = New System.Drawing.Point(480, 48)
        Me.LinkLabel2.Name = "LinkLabel2"
        Me.LinkLabel2.Size = New System.Drawing.Size(40, 23)
        Me.LinkLabel2.TabIndex = 16
        Me.LinkLabel2.TabStop = True
        Me.LinkLabel2.Text = "Errors"
        Me.ToolTip1.SetToolTip(Me.LinkLabel2, "Click for view error log")
        Me.LinkLabel2.Visible = False
        '
        'TextBox3
        '
        Me.TextBox3.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(166, Byte), Integer))
        Me.TextBox3.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBox3.Font = New System.Drawing.Font("Tahoma", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.TextBox3.Location = New System.Drawing.Point(184, 134)
        Me.TextBox3.Multiline = True
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.ReadOnly = True
        Me.TextBox3.Size = New System.Drawing.Size(336, 158)
        Me.TextBox3.TabIndex = 15
        Me.TextBox3.Text = "TextBox3"
        Me.ToolTip1.SetToolTip(Me.TextBox3, "Log results")
        '
        'Label24
        '
        Me.Label24.BackColor = System.Drawing.Color.Transparent
        Me.Label24.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label24.Location = New System.Drawing.Point(307, 328)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(192, 24)
        Me.Label24.TabIndex = 14
        Me.Label24.Text = "Click Finish to close this wizard"
        '
        'Label17
        '
        Me.Label17.BackColor = System.Drawing.Color.White
        Me.Label17.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label17.Location = New System.Drawing.Point(208, 48)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(312, 32)
        Me.Label17.TabIndex = 3
        Me.Label17.Text = "The import is successful." & vbCrLf & "Please login to the account to verify"
        '
        'wpBrowse
        '
        Me.wpBrowse.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(166, Byte), Integer))
        Me.wpBrowse.Controls.Add(Me.Button2)
        Me.wpBrowse.Controls.Add(Me.TextBox2)
        Me.wpBrowse.Controls.Add(Me.Label3)
        Me.wpBrowse.Controls.Add(Me.Header2)
        Me.wpBrowse.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wpBrowse.IsFinishPage = False
        Me.wpBrowse.Location = New System.Drawing.Point(0, 0)
        Me.wpBrowse.Name = "wpBrowse"
        Me.wpBrowse.Size = New System.Drawing.Size(538, 352)
        Me.wpBrowse.TabIndex = 3
        '
        'Button2
        '
        Me.Button2.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Button2.Location = New System.Drawing.Point(498, 172)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(24, 23)
        Me.Button2.TabIndex = 4
        Me.Button2.Text = "..."
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(35, 174)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(447, 21)
        Me.TextBox2.TabIndex = 3
        Me.TextBox2.Text = "TextBox2"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(12, 139)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(461, 24)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Browse for the folder that contains the database files (.mdf and .ldf pair):"
        '
        'Header2
        '
        Me.Header2.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(166, Byte), Integer))
        Me.Header2.CausesValidation = False
        Me.Header2.Description = ""
        Me.Header2.Image = CType(resources.GetObject("Header2.Image"), System.Drawing.Image)
        Me.Header2.Location = New System.Drawing.Point(0, 0)
        Me.Header2.Name = "Header2"
        Me.Header2.Size = New System.Drawing.Size(536, 64)
        Me.Header2.TabIndex = 1
        Me.Header2.Title = "Where are the database files?"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Label1.Location = New System.Drawing.Point(17, 32)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(329, 32)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "You are about to import selected database files to an RALVAVAN account."
        '
        'FormMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(534, 400)
        Me.Controls.Add(Me.Wizard1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "FormMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RALVAVAN import wizard"
        Me.Wizard1.ResumeLayout(False)
        Me.wpEnum.ResumeLayout(False)
        Me.wpEnum.PerformLayout()
        Me.wpConnect.ResumeLayout(False)
        Me.InfoContainer1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.wpFinish.ResumeLayout(False)
        Me.InfoContainer2.ResumeLayout(False)
        Me.InfoContainer2.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.wpBrowse.ResumeLayout(False)
        Me.wpBrowse.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
