' Provides the watermark settings window as one shared instance that hides instead of closing,
' sets its captions once when it is initialized, and fills its controls from the shared `_WMark`
' object each time it loads. `LoadWatermark` copies `_WMark` into the controls and shows only the
' group boxes for the watermark's type. The event handlers write user changes back into `_WMark`
' and then call `ReflectWaterMark` to refresh. Order matters during loading: the position is read
' before the tiling boxes are set, and the show/hide helpers run again after every value is in
' place. A grid of clickable character labels lets the user insert symbols into the watermark
' text.
Imports System.ComponentModel
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows

Partial Public Class WatermarkSettingsWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Creates the window on first access and hands back the same object afterwards. Because
    ''' `Closing` only hides it, one window object, with its control state, is reused for every
    ''' showing.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As WatermarkSettingsWindow
        Get
            If _Instance Is Nothing Then
                _Instance = New WatermarkSettingsWindow()
            End If

            Return _Instance
        End Get
    End Property

    ''' <summary>
    ''' A WPF window cannot be shown again once closed, so cancelling the close and hiding keeps the
    ''' shared `Instance` usable for the next `Show`.
    ''' </summary>
    Private Sub WatermarkSettingsWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        e.Cancel = True
        Me.Hide()
    End Sub

    ''' <summary>
    ''' `Initialized` runs once per window object, before `Loaded`, so fonts and translated captions
    ''' are set a single time for the shared instance.
    ''' </summary>
    Private Sub WatermarkSettingsWindow_Initialized(sender As Object, e As System.EventArgs) Handles Me.Initialized

        LoadFonts()
        SetLanguage()

    End Sub

    ''' <summary>
    ''' `e.NewValue` is a boxed Boolean, so this resizes the window on every showing, not just the
    ''' first load.
    ''' </summary>
    Private Sub WatermarkSettingsWindow_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If e.NewValue = True Then SetWindowSize()
    End Sub

    ''' <summary>
    ''' Only ever shrinks the height. For example, on a 1080-unit-high screen a 1100-unit window
    ''' becomes 1010, and `MaxHeight` stops the user from dragging it taller. Left is placed 620
    ''' units from the right edge for image watermarks and 635 for text, so on a 1920-unit screen an
    ''' image watermark puts the window at 1300.
    ''' </summary>
    Private Sub SetWindowSize()

        If Me.Height > SystemParameters.PrimaryScreenHeight - 70 Then
            Me.Height = SystemParameters.PrimaryScreenHeight - 70
            Me.MaxHeight = SystemParameters.PrimaryScreenHeight - 70
        End If

        If _WMark.Type = WatermarkType.Image Then
            Left = SystemParameters.PrimaryScreenWidth - 620
        Else
            Left = SystemParameters.PrimaryScreenWidth - 635
        End If


    End Sub

    ''' <summary>
    ''' The show/hide and enable/disable helpers run here before `LoadWatermark` and again at its
    ''' end, so the dependent controls match the loaded values.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded

        recFontColor.Cursor = Cursors.Hand

        recShadowColor.Cursor = Cursors.Hand

        ShowHideShadowControls()
        ShowHideHSpacingControls()
        ShowHideVSpacingControls()
        EnableDisablePositionControls()
        EnableDisableTextEffect()
        ' Emptied before filling so the character grid holds only the labels built below.
        wpChars.Children.Clear()

        LoadWatermark()
        SetWindowSize()

        ' Codes 127 through 255 give 129 labels. `Chr` maps codes above 127 through the system's
        ' ANSI code page, so the glyphs shown depend on the machine's locale.
        For i As Integer = 127 To 255
            Dim lb As New Label()
            lb.IsTabStop = True
            lb.Content = Chr(i)
            lb.FontSize = 12
            lb.FontFamily = New FontFamily("Verdana")
            lb.FontWeight = FontWeights.Bold
            lb.Cursor = Cursors.Hand
            lb.Background = Brushes.White
            AddHandler lb.MouseEnter, AddressOf Label_MouseEnter
            AddHandler lb.MouseLeave, AddressOf Label_MouseLeave
            AddHandler lb.MouseDown, AddressOf Label_MouseDown
            AddHandler lb.MouseDoubleClick, AddressOf Label_MouseDoubleclick
            wpChars.Children.Add(lb)
        Next


    End Sub

    ''' <summary>
    ''' Keeps a single selected label: the previously selected one goes back to white, the clicked
    ''' one turns LightSkyBlue and is remembered in `PrevLabel`. Its text goes into `Special` after
    ''' `Trim`, so a whitespace character is stored as an empty string.
    ''' </summary>
    Private Sub Label_MouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim l As Label = DirectCast(sender, Label)
        If Not PrevLabel Is Nothing Then PrevLabel.Background = Brushes.White
        l.Background = Brushes.LightSkyBlue
        PrevLabel = l
        Special = l.Content.ToString().Trim()
    End Sub

    Private Sub Label_MouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim l As Label = DirectCast(sender, Label)
        ' The hover highlight skips the selected label. The check compares by reference, so it
        ' relies on `Brushes.LightSkyBlue` returning the same brush object that `Label_MouseDown`
        ' assigned.
        If Not l.Background Is Brushes.LightSkyBlue Then l.Background = Brushes.Yellow
    End Sub
    Private Sub Label_MouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim l As Label = DirectCast(sender, Label)
        If Not l.Background Is Brushes.LightSkyBlue Then l.Background = Brushes.White
    End Sub

    ''' <summary>
    ''' A double-click also raises `MouseDown` first, so the label becomes selected as well as
    ''' inserted. Setting `Text` resets the caret, so it is moved back to just after the insert. For
    ''' example, with "ab" and the caret at 1, inserting one character gives that character between
    ''' a and b, with the caret at 2.
    ''' </summary>
    Private Sub Label_MouseDoubleclick(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim l As Label = DirectCast(sender, Label)
        Dim i As Integer = txtWatermark.SelectionStart
        txtWatermark.Text = txtWatermark.Text.Insert(i, l.Content)
        txtWatermark.SelectionStart = i + l.Content.ToString().Length
    End Sub

    ''' <summary>
    ''' The three alignment toggles act as a radio group: each handler sets one and clears the other
    ''' two. The model changes only after load, but the preview refresh always runs.
    ''' </summary>
    Private Sub btnAlignLeft_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If IsLoaded Then
            _WMark.TextAlign = TextAlignment.Left
            btnAlignLeft.IsChecked = True
            btnAlignCenter.IsChecked = False
            btnAlignRight.IsChecked = False
        End If
        ReflectWaterMark()
    End Sub
    Private Sub btnAlignRight_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If IsLoaded Then
            _WMark.TextAlign = TextAlignment.Right
            btnAlignLeft.IsChecked = False
            btnAlignCenter.IsChecked = False
            btnAlignRight.IsChecked = True
        End If

        ReflectWaterMark()
    End Sub
    Private Sub btnAlignCenter_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If IsLoaded Then
            _WMark.TextAlign = TextAlignment.Center
            btnAlignLeft.IsChecked = False
            btnAlignCenter.IsChecked = True
            btnAlignRight.IsChecked = False
        End If

        ReflectWaterMark()
    End Sub

    ''' <summary>
    ''' English captions come from the markup; any other language replaces them with `Phrases`
    ''' entries looked up by string key. Some keys are shared where controls carry the same caption,
    ''' such as the width and height items and the two spacing labels.
    ''' </summary>
    Private Sub SetLanguage()
        If Not Lang = "en" Then
            Me.Title = Phrases("51")

            gbWatermarkText.Header = Phrases("52")
            lbiAuto.Content = Phrases("280")
            lbiImageWidth.Content = Phrases("281")
            lbiImageHeight.Content = Phrases("282")
            lbiImageDPIX.Content = Phrases("283")
            lbiImageDPIY.Content = Phrases("284")

            gbResize.Header = Phrases("118")
            chkResize.Content = Phrases("118")
            gbWatermarkImage.Header = Phrases("53")
            Label1.Content = Phrases("55")
            btnBrowse.Content = Phrases("54")
            chkPreserveAspectRatio.Content = Phrases("120")
            rbResizePercentage.Content = Phrases("285")
            rbResizeAbsolute.Content = Phrases("122")
            cbiWidth.Content = Phrases("236")
            cbiHeight.Content = Phrases("237")

            gbMoreText.Header = Phrases("56")
            lbiImageNameWOExt.Content = Phrases("58")
            lbiImageNameWExt.Content = Phrases("59")
            lbiFolderName.Content = Phrases("60")
            lbiFullPath.Content = Phrases("61")
            lbiCreateDate.Content = Phrases("62")
            lbiModDate.Content = Phrases("63")
            btnInsertMacro.Content = Phrases("64")
            btnInsertSpecialChar.Content = Phrases("65")
            lbiTodayDate.Content = Phrases("333")

            gbFontOptions.Header = Phrases("66")
            btnBold.Content = Phrases("69")
            btnItalic.Content = Phrases("70")
            txtUnderline.Text = Phrases("71")
            txtStrikethrough.Text = Phrases("72")
            btnChangeTransparentColor.Content = Phrases("73")
            chkAddShadow.Content = Phrases("74")
            chk_TransparentColor.Content = Phrases("221")
            lblSize.Content = Phrases("224")
            ProportionalFont.Content = Phrases("222")
            FixedFont.Content = Phrases("223")
            recFontColor.ToolTip = Phrases("67")
            recShadowColor.ToolTip = Phrases("75")
            cmbiWidth.Content = Phrases("236")
            cmbiHeight.Content = Phrases("237")
            cmbiLongerSide.Content = Phrases("320")
            gbOptions.Header = Phrases("76")
            Label6.Content = Phrases("77")
            Label8.Content = Phrases("78")
            txtNormal.Text = Phrases("79")
            txtDBR.Text = Phrases("80")
            txtVD.Text = Phrases("81")
            txtDBL.Text = Phrases("82")
            txtInv.Text = Phrases("83")
            txtDUL.Text = Phrases("84")
            txtVU.Text = Phrases("85")
            txtDUR.Text = Phrases("86")
            gbTiling.Header = Phrases("87")
            chkHorizontalTiling.Content = Phrases("88")
            chkVerticalTiling.Content = Phrases("89")
            lblHSpacing.Content = Phrases("90")
            lblVSpacing.Content = Phrases("90")
            gbPosition.Header = Phrases("91")
            rbPresetPosition.Content = Phrases("92")
            rbCustomPosition.Content = Phrases("93")
            lblLeft.Content = Phrases("94")
            lblTop.Content = Phrases("95")
            gbPadding.Header = Phrases("96")
            lblPaddingLeft.Content = Phrases("94")
            lblPaddingTop.Content = Phrases("95")
            lblPaddingRight.Content = Phrases("97")
            lblPaddingBottom.Content = Phrases("98")
            gbTextEffects.Header = Phrases("302")
            EffectLabel.Content = Phrases("303")
            EffectNone.Content = Phrases("304")
            EffectOuterGlow.Content = Phrases("305")
            Effect3D.Content = Phrases("306")
            EffectEmboss.Content = Phrases("315")
            OutlineColorLabel.Content = Phrases("258")
            recOutlineColor.ToolTip = Phrases("307")
            OutlineThicknessLabel.Content = Phrases("308")
            chkTransparent.Content = Phrases("309")
            txtTopLeft.Text = Phrases("310")
            txtTopRIght.Text = Phrases("311")
            txtBottomLeft.Text = Phrases("312")
            txtBottomRight.Text = Phrases("313")
            chkGrayscale.Content = Phrases("317")
            cbiLongerSize.Content = Phrases("320")

            btnOK.Content = Phrases("99")
            chkPositionIsRelative.Content = Phrases("377")
        End If
    End Sub

    Private Sub LoadFonts()

    End Sub

    ''' <summary>
    ''' Copies `_WMark` into the controls. Text and image watermarks fill different groups, and each
    ''' branch collapses the groups of the other type. Position, tiling, transparency and padding
    ''' are common to both types.
    ''' </summary>
    Private Sub LoadWatermark()

        If _WMark.Type = WatermarkType.Text Then
            If _WMark.TextAlign = TextAlignment.Left Then
                btnAlignLeft.IsChecked = True
                btnAlignCenter.IsChecked = False
                btnAlignRight.IsChecked = False
            ElseIf _WMark.TextAlign = TextAlignment.Center Then
                btnAlignCenter.IsChecked = True
                btnAlignRight.IsChecked = False
                btnAlignLeft.IsChecked = False
            ElseIf _WMark.TextAlign = TextAlignment.Right Then
                btnAlignRight.IsChecked = True
                btnAlignLeft.IsChecked = False
                btnAlignCenter.IsChecked = False
            End If

            cmbPresetRotation.SelectedValue = WMark.Rotation

            txtWatermark.Text = _WMark.Text

            ' Looks for the combo item whose first family name equals the stored font name. If
            ' nothing matches, or an item cannot be read as a `FontFamily`, the exception lands in
            ' `Catch` and the first font is selected.
            Try
                'Font
                Dim i As Integer = 0
                Dim count As Integer = cmbFont.Items.Count
                While i <= count
                    If CType(cmbFont.Items(i), FontFamily).FamilyNames.Values(0) = _WMark.FontFamily Then
                        cmbFont.SelectedIndex = i
                        Exit While
                    End If
                    i += 1
                End While

            Catch ex As Exception
                cmbFont.SelectedIndex = 0
            End Try

            'Font Size
            txtFontSize.Text = CStr(_WMark.FontSize)

            btnBold.IsChecked = _WMark.FontBold
            btnItalic.IsChecked = _WMark.FontItalic
            btnUnderline.IsChecked = _WMark.FontUnderline
            btnStrikeThrough.IsChecked = _WMark.FontStrikethrough

            'Font Color
            recFontColor.Fill = New SolidColorBrush(_WMark.TextColor)
            chkAddShadow.IsChecked = _WMark.Shadow
            cmbProportionalResizeType.SelectedValue = _WMark.ProportionalResize
            chkTransparent.IsChecked = _WMark.UseTransParentColor
            cmbEffects.SelectedValue = Convert.ToInt32(_WMark.TextEffect)
            cmbShadowDirection.SelectedValue = _WMark.ShadowDirection
            txtOutlineThickness.Text = _WMark.OutlineThickness
            recOutlineColor.Fill = New SolidColorBrush(_WMark.OutlineColor)
            recShadowColor.Fill = New SolidColorBrush(_WMark.ShadowColor)

            gbWatermarkText.Visibility = System.Windows.Visibility.Visible
            gbWatermarkImage.Visibility = System.Windows.Visibility.Collapsed
            gbMoreText.Visibility = System.Windows.Visibility.Visible
            gbFontOptions.Visibility = System.Windows.Visibility.Visible
            gbTextEffects.Visibility = System.Windows.Visibility.Visible

            ' A relative font size is a percentage, so the box is capped at 100 and the % symbol
            ' is shown. An absolute size is left effectively unbounded.
            If _WMark.IsRelative Then
                cmbFontSize.SelectedIndex = 0
                lblFontSymbol.Visibility = Visibility.Visible
                txtFontSize.Maximum = 100
            Else
                cmbFontSize.SelectedIndex = 1
                lblFontSymbol.Visibility = Visibility.Hidden
                txtFontSize.Maximum = Integer.MaxValue
            End If

            gbResize.Visibility = System.Windows.Visibility.Collapsed
            cmbEffects.SelectedValue = CInt(_WMark.TextEffect)
        ElseIf _WMark.Type = WatermarkType.Image Then
            ' Image watermarks hide the text, more-text, font and effect groups and show the
            ' resize group instead.
            gbResize.Visibility = System.Windows.Visibility.Visible
            txtImage.Text = _WMark.ImagePath
            gbWatermarkText.Visibility = System.Windows.Visibility.Collapsed
            gbWatermarkImage.Visibility = System.Windows.Visibility.Visible
            gbMoreText.Visibility = System.Windows.Visibility.Collapsed
            gbFontOptions.Visibility = System.Windows.Visibility.Collapsed
            gbTextEffects.Visibility = System.Windows.Visibility.Collapsed
            chk_TransparentColor.IsChecked = _WMark.IsTransparent
            chkGrayscale.IsChecked = _WMark.CreateBW
            recTransparentColor.Fill = New SolidColorBrush(_WMark.TransparentColor)

            ' `ResizeWidth` is kept as a fraction and shown as a percentage, so 0.25 appears as
            ' 25.
            txtResizePercentW.Text = _WMark.ResizeWidth * 100
            chkResize.IsChecked = _WMark.ResizeImage

            txtResizeAbsoluteW.Text = _WMark.Width
            txtResizeAbsoluteH.Text = _WMark.Height

            ' A `ResizeFormat` that is neither Percentage nor Absolute leaves both radio buttons
            ' as they were.
            If _WMark.ResizeFormat = ResizeType.Percentage Then
                rbResizePercentage.IsChecked = True
            ElseIf _WMark.ResizeFormat = ResizeType.Absolute Then
                rbResizeAbsolute.IsChecked = True
            End If

            cmbResizePercentType.SelectedValue = _WMark.ProportionalResize


            ' Runs after the resize values and options are set, so the enabled state follows the
            ' loaded watermark.
            EnableDisableResizeControls()
            EnableDisableAbsoluteResizeControls()
            EnableDisablePercentageResizeControls()


        End If

        'Transparency
        sldTransparency.Value = _WMark.Transparency
        ' The label mirrors the slider value with a percent sign, for example 40 becomes "40%".
        lblTransparency.Content = _WMark.Transparency & "%"

        'Rotation
        nudRotation.Value = _WMark.Rotation

        ' Read before the tiling boxes are set: their handlers may check a preset cell, whose
        ' handler overwrites Position.
        Dim LoadedPosition As WatermarkPosition = _WMark.Position

        'Horizontal Tiling
        chkHorizontalTiling.IsChecked = _WMark.HorizontalTiling
        txtHSpacing.Text = _WMark.HorizontalSpacing

        'Vertical Tiling
        chkVerticalTiling.IsChecked = _WMark.VerticalTiling
        txtVSpacing.Text = _WMark.VerticalSpacing

        'Position
        If LoadedPosition = WatermarkPosition.Custom Then
            ' The saved custom offsets are shown only in this branch; preset positions leave
            ' `txtLeft` and `txtTop` untouched.
            rbCustomPosition.IsChecked = True
            txtLeft.Text = _WMark.CustomPositionLeft
            txtTop.Text = _WMark.CustomPositionTop
            ' A custom position still checks the top left preset, so switching back to presets
            ' starts with one selected, and there.
            rbPresetPositionTL.IsChecked = True
            PrevPosition = WatermarkPosition.TopLeft
        Else
            ' rbPresetPosition_Checked restores PrevPosition, so it is this watermark's position.
            PrevPosition = LoadedPosition
            rbPresetPosition.IsChecked = True
            ' Checks the one preset cell matching the loaded position. A value that matches none
            ' of the nine cases leaves every cell unchecked.
            Select Case LoadedPosition
                Case WatermarkPosition.TopLeft
                    rbPresetPositionTL.IsChecked = True
                Case WatermarkPosition.TopCenter
                    rbPresetPositionTC.IsChecked = True
                Case WatermarkPosition.TopRight
                    rbPresetPositionTR.IsChecked = True
                Case WatermarkPosition.MiddleLeft
                    rbPresetPositionML.IsChecked = True
                Case WatermarkPosition.MiddleCenter
                    rbPresetPositionMC.IsChecked = True
                Case WatermarkPosition.MiddleRight
                    rbPresetPositionMR.IsChecked = True
                Case WatermarkPosition.BottomLeft
                    rbPresetPositionBL.IsChecked = True
                Case WatermarkPosition.BottomCenter
                    rbPresetPositionBC.IsChecked = True
                Case WatermarkPosition.BottomRight
                    rbPresetPositionBR.IsChecked = True
            End Select
        End If 


        'Padding
        If PreviewImageWidth > 0 And PreviewImageHeight > 0 And _
            _WMark.PositionOriginalWidth > 0 And _WMark.PositionOriginalHeight > 0 And _
            _WMark.PositionIsRelative = True And _
            (_WMark.PositionOriginalWidth <> PreviewImageWidth Or _
             _WMark.PositionOriginalHeight <> PreviewImageHeight) Then

            ' Relative padding was saved against an image of `PositionOriginalWidth` by
            ' `PositionOriginalHeight`, so it is rescaled to the preview. For example, left
            ' padding 40 saved at width 800 becomes 40 × 400 / 800 = 20 on a 400-wide preview.
            ' Height uses the same rule.
            txtPaddingLeft.Text = CDbl(_WMark.PaddingLeft * PreviewImageWidth) / _WMark.PositionOriginalWidth
            txtPaddingRight.Text = CDbl(_WMark.PaddingRight * PreviewImageWidth) / _WMark.PositionOriginalWidth
            txtPaddingTop.Text = CDbl(_WMark.PaddingTop * PreviewImageHeight) / _WMark.PositionOriginalHeight
            txtPaddingBottom.Text = CDbl(_WMark.PaddingBottom * PreviewImageHeight) / _WMark.PositionOriginalHeight
        Else
            ' Used when the padding is absolute, when either size is unknown (zero or less), or
            ' when the preview already matches the saved size; the stored values are shown as they
            ' are.
            txtPaddingLeft.Text = _WMark.PaddingLeft
            txtPaddingRight.Text = _WMark.PaddingRight
            txtPaddingTop.Text = _WMark.PaddingTop
            txtPaddingBottom.Text = _WMark.PaddingBottom
        End If

        chkPositionIsRelative.IsChecked = _WMark.PositionIsRelative


        ' The dependent controls are refreshed again here because the tiling, shadow, position and
        ' effect values only became final in the steps above.
        ShowHideShadowControls()
        ShowHideHSpacingControls()
        ShowHideVSpacingControls()
        EnableDisablePositionControls()
        EnableDisableTextEffect()
    End Sub

    ''' <summary>
    ''' Shadow changes reach the model and the preview only when `IsLoaded` is True. The shadow
    ''' detail controls are shown or hidden to match the new state.
    ''' </summary>
    Private Sub chkAddShadow_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkAddShadow.Checked
        If IsLoaded Then
            _WMark.Shadow = True
            ShowHideShadowControls()
            ReflectWaterMark()
        End If
    End Sub

    Private Sub chkAddShadow_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkAddShadow.Unchecked
        If IsLoaded Then
            _WMark.Shadow = False
            ShowHideShadowControls()
            ReflectWaterMark()
        End If
    End Sub


    ''' <summary>
    ''' Insertion of the chosen macro is handled by `InsertMacro`.
    ''' </summary>
    Private Sub btnInsertMacro_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnInsertMacro.Click
        InsertMacro()
    End Sub
End Class
