Partial Public Class frmMain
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
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblTextColor As System.Windows.Forms.Label
    Friend WithEvents chkShadow As System.Windows.Forms.CheckBox
    Friend WithEvents lblShadowColor As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtWatermarkText As System.Windows.Forms.TextBox
    Friend WithEvents btnTextColor As System.Windows.Forms.Button
    Friend WithEvents btnShadowColor As System.Windows.Forms.Button
    Friend WithEvents cmbFont As System.Windows.Forms.ComboBox
    Friend WithEvents cmbFontSize As System.Windows.Forms.ComboBox
    Friend WithEvents txtOpacity As System.Windows.Forms.TextBox
    Friend WithEvents chkBold As System.Windows.Forms.CheckBox
    Friend WithEvents chkItalic As System.Windows.Forms.CheckBox
    Friend WithEvents chkAddText As System.Windows.Forms.CheckBox
    Friend WithEvents chkUnderline As System.Windows.Forms.CheckBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents pbSample As System.Windows.Forms.PictureBox
    Friend WithEvents ColorDialog1 As System.Windows.Forms.ColorDialog
    Friend WithEvents btnTextAlign As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents pbTextPreview As System.Windows.Forms.PictureBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtLogoPath As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents pbLogo As System.Windows.Forms.PictureBox
    Friend WithEvents btnLogoAlign As System.Windows.Forms.Button
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtLogoOpacity As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents pbLogoPreview As System.Windows.Forms.PictureBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents chkAddLogo As System.Windows.Forms.CheckBox
    Friend WithEvents gbText As System.Windows.Forms.GroupBox
    Friend WithEvents gbLogo As System.Windows.Forms.GroupBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents btnPickTransCol As System.Windows.Forms.Button
    Friend WithEvents lblTransparent As System.Windows.Forms.Label
    Friend WithEvents chkTransparent As System.Windows.Forms.CheckBox
    Friend WithEvents btnAddFiles As System.Windows.Forms.Button
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents btnAbout As System.Windows.Forms.Button
    Friend WithEvents btnUMarkPro As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMain))
        Me.gbText = New System.Windows.Forms.GroupBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.chkUnderline = New System.Windows.Forms.CheckBox
        Me.chkItalic = New System.Windows.Forms.CheckBox
        Me.chkBold = New System.Windows.Forms.CheckBox
        Me.cmbFontSize = New System.Windows.Forms.ComboBox
        Me.cmbFont = New System.Windows.Forms.ComboBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtOpacity = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.btnShadowColor = New System.Windows.Forms.Button
        Me.lblShadowColor = New System.Windows.Forms.Label
        Me.chkShadow = New System.Windows.Forms.CheckBox
        Me.btnTextColor = New System.Windows.Forms.Button
        Me.lblTextColor = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtWatermarkText = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnTextAlign = New System.Windows.Forms.Button
        Me.pbTextPreview = New System.Windows.Forms.PictureBox
        Me.pbSample = New System.Windows.Forms.PictureBox
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog
        Me.gbLogo = New System.Windows.Forms.GroupBox
        Me.btnPickTransCol = New System.Windows.Forms.Button
        Me.lblTransparent = New System.Windows.Forms.Label
        Me.chkTransparent = New System.Windows.Forms.CheckBox
        Me.pbLogo = New System.Windows.Forms.PictureBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.txtLogoOpacity = New System.Windows.Forms.TextBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.btnLogoAlign = New System.Windows.Forms.Button
        Me.Label8 = New System.Windows.Forms.Label
        Me.pbLogoPreview = New System.Windows.Forms.PictureBox
        Me.btnBrowse = New System.Windows.Forms.Button
        Me.txtLogoPath = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.chkAddText = New System.Windows.Forms.CheckBox
        Me.chkAddLogo = New System.Windows.Forms.CheckBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.btnAddFiles = New System.Windows.Forms.Button
        Me.Label14 = New System.Windows.Forms.Label
        Me.btnExit = New System.Windows.Forms.Button
        Me.btnAbout = New System.Windows.Forms.Button
        Me.btnUMarkPro = New System.Windows.Forms.Button
        Me.gbText.SuspendLayout()
        Me.gbLogo.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbText
        '
        Me.gbText.Controls.Add(Me.Label3)
        Me.gbText.Controls.Add(Me.Label7)
        Me.gbText.Controls.Add(Me.Label11)
        Me.gbText.Controls.Add(Me.chkUnderline)
        Me.gbText.Controls.Add(Me.chkItalic)
        Me.gbText.Controls.Add(Me.chkBold)
        Me.gbText.Controls.Add(Me.cmbFontSize)
        Me.gbText.Controls.Add(Me.cmbFont)
        Me.gbText.Controls.Add(Me.Label5)
        Me.gbText.Controls.Add(Me.txtOpacity)
        Me.gbText.Controls.Add(Me.Label4)
        Me.gbText.Controls.Add(Me.btnShadowColor)
        Me.gbText.Controls.Add(Me.lblShadowColor)
        Me.gbText.Controls.Add(Me.chkShadow)
        Me.gbText.Controls.Add(Me.btnTextColor)
        Me.gbText.Controls.Add(Me.lblTextColor)
        Me.gbText.Controls.Add(Me.Label2)
        Me.gbText.Controls.Add(Me.txtWatermarkText)
        Me.gbText.Controls.Add(Me.Label1)
        Me.gbText.Controls.Add(Me.btnTextAlign)
        Me.gbText.Controls.Add(Me.pbTextPreview)
        Me.gbText.Location = New System.Drawing.Point(12, 40)
        Me.gbText.Name = "gbText"
        Me.gbText.Size = New System.Drawing.Size(768, 208)
        Me.gbText.TabIndex = 0
        Me.gbText.TabStop = False
        Me.gbText.Text = "Text"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(504, 24)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(100, 16)
        Me.Label3.TabIndex = 28
        Me.Label3.Text = "Preview"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(264, 88)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(64, 23)
        Me.Label7.TabIndex = 27
        Me.Label7.Text = "Placement"
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(152, 152)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(24, 16)
        Me.Label11.TabIndex = 26
        Me.Label11.Text = "%"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkUnderline
        '
        Me.chkUnderline.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkUnderline.Location = New System.Drawing.Point(408, 56)
        Me.chkUnderline.Name = "chkUnderline"
        Me.chkUnderline.Size = New System.Drawing.Size(80, 24)
        Me.chkUnderline.TabIndex = 7
        Me.chkUnderline.Text = "&Underline"
        '
        'chkItalic
        '
        Me.chkItalic.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkItalic.Location = New System.Drawing.Point(336, 56)
        Me.chkItalic.Name = "chkItalic"
        Me.chkItalic.Size = New System.Drawing.Size(64, 24)
        Me.chkItalic.TabIndex = 6
        Me.chkItalic.Text = "&Italic"
        '
        'chkBold
        '
        Me.chkBold.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkBold.Location = New System.Drawing.Point(272, 56)
        Me.chkBold.Name = "chkBold"
        Me.chkBold.Size = New System.Drawing.Size(56, 24)
        Me.chkBold.TabIndex = 5
        Me.chkBold.Text = "B&old"
        '
        'cmbFontSize
        '
        Me.cmbFontSize.Items.AddRange(New Object() {"6", "8", "10", "12", "14", "16", "20", "24", "32"})
        Me.cmbFontSize.Location = New System.Drawing.Point(216, 56)
        Me.cmbFontSize.Name = "cmbFontSize"
        Me.cmbFontSize.Size = New System.Drawing.Size(40, 21)
        Me.cmbFontSize.TabIndex = 4
        '
        'cmbFont
        '
        Me.cmbFont.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFont.Items.AddRange(New Object() {"Arial", "Verdana", "Times New Roman", "Courier New"})
        Me.cmbFont.Location = New System.Drawing.Point(96, 56)
        Me.cmbFont.Name = "cmbFont"
        Me.cmbFont.Size = New System.Drawing.Size(112, 21)
        Me.cmbFont.TabIndex = 3
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(8, 56)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(32, 23)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = "Font"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtOpacity
        '
        Me.txtOpacity.Location = New System.Drawing.Point(96, 152)
        Me.txtOpacity.Name = "txtOpacity"
        Me.txtOpacity.Size = New System.Drawing.Size(48, 20)
        Me.txtOpacity.TabIndex = 11
        Me.txtOpacity.Text = "100"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 152)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(80, 16)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "Opacity"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnShadowColor
        '
        Me.btnShadowColor.Location = New System.Drawing.Point(128, 120)
        Me.btnShadowColor.Name = "btnShadowColor"
        Me.btnShadowColor.Size = New System.Drawing.Size(72, 20)
        Me.btnShadowColor.TabIndex = 10
        Me.btnShadowColor.Text = "Pick Colo&r"
        '
        'lblShadowColor
        '
        Me.lblShadowColor.BackColor = System.Drawing.Color.Black
        Me.lblShadowColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblShadowColor.Location = New System.Drawing.Point(96, 120)
        Me.lblShadowColor.Name = "lblShadowColor"
        Me.lblShadowColor.Size = New System.Drawing.Size(18, 18)
        Me.lblShadowColor.TabIndex = 7
        '
        'chkShadow
        '
        Me.chkShadow.Location = New System.Drawing.Point(8, 120)
        Me.chkShadow.Name = "chkShadow"
        Me.chkShadow.Size = New System.Drawing.Size(64, 16)
        Me.chkShadow.TabIndex = 9
        Me.chkShadow.Text = "S&hadow"
        '
        'btnTextColor
        '
        Me.btnTextColor.Location = New System.Drawing.Point(128, 88)
        Me.btnTextColor.Name = "btnTextColor"
        Me.btnTextColor.Size = New System.Drawing.Size(75, 20)
        Me.btnTextColor.TabIndex = 8
        Me.btnTextColor.Text = "Pic&k Color"
        '
        'lblTextColor
        '
        Me.lblTextColor.BackColor = System.Drawing.Color.White
        Me.lblTextColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblTextColor.Location = New System.Drawing.Point(96, 88)
        Me.lblTextColor.Name = "lblTextColor"
        Me.lblTextColor.Size = New System.Drawing.Size(18, 18)
        Me.lblTextColor.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 88)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(64, 16)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Text Color"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtWatermarkText
        '
        Me.txtWatermarkText.Location = New System.Drawing.Point(96, 24)
        Me.txtWatermarkText.MaxLength = 100
        Me.txtWatermarkText.Name = "txtWatermarkText"
        Me.txtWatermarkText.Size = New System.Drawing.Size(392, 20)
        Me.txtWatermarkText.TabIndex = 2
        Me.txtWatermarkText.Text = ""
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Watermark text"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnTextAlign
        '
        Me.btnTextAlign.Location = New System.Drawing.Point(336, 88)
        Me.btnTextAlign.Name = "btnTextAlign"
        Me.btnTextAlign.Size = New System.Drawing.Size(152, 104)
        Me.btnTextAlign.TabIndex = 12
        Me.btnTextAlign.Text = "Click to change"
        Me.btnTextAlign.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'pbTextPreview
        '
        Me.pbTextPreview.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbTextPreview.Image = CType(resources.GetObject("pbTextPreview.Image"), System.Drawing.Image)
        Me.pbTextPreview.Location = New System.Drawing.Point(504, 56)
        Me.pbTextPreview.Name = "pbTextPreview"
        Me.pbTextPreview.Size = New System.Drawing.Size(250, 137)
        Me.pbTextPreview.TabIndex = 3
        Me.pbTextPreview.TabStop = False
        '
        'pbSample
        '
        Me.pbSample.Image = CType(resources.GetObject("pbSample.Image"), System.Drawing.Image)
        Me.pbSample.Location = New System.Drawing.Point(672, 472)
        Me.pbSample.Name = "pbSample"
        Me.pbSample.Size = New System.Drawing.Size(120, 88)
        Me.pbSample.TabIndex = 2
        Me.pbSample.TabStop = False
        Me.pbSample.Visible = False
        '
        'gbLogo
        '
        Me.gbLogo.Controls.Add(Me.btnPickTransCol)
        Me.gbLogo.Controls.Add(Me.lblTransparent)
        Me.gbLogo.Controls.Add(Me.chkTransparent)
        Me.gbLogo.Controls.Add(Me.pbLogo)
        Me.gbLogo.Controls.Add(Me.Label12)
        Me.gbLogo.Controls.Add(Me.Label9)
        Me.gbLogo.Controls.Add(Me.txtLogoOpacity)
        Me.gbLogo.Controls.Add(Me.Label10)
        Me.gbLogo.Controls.Add(Me.btnLogoAlign)
        Me.gbLogo.Controls.Add(Me.Label8)
        Me.gbLogo.Controls.Add(Me.pbLogoPreview)
        Me.gbLogo.Controls.Add(Me.btnBrowse)
        Me.gbLogo.Controls.Add(Me.txtLogoPath)
        Me.gbLogo.Controls.Add(Me.Label6)
        Me.gbLogo.Location = New System.Drawing.Point(12, 256)
        Me.gbLogo.Name = "gbLogo"
        Me.gbLogo.Size = New System.Drawing.Size(768, 208)
        Me.gbLogo.TabIndex = 3
        Me.gbLogo.TabStop = False
        Me.gbLogo.Text = "Logo"
        '
        'btnPickTransCol
        '
        Me.btnPickTransCol.Enabled = False
        Me.btnPickTransCol.Location = New System.Drawing.Point(416, 56)
        Me.btnPickTransCol.Name = "btnPickTransCol"
        Me.btnPickTransCol.Size = New System.Drawing.Size(72, 20)
        Me.btnPickTransCol.TabIndex = 16
        Me.btnPickTransCol.Text = "Pick &Color"
        Me.btnPickTransCol.Visible = False
        '
        'lblTransparent
        '
        Me.lblTransparent.BackColor = System.Drawing.Color.Black
        Me.lblTransparent.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblTransparent.Location = New System.Drawing.Point(384, 56)
        Me.lblTransparent.Name = "lblTransparent"
        Me.lblTransparent.Size = New System.Drawing.Size(18, 18)
        Me.lblTransparent.TabIndex = 34
        Me.lblTransparent.Visible = False
        '
        'chkTransparent
        '
        Me.chkTransparent.Location = New System.Drawing.Point(264, 56)
        Me.chkTransparent.Name = "chkTransparent"
        Me.chkTransparent.Size = New System.Drawing.Size(120, 16)
        Me.chkTransparent.TabIndex = 15
        Me.chkTransparent.Text = "Tra&nsparent Color"
        '
        'pbLogo
        '
        Me.pbLogo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbLogo.Location = New System.Drawing.Point(264, 88)
        Me.pbLogo.Name = "pbLogo"
        Me.pbLogo.Size = New System.Drawing.Size(224, 104)
        Me.pbLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pbLogo.TabIndex = 31
        Me.pbLogo.TabStop = False
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(504, 24)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(100, 16)
        Me.Label12.TabIndex = 30
        Me.Label12.Text = "Preview"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(152, 56)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(24, 23)
        Me.Label9.TabIndex = 29
        Me.Label9.Text = "%"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtLogoOpacity
        '
        Me.txtLogoOpacity.Location = New System.Drawing.Point(96, 56)
        Me.txtLogoOpacity.Name = "txtLogoOpacity"
        Me.txtLogoOpacity.Size = New System.Drawing.Size(48, 20)
        Me.txtLogoOpacity.TabIndex = 14
        Me.txtLogoOpacity.Text = "100"
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(16, 56)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(56, 23)
        Me.Label10.TabIndex = 28
        Me.Label10.Text = "Opacity"
        '
        'btnLogoAlign
        '
        Me.btnLogoAlign.Location = New System.Drawing.Point(96, 88)
        Me.btnLogoAlign.Name = "btnLogoAlign"
        Me.btnLogoAlign.Size = New System.Drawing.Size(152, 104)
        Me.btnLogoAlign.TabIndex = 17
        Me.btnLogoAlign.Text = "Click to change"
        Me.btnLogoAlign.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(16, 88)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(72, 23)
        Me.Label8.TabIndex = 4
        Me.Label8.Text = "Placement"
        '
        'pbLogoPreview
        '
        Me.pbLogoPreview.BackColor = System.Drawing.Color.Transparent
        Me.pbLogoPreview.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbLogoPreview.Image = CType(resources.GetObject("pbLogoPreview.Image"), System.Drawing.Image)
        Me.pbLogoPreview.Location = New System.Drawing.Point(504, 56)
        Me.pbLogoPreview.Name = "pbLogoPreview"
        Me.pbLogoPreview.Size = New System.Drawing.Size(250, 137)
        Me.pbLogoPreview.TabIndex = 3
        Me.pbLogoPreview.TabStop = False
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(416, 24)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(75, 20)
        Me.btnBrowse.TabIndex = 13
        Me.btnBrowse.Text = "&Browse"
        '
        'txtLogoPath
        '
        Me.txtLogoPath.Location = New System.Drawing.Point(96, 24)
        Me.txtLogoPath.Name = "txtLogoPath"
        Me.txtLogoPath.ReadOnly = True
        Me.txtLogoPath.Size = New System.Drawing.Size(304, 20)
        Me.txtLogoPath.TabIndex = 1
        Me.txtLogoPath.Text = ""
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(16, 24)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(48, 23)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "Logo"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "BMP, JPG, GIF|*.bmp;*.jpg;*.jpeg;*.gif"
        Me.OpenFileDialog1.Title = "Select an image"
        '
        'chkAddText
        '
        Me.chkAddText.Location = New System.Drawing.Point(264, 8)
        Me.chkAddText.Name = "chkAddText"
        Me.chkAddText.Size = New System.Drawing.Size(48, 24)
        Me.chkAddText.TabIndex = 0
        Me.chkAddText.Text = "&Text"
        '
        'chkAddLogo
        '
        Me.chkAddLogo.Location = New System.Drawing.Point(328, 8)
        Me.chkAddLogo.Name = "chkAddLogo"
        Me.chkAddLogo.Size = New System.Drawing.Size(56, 24)
        Me.chkAddLogo.TabIndex = 1
        Me.chkAddLogo.Text = "&Logo"
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(12, 8)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(240, 23)
        Me.Label13.TabIndex = 6
        Me.Label13.Text = "What would you like to add as a watermark?"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnAddFiles
        '
        Me.btnAddFiles.Enabled = False
        Me.btnAddFiles.Location = New System.Drawing.Point(12, 480)
        Me.btnAddFiles.Name = "btnAddFiles"
        Me.btnAddFiles.Size = New System.Drawing.Size(232, 23)
        Me.btnAddFiles.TabIndex = 18
        Me.btnAddFiles.Text = "&Select images to apply watermark"
        '
        'Label14
        '
        Me.Label14.ForeColor = System.Drawing.Color.Red
        Me.Label14.Location = New System.Drawing.Point(384, 8)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(400, 23)
        Me.Label14.TabIndex = 11
        Me.Label14.Text = "If the logo and the text position are same then the logo will overlap the text"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(704, 480)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.TabIndex = 21
        Me.btnExit.Text = "E&xit"
        '
        'btnAbout
        '
        Me.btnAbout.Location = New System.Drawing.Point(616, 480)
        Me.btnAbout.Name = "btnAbout"
        Me.btnAbout.TabIndex = 20
        Me.btnAbout.Text = "&About"
        '
        'btnUMarkPro
        '
        Me.btnUMarkPro.Location = New System.Drawing.Point(440, 480)
        Me.btnUMarkPro.Name = "btnUMarkPro"
        Me.btnUMarkPro.Size = New System.Drawing.Size(160, 24)
        Me.btnUMarkPro.TabIndex = 19
        Me.btnUMarkPro.Text = "T&ry uMark Professional"
        '
        'frmMain
        '
        Me.AcceptButton = Me.btnAddFiles
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(792, 510)
        Me.Controls.Add(Me.btnUMarkPro)
        Me.Controls.Add(Me.btnAbout)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.chkAddLogo)
        Me.Controls.Add(Me.chkAddText)
        Me.Controls.Add(Me.gbLogo)
        Me.Controls.Add(Me.gbText)
        Me.Controls.Add(Me.pbSample)
        Me.Controls.Add(Me.btnAddFiles)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.gbText.ResumeLayout(False)
        Me.gbLogo.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
