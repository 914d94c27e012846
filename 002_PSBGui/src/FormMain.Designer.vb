Partial Class FormMain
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents leftPanel As System.Windows.Forms.Panel
    Friend WithEvents pagePanel As System.Windows.Forms.Panel
    Friend WithEvents MozPane1 As Pabo.MozBar.MozPane
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents MozItem1 As Pabo.MozBar.MozItem
    Friend WithEvents MozItem2 As Pabo.MozBar.MozItem
    Friend WithEvents MozItem3 As Pabo.MozBar.MozItem
    Friend WithEvents MozItem5 As Pabo.MozBar.MozItem
    Friend WithEvents MozItem6 As Pabo.MozBar.MozItem
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ImageList2 As System.Windows.Forms.ImageList
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.leftPanel = New System.Windows.Forms.Panel()
        Me.MozPane1 = New Pabo.MozBar.MozPane()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.MozItem1 = New Pabo.MozBar.MozItem()
        Me.MozItem2 = New Pabo.MozBar.MozItem()
        Me.MozItem3 = New Pabo.MozBar.MozItem()
        Me.MozItem5 = New Pabo.MozBar.MozItem()
        Me.MozItem6 = New Pabo.MozBar.MozItem()
        Me.pagePanel = New System.Windows.Forms.Panel()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader()
        Me.ImageList2 = New System.Windows.Forms.ImageList(Me.components)
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.leftPanel.SuspendLayout()
        CType(Me.MozPane1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MozPane1.SuspendLayout()
        Me.pagePanel.SuspendLayout()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'leftPanel
        '
        Me.leftPanel.BackColor = System.Drawing.Color.White
        Me.leftPanel.Controls.Add(Me.MozPane1)
        Me.leftPanel.Dock = System.Windows.Forms.DockStyle.Left
        Me.leftPanel.Location = New System.Drawing.Point(0, 0)
        Me.leftPanel.Name = "leftPanel"
        Me.leftPanel.Size = New System.Drawing.Size(80, 318)
        Me.leftPanel.TabIndex = 0
        '
        'MozPane1
        '
        Me.MozPane1.ImageList = Me.ImageList1
        Me.MozPane1.Items.AddRange(New Pabo.MozBar.MozItem() {Me.MozItem1, Me.MozItem2, Me.MozItem3, Me.MozItem5, Me.MozItem6})
        Me.MozPane1.Location = New System.Drawing.Point(0, 0)
        Me.MozPane1.Name = "MozPane1"
        Me.MozPane1.Size = New System.Drawing.Size(80, 298)
        Me.MozPane1.TabIndex = 0
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "")
        Me.ImageList1.Images.SetKeyName(1, "")
        Me.ImageList1.Images.SetKeyName(2, "")
        Me.ImageList1.Images.SetKeyName(3, "")
        Me.ImageList1.Images.SetKeyName(4, "")
        '
        'MozItem1
        '
        Me.MozItem1.Images.Focus = -1
        Me.MozItem1.Images.FocusImage = Nothing
        Me.MozItem1.Images.Normal = 0
        Me.MozItem1.Images.NormalImage = CType(resources.GetObject("resource.NormalImage"), System.Drawing.Image)
        Me.MozItem1.Images.Selected = -1
        Me.MozItem1.Images.SelectedImage = Nothing
        Me.MozItem1.Location = New System.Drawing.Point(2, 2)
        Me.MozItem1.Name = "MozItem1"
        Me.MozItem1.Size = New System.Drawing.Size(76, 41)
        Me.MozItem1.TabIndex = 0
        Me.MozItem1.Text = "Setup"
        '
        'MozItem2
        '
        Me.MozItem2.Images.Focus = -1
        Me.MozItem2.Images.FocusImage = Nothing
        Me.MozItem2.Images.Normal = 1
        Me.MozItem2.Images.NormalImage = CType(resources.GetObject("resource.NormalImage1"), System.Drawing.Image)
        Me.MozItem2.Images.Selected = -1
        Me.MozItem2.Images.SelectedImage = Nothing
        Me.MozItem2.Location = New System.Drawing.Point(2, 45)
        Me.MozItem2.Name = "MozItem2"
        Me.MozItem2.Size = New System.Drawing.Size(76, 41)
        Me.MozItem2.TabIndex = 1
        Me.MozItem2.Text = "Backup"
        '
        'MozItem3
        '
        Me.MozItem3.Images.Focus = -1
        Me.MozItem3.Images.FocusImage = Nothing
        Me.MozItem3.Images.Normal = 2
        Me.MozItem3.Images.NormalImage = CType(resources.GetObject("resource.NormalImage2"), System.Drawing.Image)
        Me.MozItem3.Images.Selected = -1
        Me.MozItem3.Images.SelectedImage = Nothing
        Me.MozItem3.Location = New System.Drawing.Point(2, 88)
        Me.MozItem3.Name = "MozItem3"
        Me.MozItem3.Size = New System.Drawing.Size(76, 41)
        Me.MozItem3.TabIndex = 2
        Me.MozItem3.Text = "View log"
        '
        'MozItem5
        '
        Me.MozItem5.Images.Focus = -1
        Me.MozItem5.Images.FocusImage = Nothing
        Me.MozItem5.Images.Normal = 3
        Me.MozItem5.Images.NormalImage = CType(resources.GetObject("resource.NormalImage3"), System.Drawing.Image)
        Me.MozItem5.Images.Selected = -1
        Me.MozItem5.Images.SelectedImage = Nothing
        Me.MozItem5.Location = New System.Drawing.Point(2, 131)
        Me.MozItem5.Name = "MozItem5"
        Me.MozItem5.Size = New System.Drawing.Size(76, 41)
        Me.MozItem5.TabIndex = 4
        Me.MozItem5.Text = "Help"
        '
        'MozItem6
        '
        Me.MozItem6.Images.Focus = -1
        Me.MozItem6.Images.FocusImage = Nothing
        Me.MozItem6.Images.Normal = 4
        Me.MozItem6.Images.NormalImage = CType(resources.GetObject("resource.NormalImage4"), System.Drawing.Image)
        Me.MozItem6.Images.Selected = -1
        Me.MozItem6.Images.SelectedImage = Nothing
        Me.MozItem6.Location = New System.Drawing.Point(2, 174)
        Me.MozItem6.Name = "MozItem6"
        Me.MozItem6.Size = New System.Drawing.Size(76, 41)
        Me.MozItem6.TabIndex = 5
        Me.MozItem6.Text = "About"
        Me.MozItem6.Visible = False
        '
        'pagePanel
        '
        Me.pagePanel.BackColor = System.Drawing.Color.Khaki
        Me.pagePanel.Controls.Add(Me.PictureBox3)
        Me.pagePanel.Controls.Add(Me.PictureBox2)
        Me.pagePanel.Controls.Add(Me.PictureBox1)
        Me.pagePanel.Controls.Add(Me.ListView1)
        Me.pagePanel.Controls.Add(Me.Button1)
        Me.pagePanel.Controls.Add(Me.Label1)
        Me.pagePanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pagePanel.Location = New System.Drawing.Point(80, 0)
        Me.pagePanel.Name = "pagePanel"
        Me.pagePanel.Size = New System.Drawing.Size(434, 318)
        Me.pagePanel.TabIndex = 1
        '
        'PictureBox3
        '
        Me.PictureBox3.Image = CType(resources.GetObject("PictureBox3.Image"), System.Drawing.Image)
        Me.PictureBox3.Location = New System.Drawing.Point(24, 11)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(16, 16)
        Me.PictureBox3.TabIndex = 8
        Me.PictureBox3.TabStop = False
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(24, 11)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(16, 16)
        Me.PictureBox2.TabIndex = 7
        Me.PictureBox2.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(24, 11)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(16, 16)
        Me.PictureBox1.TabIndex = 6
        Me.PictureBox1.TabStop = False
        '
        'ListView1
        '
        Me.ListView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me.ListView1.FullRowSelect = True
        Me.ListView1.GridLines = True
        Me.ListView1.HideSelection = False
        Me.ListView1.Location = New System.Drawing.Point(16, 40)
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(400, 242)
        Me.ListView1.SmallImageList = Me.ImageList2
        Me.ListView1.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.ListView1, "Last backup status")
        Me.ListView1.UseCompatibleStateImageBehavior = False
        Me.ListView1.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Message"
        Me.ColumnHeader1.Width = 258
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Time"
        Me.ColumnHeader2.Width = 119
        '
        'ImageList2
        '
        Me.ImageList2.ImageStream = CType(resources.GetObject("ImageList2.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList2.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList2.Images.SetKeyName(0, "")
        Me.ImageList2.Images.SetKeyName(1, "")
        Me.ImageList2.Images.SetKeyName(2, "")
        '
        'Button1
        '
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Button1.Image = CType(resources.GetObject("Button1.Image"), System.Drawing.Image)
        Me.Button1.Location = New System.Drawing.Point(392, 8)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(24, 24)
        Me.Button1.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.Button1, "Refresh")
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(48, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(336, 24)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Last backup status:"
        '
        'FormMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(514, 318)
        Me.Controls.Add(Me.pagePanel)
        Me.Controls.Add(Me.leftPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "FormMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Ralvavan database backup & scheduler"
        Me.leftPanel.ResumeLayout(False)
        CType(Me.MozPane1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MozPane1.ResumeLayout(False)
        Me.pagePanel.ResumeLayout(False)
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
