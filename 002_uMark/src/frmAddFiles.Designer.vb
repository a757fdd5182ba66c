Partial Class frmAddFiles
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

    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lvImages As System.Windows.Forms.ListView
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnRemove As System.Windows.Forms.Button
    Friend WithEvents txtOutputDirectory As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents ImagePath As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents btnRemoveAll As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmAddFiles))
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.btnAdd = New System.Windows.Forms.Button
        Me.btnRemove = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtOutputDirectory = New System.Windows.Forms.TextBox
        Me.btnBrowse = New System.Windows.Forms.Button
        Me.btnStart = New System.Windows.Forms.Button
        Me.lvImages = New System.Windows.Forms.ListView
        Me.ImagePath = New System.Windows.Forms.ColumnHeader
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.Label2 = New System.Windows.Forms.Label
        Me.btnCancel = New System.Windows.Forms.Button
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.btnRemoveAll = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(16, 312)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.TabIndex = 0
        Me.btnAdd.Text = "&Add Images"
        '
        'btnRemove
        '
        Me.btnRemove.Location = New System.Drawing.Point(104, 312)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(72, 24)
        Me.btnRemove.TabIndex = 2
        Me.btnRemove.Text = "&Remove"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 352)
        Me.Label1.Name = "Label1"
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Output Directory"
        '
        'txtOutputDirectory
        '
        Me.txtOutputDirectory.Location = New System.Drawing.Point(120, 352)
        Me.txtOutputDirectory.Name = "txtOutputDirectory"
        Me.txtOutputDirectory.ReadOnly = True
        Me.txtOutputDirectory.Size = New System.Drawing.Size(368, 20)
        Me.txtOutputDirectory.TabIndex = 4
        Me.txtOutputDirectory.Text = ""
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(504, 352)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(75, 20)
        Me.btnBrowse.TabIndex = 5
        Me.btnBrowse.Text = "&Browse"
        '
        'btnStart
        '
        Me.btnStart.Location = New System.Drawing.Point(16, 384)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.TabIndex = 6
        Me.btnStart.Text = "&Start"
        '
        'lvImages
        '
        Me.lvImages.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ImagePath})
        Me.lvImages.FullRowSelect = True
        Me.lvImages.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvImages.Location = New System.Drawing.Point(13, 8)
        Me.lvImages.Name = "lvImages"
        Me.lvImages.Size = New System.Drawing.Size(568, 264)
        Me.lvImages.SmallImageList = Me.ImageList1
        Me.lvImages.TabIndex = 7
        Me.lvImages.View = System.Windows.Forms.View.Details
        '
        'ImagePath
        '
        Me.ImagePath.Text = "Images"
        Me.ImagePath.Width = 564
        '
        'ImageList1
        '
        Me.ImageList1.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'Label2
        '
        Me.Label2.ForeColor = System.Drawing.Color.Blue
        Me.Label2.Location = New System.Drawing.Point(16, 288)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(568, 16)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "You can add upto 50 images in the Lite version."
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(104, 384)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "&Cancel"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "BMP, JPG, GIF|*.bmp;*.jpg;*.jpeg;*.gif"
        Me.OpenFileDialog1.Multiselect = True
        Me.OpenFileDialog1.Title = "Select images to apply watermark"
        '
        'btnRemoveAll
        '
        Me.btnRemoveAll.Location = New System.Drawing.Point(192, 312)
        Me.btnRemoveAll.Name = "btnRemoveAll"
        Me.btnRemoveAll.TabIndex = 10
        Me.btnRemoveAll.Text = "R&emove All"
        '
        'frmAddFiles
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(594, 418)
        Me.Controls.Add(Me.btnRemoveAll)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lvImages)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.txtOutputDirectory)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnRemove)
        Me.Controls.Add(Me.btnAdd)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmAddFiles"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Select images to apply watermark"
        Me.ResumeLayout(False)

    End Sub

End Class
