' Main window of a watermarking tool where the user sets up a text watermark, a logo watermark or
' both, sees each drawn on a sample image, and then opens frmAddFiles to apply them. The text
' controls' handlers tidy their input and call LoadPreview, which copies the control values into
' settings variables and shows what AddText returns. The logo controls work the same way through
' LoadLogoPreview and AddLogo. ShowHideBoxes lays out the form for whichever watermark kinds are
' checked, and btnAddFiles_Click passes those choices on through AddTextMark and AddLogoMark
' before opening frmAddFiles.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Public Class frmMain

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The shadow colour button and swatch are shown and usable only while the shadow is on, and
    ''' the preview is redrawn either way.
    ''' </summary>
    Private Sub chkShadow_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShadow.CheckedChanged
        btnShadowColor.Visible = chkShadow.Checked
        lblShadowColor.Visible = chkShadow.Checked
        btnShadowColor.Enabled = chkShadow.Checked
        LoadPreview()
    End Sub

    ''' <summary>
    ''' ColorDialog1 is shared by all three colour pickers, so it opens on whichever colour was
    ''' picked last. Cancel keeps the colour as it was.
    ''' </summary>
    Private Sub btnTextColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTextColor.Click
        If ColorDialog1.ShowDialog() = System.Windows.Forms.DialogResult.Cancel Then Exit Sub
        lblTextColor.BackColor = ColorDialog1.Color
        LoadPreview()
    End Sub

    ''' <summary>
    ''' Each chosen colour is stored only in the swatch label's BackColor, which LoadPreview or
    ''' LoadLogoPreview later reads as the setting.
    ''' </summary>
    Private Sub btnShadowColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShadowColor.Click
        If ColorDialog1.ShowDialog() = System.Windows.Forms.DialogResult.Cancel Then Exit Sub
        lblShadowColor.BackColor = ColorDialog1.Color
        LoadPreview()
    End Sub

    ''' <summary>
    ''' Doubling steps through the ContentAlignment values row by row, skipping the gaps between
    ''' rows. For example, TopRight is 4 and doubles to 8, which becomes 16 (MiddleLeft).
    ''' MiddleRight is 64 and doubles to 128, which becomes 256 (BottomLeft). BottomRight is 1024
    ''' and doubles to 2048, which wraps to 1 (TopLeft). The nine positions repeat in that cycle.
    ''' </summary>
    Private Sub btnTextAlign_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTextAlign.Click
        Dim al As Integer
        al = btnTextAlign.TextAlign * 2
        If al = 8 Then al = 16
        If al = 128 Then al = 256
        If al = 2048 Then al = 1
        btnTextAlign.TextAlign = al
        LoadPreview()
    End Sub

    Private Sub cmbFontSize_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbFontSize.LostFocus
        ' IsNumeric is false for empty text as well, so a cleared box also resets to 10.
        If Not IsNumeric(cmbFontSize.Text) Then
            cmbFontSize.Text = "10"
        Else
            ' Negative sizes are made positive, so "-14" becomes "14". Zero, which no font can
            ' take, resets to 10 like non-numeric text.
            cmbFontSize.Text = Math.Ceiling(CInt(cmbFontSize.Text))
            If CInt(cmbFontSize.Text) < 1 Then cmbFontSize.Text = cmbFontSize.Text * -1
            If CInt(cmbFontSize.Text) = 0 Then cmbFontSize.Text = "10"
        End If
        LoadPreview()
    End Sub

    ''' <summary>
    ''' Opacity is kept between 0 and 100: "abc" becomes 50, "150" becomes 100, "-5" becomes 0 and
    ''' "33.4" becomes 33.
    ''' </summary>
    Private Sub txtOpacity_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtOpacity.LostFocus
        If Not IsNumeric(txtOpacity.Text) Then
            txtOpacity.Text = "50"
        Else
            txtOpacity.Text = Math.Ceiling(CInt(txtOpacity.Text))
            If CInt(txtOpacity.Text) > 100 Then txtOpacity.Text = 100
            If CInt(txtOpacity.Text) < 1 Then txtOpacity.Text = 0
        End If
        LoadPreview()
    End Sub

    ''' <summary>
    ''' All settings are assigned before AddText is called, so the preview shows the current
    ''' controls. CInt needs numeric text in cmbFontSize and txtOpacity; their LostFocus and Enter
    ''' handlers keep it that way.
    ''' </summary>
    Private Sub LoadPreview()
        WatermarkText = txtWatermarkText.Text
        FontName = cmbFont.Text
        FontSize = CInt(cmbFontSize.Text)
        IsBold = chkBold.Checked
        IsItalic = chkItalic.Checked
        IsUnderline = chkUnderline.Checked
        TextOpacity = CInt(txtOpacity.Text)
        TextColor = lblTextColor.BackColor
        ShadowColor = lblShadowColor.BackColor
        ShowShadow = chkShadow.Checked
        TextAlign = btnTextAlign.TextAlign
        pbTextPreview.Image = AddText(pbSample.Image)
    End Sub

    ''' <summary>
    ''' The text preview is redrawn only when the box loses focus, not on every keystroke.
    ''' </summary>
    Private Sub txtWatermarkText_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtWatermarkText.LostFocus
        LoadPreview()
    End Sub

    Private Sub cmbFont_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbFont.SelectedIndexChanged
        LoadPreview()
    End Sub

    Private Sub chkBold_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkBold.CheckedChanged
        LoadPreview()
    End Sub

    Private Sub chkItalic_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkItalic.CheckedChanged
        LoadPreview()
    End Sub

    Private Sub chkUnderline_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUnderline.CheckedChanged
        LoadPreview()
    End Sub

    ''' <summary>
    ''' Picking from the list supplies a listed size, so no normalisation is needed here.
    ''' </summary>
    Private Sub cmbFontSize_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbFontSize.SelectedIndexChanged
        LoadPreview()
    End Sub

    ''' <summary>
    ''' Enter applies the same normalisation as LostFocus, so the preview updates without
    ''' leaving the box.
    ''' </summary>
    Private Sub cmbFontSize_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cmbFontSize.KeyPress
        If Asc(e.KeyChar) = System.Windows.Forms.Keys.Enter Then cmbFontSize_LostFocus(sender, e)
    End Sub

    ''' <summary>
    ''' This repeats txtOpacity_LostFocus inline instead of calling it, so any change to the
    ''' clamping rules must be made in both places.
    ''' </summary>
    Private Sub txtOpacity_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtOpacity.KeyPress
        If Asc(e.KeyChar) = System.Windows.Forms.Keys.Enter Then
            If Not IsNumeric(txtOpacity.Text) Then
                txtOpacity.Text = "50"
            Else
                txtOpacity.Text = Math.Ceiling(CInt(txtOpacity.Text))
                If CInt(txtOpacity.Text) > 100 Then txtOpacity.Text = 100
                If CInt(txtOpacity.Text) < 1 Then txtOpacity.Text = 0
            End If
            LoadPreview()
        End If
    End Sub

    ''' <summary>
    ''' The logo preview draws pbLogo's image onto pbSample's image. The logo controls stay disabled
    ''' until btnBrowse_Click has loaded a logo, so this normally runs with one present.
    ''' </summary>
    Private Sub LoadLogoPreview()
        LogoAlign = btnLogoAlign.TextAlign
        LogoOpacity = CInt(txtLogoOpacity.Text)
        IsTransparent = chkTransparent.Checked
        TransparentColor = lblTransparent.BackColor
        pbLogoPreview.Image = AddLogo(pbSample.Image, pbLogo.Image)
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        ' The text box and LogoPath take the dialog's file name before the empty-name check, so
        ' they are updated even when the method exits without loading an image.
        OpenFileDialog1.ShowDialog()
        txtLogoPath.Text = OpenFileDialog1.FileName
        LogoPath = OpenFileDialog1.FileName
        If OpenFileDialog1.FileName = "" Then Exit Sub
        ' Image.FromFile keeps the file open for as long as the image lives.
        ' The logo it replaces is disposed, which closes that logo's file.
        Dim oldLogo As System.Drawing.Image = pbLogo.Image
        pbLogo.Image = System.Drawing.Image.FromFile(OpenFileDialog1.FileName)
        If oldLogo IsNot Nothing Then oldLogo.Dispose()
        ' The logo settings unlock only once an image exists. btnAddFiles is enabled here whatever
        ' the checkboxes say, until ShowHideBoxes runs again.
        txtLogoOpacity.Enabled = True
        btnLogoAlign.Enabled = True
        chkTransparent.Enabled = True
        btnAddFiles.Enabled = True
        LoadLogoPreview()
    End Sub

    ''' <summary>
    ''' Uses the same nine-step alignment cycle as btnTextAlign_Click, applied to the logo.
    ''' </summary>
    Private Sub btnLogoAlign_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogoAlign.Click
        Dim al As Integer
        al = btnLogoAlign.TextAlign * 2
        If al = 8 Then al = 16
        If al = 128 Then al = 256
        If al = 2048 Then al = 1
        btnLogoAlign.TextAlign = al
        LoadLogoPreview()
    End Sub

    ''' <summary>
    ''' Uses the same 0 to 100 clamping as txtOpacity_LostFocus, with 50 for non-numeric text.
    ''' </summary>
    Private Sub txtLogoOpacity_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtLogoOpacity.LostFocus
        If Not IsNumeric(txtLogoOpacity.Text) Then
            txtLogoOpacity.Text = "50"
        Else
            txtLogoOpacity.Text = Math.Ceiling(CInt(txtLogoOpacity.Text))
            If CInt(txtLogoOpacity.Text) > 100 Then txtLogoOpacity.Text = 100
            If CInt(txtLogoOpacity.Text) < 1 Then txtLogoOpacity.Text = 0
        End If
        LoadLogoPreview()
    End Sub

    ''' <summary>
    ''' This duplicates txtLogoOpacity_LostFocus inline, so the two must change together.
    ''' </summary>
    Private Sub txtLogoOpacity_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtLogoOpacity.KeyPress
        If Asc(e.KeyChar) = System.Windows.Forms.Keys.Enter Then
            If Not IsNumeric(txtLogoOpacity.Text) Then
                txtLogoOpacity.Text = "50"
            Else
                txtLogoOpacity.Text = Math.Ceiling(CInt(txtLogoOpacity.Text))
                If CInt(txtLogoOpacity.Text) > 100 Then txtLogoOpacity.Text = 100
                If CInt(txtLogoOpacity.Text) < 1 Then txtLogoOpacity.Text = 0
            End If
            LoadLogoPreview()
        End If
    End Sub

    Private Sub chkAddText_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAddText.CheckedChanged
        ShowHideBoxes()
    End Sub

    Private Sub chkAddLogo_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAddLogo.CheckedChanged
        ShowHideBoxes()
    End Sub

    Private Sub btnPickTransCol_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPickTransCol.Click
        If ColorDialog1.ShowDialog() = System.Windows.Forms.DialogResult.Cancel Then Exit Sub
        lblTransparent.BackColor = ColorDialog1.Color
        LoadLogoPreview()
    End Sub

    ''' <summary>
    ''' The transparent-colour swatch and picker are shown only while transparency is on, and the
    ''' logo preview is redrawn for either state.
    ''' </summary>
    Private Sub chkTransparent_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTransparent.CheckedChanged
        lblTransparent.Visible = chkTransparent.Checked
        btnPickTransCol.Visible = chkTransparent.Checked
        btnPickTransCol.Enabled = chkTransparent.Checked
        LoadLogoPreview()
    End Sub

    ''' <summary>
    ''' Starts with the text box "Sample", size 12, shadow on and both opacities at 50.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "uMark Lite " & MarketVersion
        ShowHideBoxes()
        txtWatermarkText.Text = "Sample"
        cmbFontSize.Text = 12
        chkShadow.Checked = True
        btnShadowColor.Enabled = chkShadow.Checked
        txtOpacity.Text = "50"
        txtLogoOpacity.Text = "50"
        ' The font list holds every installed family name. Setting the text to "Verdana" only
        ' fills the box, even if that family is not in the list.
        Dim aFonts As New InstalledFontCollection
        Dim lFamily As System.Drawing.FontFamily
        cmbFont.Items.Clear()
        For Each lFamily In aFonts.Families
            cmbFont.Items.Add(lFamily.Name)
        Next
        cmbFont.Text = "Verdana"
        ' The logo controls stay locked until a logo file is chosen in btnBrowse_Click.
        txtLogoOpacity.Enabled = False
        btnLogoAlign.Enabled = False
        chkTransparent.Enabled = False
        ' Draws the first text preview once every default is in place.
        LoadPreview()
    End Sub

    ''' <summary>
    ''' There are four layouts. With both kinds checked, the text box sits at 40 and the logo box at
    ''' 256, the buttons sit at 480 and the form is 544 high. With one kind, its box moves to 40,
    ''' the buttons rise to 264 and the form shrinks to 332. Neither kind hides both boxes and
    ''' disables btnAddFiles.
    ''' </summary>
    Private Sub ShowHideBoxes()
        If chkAddText.Checked And chkAddLogo.Checked Then
            gbText.Top = 40
            gbLogo.Top = 256
            btnAddFiles.Top = 480
            btnUMarkPro.Top = 480
            btnAbout.Top = 480
            btnExit.Top = 480
            Me.Height = 544
            gbText.Visible = True
            gbLogo.Visible = True
            btnAddFiles.Enabled = True
        ElseIf chkAddText.Checked And Not chkAddLogo.Checked Then
            gbText.Top = 40
            gbLogo.Visible = False
            gbLogo.Top = 256
            gbText.Visible = True
            btnAddFiles.Top = 264
            btnAbout.Top = 264
            btnUMarkPro.Top = 264
            btnExit.Top = 264
            Me.Height = 332
            btnAddFiles.Enabled = True
        ElseIf Not chkAddText.Checked And chkAddLogo.Checked Then
            gbLogo.Visible = True
            gbLogo.Top = 40
            ' The hidden text box is moved to the lower slot so it does not overlap the logo box
            ' now at 40.
            gbText.Top = 256
            gbText.Visible = False
            btnAddFiles.Top = 264
            btnAbout.Top = 264
            btnUMarkPro.Top = 264
            btnExit.Top = 264
            Me.Height = 332
            btnAddFiles.Enabled = True
        Else
            gbText.Top = 40
            gbLogo.Top = 256
            gbText.Visible = False
            gbLogo.Visible = False
            btnAddFiles.Top = 264
            btnAbout.Top = 264
            btnUMarkPro.Top = 264
            btnExit.Top = 264
            Me.Height = 332
            btnAddFiles.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Checks that each chosen watermark kind has its input: non-blank text for a text mark, a
    ''' loaded image for a logo mark. Only then are the two flags set and frmAddFiles opened modally
    ''' over this form.
    ''' </summary>
    Private Sub btnAddFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddFiles.Click
        If chkAddText.Checked And txtWatermarkText.Text.Trim = "" Then
            MsgBox("Please specify the text to be added as watermark", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        If chkAddLogo.Checked And pbLogo.Image Is Nothing Then
            MsgBox("Please select a logo to be added as watermark", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        AddTextMark = chkAddText.Checked
        AddLogoMark = chkAddLogo.Checked
        Dim frm As New frmAddFiles
        frm.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' End stops the whole program at once, without raising the forms' closing events.
    ''' </summary>
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        End
    End Sub

    Private Sub btnAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAbout.Click
        Dim frm As New frmAbout
        frm.ShowDialog(Me)
    End Sub

    Private Sub gbText_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles gbText.Enter

    End Sub

    ''' <summary>
    ''' Process.Start with a web address opens it in the system's default browser.
    ''' </summary>
    Private Sub btnUMarkPro_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUMarkPro.Click
        Process.Start("http://www.vendor.example/umark/DownloadUmark.aspx?o=Lite")
    End Sub
End Class
