Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes

Partial Public Class WatermarkSettingsWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' A watermark without a LabelName is not in the main window yet and is added there once it has
    ''' a text or an image to show (the main window's list reads the text); otherwise the one already
    ''' there is redrawn. Owner must be the MainWindow, or the cast throws.
    ''' </summary>
    Private Sub ReflectWaterMark()
        ' The window raises control events while its controls are being set up, before IsLoaded
        ' holds; this guard keeps those events from reaching the main window. A window shown
        ' without an Owner only edits _WMark and pushes nothing.
        If IsLoaded AndAlso Not Owner Is Nothing Then
            Dim tempOwner As MainWindow = CType(Owner, MainWindow)
            ' LabelName is tested first, so a watermark already in the main window is refreshed
            ' even after its text and image path are both cleared. A new watermark with neither a
            ' text nor an image path is neither added nor refreshed.
            If Not _WMark.LabelName Is Nothing Then
                tempOwner.RefreshWaterMark(_WMark)
            ElseIf Not String.IsNullOrEmpty(_WMark.Text) Or Not String.IsNullOrEmpty(_WMark.ImagePath) Then
                tempOwner.AddWaterMarkItem(_WMark, True)
            End If
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' This runs before Close, while IsLoaded still holds, so the guard in ReflectWaterMark
        ' lets the final state through to the owner.
        ReflectWaterMark()
        Me.Close()
    End Sub

    ''' <summary>
    ''' The outline colour and thickness serve the glow and 3D effects, the transparent fill the glow
    ''' and emboss effects, and the shadow direction only the 3D effect.
    ''' </summary>
    Private Sub EnableDisableTextEffect()
        ' Handlers can call this while the controls are still being set up; before load it does
        ' nothing, and the XAML states stay as they are.
        If Not IsLoaded Then
            Exit Sub
        End If
        ' In VB the first = assigns and the others compare. Comparison binds tighter than Or, so
        ' this is True only for OuterGlow or ThreeDText.
        OutlineColorLabel.IsEnabled = _WMark.TextEffect = TextEffect.OuterGlow Or _WMark.TextEffect = TextEffect.ThreeDText
        ' The outline swatch, the thickness label and the thickness box all copy this label's
        ' state, so the outline group turns on and off as one.
        recOutlineColor.IsEnabled = OutlineColorLabel.IsEnabled
        OutlineThicknessLabel.IsEnabled = OutlineColorLabel.IsEnabled
        txtOutlineThickness.IsEnabled = OutlineColorLabel.IsEnabled
        chkTransparent.IsEnabled = _WMark.TextEffect = TextEffect.OuterGlow Or _WMark.TextEffect = TextEffect.EmbossedText
        cmbShadowDirection.IsEnabled = _WMark.TextEffect = TextEffect.ThreeDText
    End Sub

    Private Sub EnableDisableResizeControls()
        If Not IsLoaded Then
            Exit Sub
        End If
        ' The three size options follow the resize box alone. They keep their checked state while
        ' disabled, so turning resize back on restores the last choice.
        rbResizePercentage.IsEnabled = chkResize.IsChecked
        rbResizeAbsolute.IsEnabled = chkResize.IsChecked
        rbLongest.IsEnabled = chkResize.IsChecked
        ' The long-side box needs both resize on and the longest option checked. Unchecking resize
        ' disables it even while rbLongest stays checked.
        txtLongSize.IsEnabled = chkResize.IsChecked And rbLongest.IsChecked
        label77.IsEnabled = txtLongSize.IsEnabled
    End Sub

    Private Sub EnableDisableAbsoluteResizeControls()
        If Not IsLoaded Then
            Exit Sub
        End If
        ' The value is computed once and shared by all seven controls. For example, resize on with
        ' the percentage option checked gives False, which disables every absolute field.
        Dim absolute As Boolean = chkResize.IsChecked And rbResizeAbsolute.IsChecked
        label61.IsEnabled = absolute
        label71.IsEnabled = absolute
        label81.IsEnabled = absolute
        label9.IsEnabled = absolute
        txtResizeAbsoluteW.IsEnabled = absolute
        txtResizeAbsoluteH.IsEnabled = absolute
        chkPreserveAspectRatio.IsEnabled = absolute
    End Sub

    Private Sub EnableDisablePercentageResizeControls()
        If Not IsLoaded Then
            Exit Sub
        End If
        ' The box and its label copy the combo's state, so the percentage group needs resize on
        ' and the percentage option checked.
        cmbResizePercentType.IsEnabled = chkResize.IsChecked And rbResizePercentage.IsChecked
        txtResizePercentW.IsEnabled = cmbResizePercentType.IsEnabled
        label31.IsEnabled = cmbResizePercentType.IsEnabled
    End Sub

    ''' <summary>
    ''' The text of a number box as a whole number, read as ShapeSettings reads its boxes: text that
    ''' is no number becomes 0 and a decimal is rounded. Rewriting Text raises TextChanged again.
    ''' </summary>
    Private Function WholeNumber(box As TextBox) As Integer
        ' For example, "12.6" is rewritten as "13" and then read as 13. CInt rounds halves to
        ' even, so "2.5" becomes 2. Writing Text re-enters the caller's TextChanged handler, which
        ' then finds a whole number and writes nothing more.
        If IsNumeric(box.Text) Then
            If box.Text.Contains(".") Then box.Text = CInt(box.Text)
        Else
            ' Empty or non-numeric text is replaced by "0", so a cleared box shows 0 and stores 0
            ' rather than keeping its old value.
            box.Text = 0
        End If
        Return CInt(box.Text)
    End Function

    Private Sub btnBrowse_Click(sender As Object, e As RoutedEventArgs) Handles btnBrowse.Click
        Dim ChooseImage As New OpenFileDialog
        ' There is only one filter entry, so the dialog hides files with other extensions.
        ChooseImage.Filter = "Images|*.png;*.jpg;*.jpeg;*.bmp;*.gif;*.tif;*.tiff"
        ' ShowDialog here returns a nullable Boolean; comparing it with True is False both for a
        ' cancel and for Nothing.
        If ChooseImage.ShowDialog = True Then
            txtImage.Text = ChooseImage.FileName
            ' Setting ImagePath gives a new watermark something to show, so the ReflectWaterMark
            ' call below can add it to the main window even when it has no text.
            _WMark.ImagePath = ChooseImage.FileName
            ReflectWaterMark()
        End If
    End Sub

    Private Sub btnChangeTransparentColor_Click(sender As Object, e As RoutedEventArgs) Handles btnChangeTransparentColor.Click
        Dim ChooseColor As New Forms.ColorDialog
        If ChooseColor.ShowDialog = Forms.DialogResult.OK Then
            ' The swatch and _WMark get the same opaque colour, so the swatch always shows the
            ' stored value.
            recTransparentColor.Fill = New Media.SolidColorBrush(Windows.Media.Color.FromRgb(ChooseColor.Color.R, ChooseColor.Color.G, ChooseColor.Color.B))
            _WMark.TransparentColor = Windows.Media.Color.FromRgb(ChooseColor.Color.R, ChooseColor.Color.G, ChooseColor.Color.B)
            ReflectWaterMark()
        End If
    End Sub

    Private Sub recOutlineColor_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles recOutlineColor.MouseDown
        Dim ChooseColor As New Forms.ColorDialog
        If ChooseColor.ShowDialog = Forms.DialogResult.OK Then
            recOutlineColor.Fill = New Media.SolidColorBrush(Windows.Media.Color.FromRgb(ChooseColor.Color.R, ChooseColor.Color.G, ChooseColor.Color.B))
            _WMark.OutlineColor = Windows.Media.Color.FromRgb(ChooseColor.Color.R, ChooseColor.Color.G, ChooseColor.Color.B)
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' This one handler serves both Checked and Unchecked. It reads IsChecked instead of assuming
    ''' which event fired.
    ''' </summary>
    Private Sub chk_TransparentColor_Checked(sender As Object, e As RoutedEventArgs) Handles chk_TransparentColor.Checked, chk_TransparentColor.Unchecked
        If IsLoaded Then
            _WMark.IsTransparent = chk_TransparentColor.IsChecked
            ReflectWaterMark()
        End If
    End Sub

    Private Sub chkResize_Checked(sender As Object, e As RoutedEventArgs) Handles chkResize.Checked, chkResize.Unchecked
        If IsLoaded Then
            _WMark.ResizeImage = chkResize.IsChecked
            ' All three control groups depend on chkResize, so all three are refreshed. Their
            ' order does not matter because each reads only the current check states.
            EnableDisableResizeControls()
            EnableDisableAbsoluteResizeControls()
            EnableDisablePercentageResizeControls()
            ReflectWaterMark()
        End If
    End Sub

    Private Sub rbResizePercentage_Checked(sender As Object, e As RoutedEventArgs) Handles rbResizePercentage.Checked, rbResizePercentage.Unchecked
        If IsLoaded Then
            ' Only the checked side writes ResizeFormat. When this button is unchecked, the button
            ' that is now checked sets its own format through its own handler. The enabled state
            ' is refreshed on both events.
            If rbResizePercentage.IsChecked Then _WMark.ResizeFormat = ResizeType.Percentage
            EnableDisablePercentageResizeControls()
            ReflectWaterMark()
        End If
    End Sub

    Private Sub rbResizeAbsolute_Checked(sender As Object, e As RoutedEventArgs) Handles rbResizeAbsolute.Checked, rbResizeAbsolute.Unchecked
        If IsLoaded Then
            If rbResizeAbsolute.IsChecked Then _WMark.ResizeFormat = ResizeType.Absolute
            EnableDisableAbsoluteResizeControls()
            ReflectWaterMark()
        End If
    End Sub

    Private Sub rbLongest_Checked(sender As Object, e As RoutedEventArgs) Handles rbLongest.Checked, rbLongest.Unchecked
        If IsLoaded Then
            ' The longest-side option writes no ResizeFormat here; it only changes which controls
            ' are enabled and redraws the preview.
            EnableDisableResizeControls()
            ReflectWaterMark()
        End If
    End Sub

    Private Sub chkPreserveAspectRatio_Checked(sender As Object, e As RoutedEventArgs) Handles chkPreserveAspectRatio.Checked, chkPreserveAspectRatio.Unchecked
        If IsLoaded Then
            _WMark.AspectRatio = chkPreserveAspectRatio.IsChecked
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' The image's resize type and the text's proportional size type both set ProportionalResize.
    ''' </summary>
    Private Sub cmbResizePercentType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbResizePercentType.SelectionChanged, cmbProportionalResizeType.SelectionChanged
        ' Both combos share this handler, so the combo is taken from sender, and whichever changed
        ' last decides ProportionalResize.
        Dim SizeType As ComboBox = CType(sender, ComboBox)
        ' A combo with no selection, for example while its items are being filled, is ignored and
        ' leaves ProportionalResize unchanged.
        If IsLoaded AndAlso SizeType.SelectedValue IsNot Nothing Then
            _WMark.ProportionalResize = SizeType.SelectedValue
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' The first item sizes the font as a percentage of the photo, capped at 100 and shown with the
    ''' symbol, as LoadWatermark shows it; a fixed size has no practical cap.
    ''' </summary>
    Private Sub cmbFontSize_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbFontSize.SelectionChanged
        If IsLoaded Then
            _WMark.IsRelative = cmbFontSize.SelectedIndex = 0
            lblFontSymbol.Visibility = If(_WMark.IsRelative, Visibility.Visible, Visibility.Hidden)
            txtFontSize.Maximum = If(_WMark.IsRelative, 100, Integer.MaxValue)
            ReflectWaterMark()
        End If
    End Sub

    Private Sub chkTransparent_Checked(sender As Object, e As RoutedEventArgs) Handles chkTransparent.Checked, chkTransparent.Unchecked
        If IsLoaded Then
            ' chkTransparent feeds UseTransParentColor. This is a different property from
            ' IsTransparent, which chk_TransparentColor sets.
            _WMark.UseTransParentColor = chkTransparent.IsChecked
            ReflectWaterMark()
        End If
    End Sub

    Private Sub chkGrayscale_Checked(sender As Object, e As RoutedEventArgs) Handles chkGrayscale.Checked, chkGrayscale.Unchecked
        If IsLoaded Then
            _WMark.CreateBW = chkGrayscale.IsChecked
            ReflectWaterMark()
        End If
    End Sub

    Private Sub chkPositionIsRelative_Checked(sender As Object, e As RoutedEventArgs) Handles chkPositionIsRelative.Checked, chkPositionIsRelative.Unchecked
        If IsLoaded Then
            _WMark.PositionIsRelative = chkPositionIsRelative.IsChecked
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' LoadWatermark shows the paddings of a relative position scaled to the preview; they are
    ''' stored scaled back to the size the position was set on, under the same condition. For
    ''' example, 5 on a 500 wide preview is stored as 20 at an original width of 2000.
    ''' </summary>
    Private Sub txtPadding_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtPaddingLeft.TextChanged, txtPaddingTop.TextChanged, txtPaddingRight.TextChanged, txtPaddingBottom.TextChanged
        Dim Box As TextBox = CType(sender, TextBox)
        ' Non-numeric text, including an empty box, is ignored, so the padding keeps its previous
        ' value.
        If IsLoaded AndAlso IsNumeric(Box.Text) Then
            Dim Padding As Double = CDbl(Box.Text)
            ' All four sizes must be positive, which keeps the divisions below from dividing by
            ' zero. When the original and preview sizes are equal, the typed value is stored
            ' unchanged.
            If PreviewImageWidth > 0 And PreviewImageHeight > 0 And
                _WMark.PositionOriginalWidth > 0 And _WMark.PositionOriginalHeight > 0 And
                _WMark.PositionIsRelative = True And
                (_WMark.PositionOriginalWidth <> PreviewImageWidth Or
                 _WMark.PositionOriginalHeight <> PreviewImageHeight) Then
                If Box Is txtPaddingLeft Or Box Is txtPaddingRight Then
                    Padding = Padding * _WMark.PositionOriginalWidth / PreviewImageWidth
                Else
                    ' Top and bottom scale by height. For example, 10 on a 400 high preview is
                    ' stored as 40 when the original height is 1600.
                    Padding = Padding * _WMark.PositionOriginalHeight / PreviewImageHeight
                End If
            End If
            ' Box is exactly one of the four boxes, so only one padding side is written on each
            ' call.
            If Box Is txtPaddingLeft Then _WMark.PaddingLeft = Padding
            If Box Is txtPaddingTop Then _WMark.PaddingTop = Padding
            If Box Is txtPaddingRight Then _WMark.PaddingRight = Padding
            If Box Is txtPaddingBottom Then _WMark.PaddingBottom = Padding
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' The percentage is kept as a fraction of the photo, e.g. 25 is stored as 0.25.
    ''' </summary>
    Private Sub txtResizePercentW_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtResizePercentW.TextChanged
        ' Unlike the boxes read through WholeNumber, non-numeric text here is left as typed and
        ' the previous value is kept.
        If IsLoaded AndAlso IsNumeric(txtResizePercentW.Text) Then
            ' Decimals are kept, so 12.5 becomes 0.125.
            _WMark.ResizeWidth = CDbl(txtResizePercentW.Text) / 100
            ReflectWaterMark()
        End If
    End Sub

    Private Sub txtResizeAbsoluteW_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtResizeAbsoluteW.TextChanged
        If IsLoaded AndAlso IsNumeric(txtResizeAbsoluteW.Text) Then
            ' The typed number is stored without rounding; text that is not a number is ignored.
            _WMark.Width = CDbl(txtResizeAbsoluteW.Text)
            ReflectWaterMark()
        End If
    End Sub

    Private Sub txtResizeAbsoluteH_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtResizeAbsoluteH.TextChanged
        If IsLoaded AndAlso IsNumeric(txtResizeAbsoluteH.Text) Then
            _WMark.Height = CDbl(txtResizeAbsoluteH.Text)
            ReflectWaterMark()
        End If
    End Sub

    Private Sub txtLongSize_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtLongSize.TextChanged
        If IsLoaded Then
            ' WholeNumber stores a rounded value and turns a cleared box into 0.
            _WMark.LongerSide = WholeNumber(txtLongSize)
            ReflectWaterMark()
        End If
    End Sub

    Private Sub txtFontSize_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles txtFontSize.ValueChanged
        ' HasValue is False while the up-down field is empty; the font size then keeps its
        ' previous value.
        If IsLoaded AndAlso txtFontSize.Value.HasValue Then
            _WMark.FontSize = txtFontSize.Value
            ReflectWaterMark()
        End If
    End Sub

    Private Sub cmbEffects_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbEffects.SelectionChanged
        If IsLoaded AndAlso cmbEffects.SelectedValue IsNot Nothing Then
            ' SelectedValue is cast straight to the enum, so each item's value must be a
            ' TextEffect. The enabled controls are refreshed before the redraw.
            _WMark.TextEffect = CType(cmbEffects.SelectedValue, TextEffect)
            EnableDisableTextEffect()
            ReflectWaterMark()
        End If
    End Sub

    Private Sub txtOutlineThickness_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles txtOutlineThickness.ValueChanged
        ' An empty field leaves OutlineThickness as it was.
        If IsLoaded AndAlso txtOutlineThickness.Value.HasValue Then
            _WMark.OutlineThickness = txtOutlineThickness.Value
            ReflectWaterMark()
        End If
    End Sub

    Private Sub cmbShadowDirection_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbShadowDirection.SelectionChanged
        If IsLoaded AndAlso cmbShadowDirection.SelectedValue IsNot Nothing Then
            _WMark.ShadowDirection = cmbShadowDirection.SelectedValue
            ReflectWaterMark()
        End If
    End Sub

    Private Sub txtHSpacing_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtHSpacing.TextChanged
        If IsLoaded Then
            ' A decimal spacing is rounded, and non-numeric text becomes 0, by WholeNumber.
            _WMark.HorizontalSpacing = WholeNumber(txtHSpacing)
            ReflectWaterMark()
        End If
    End Sub

    Private Sub txtVSpacing_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtVSpacing.TextChanged
        If IsLoaded Then
            _WMark.VerticalSpacing = WholeNumber(txtVSpacing)
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' One handler serves the nine preset cells; each Tag is a WatermarkPosition. A cell checked
    ''' while the custom position is chosen (LoadWatermark does so) leaves the position as it is.
    ''' </summary>
    Private Sub rbPresetPositionCell_Checked(sender As Object, e As RoutedEventArgs) Handles rbPresetPositionTL.Checked, rbPresetPositionTC.Checked, rbPresetPositionTR.Checked, rbPresetPositionML.Checked, rbPresetPositionMC.Checked, rbPresetPositionMR.Checked, rbPresetPositionBL.Checked, rbPresetPositionBC.Checked, rbPresetPositionBR.Checked
        If IsLoaded Then
            Dim rbSender As RadioButton = CType(sender, RadioButton)
            ' Only Checked events reach this handler; the cell being unchecked raises nothing
            ' here. Both sides of And are evaluated.
            If rbSender.IsChecked And rbPresetPosition.IsChecked Then
                _WMark.Position = CType(Convert.ToInt32(rbSender.Tag), WatermarkPosition)
                ' Remembered so that leaving the custom position returns to this cell.
                PrevPosition = _WMark.Position
            End If
            ' Padding and the redraw are refreshed even when the position is left unchanged,
            ' because the checked cell decides which padding sides are enabled.
            ShowHidePaddingControls()
            ReflectWaterMark()
        End If
    End Sub

    Private Sub txtLeft_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtLeft.TextChanged
        If IsLoaded Then
            ' The custom coordinates are whole numbers; a cleared box stores 0.
            _WMark.CustomPositionLeft = WholeNumber(txtLeft)
            ReflectWaterMark()
        End If
    End Sub

    Private Sub txtTop_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtTop.TextChanged
        If IsLoaded Then
            _WMark.CustomPositionTop = WholeNumber(txtTop)
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' The first 12 items are the fixed macros of the XAML; the EXIF and IPTC tags of the preview
    ''' image follow them, read as QRWindowSettings.LoadEXIFTags reads them.
    ''' </summary>
    Public Sub LoadEXIFTags()
        ' Removal always happens at index 12 because later items shift down. For example, a list
        ' of 20 items takes eight removals, and repeated calls never duplicate tags.
        While lbMacros.Items.Count > 12
            lbMacros.Items.RemoveAt(12)
        End While
        ' With no preview image, only the fixed macros remain.
        If String.IsNullOrEmpty(General.PreviewImage) Then Exit Sub

        Dim fs As New IO.FileStream(General.PreviewImage, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        ' With BitmapCacheOption.None the decoder reads from the stream on demand, so fs stays
        ' open until the metadata queries below are done.
        Dim decoder As BitmapDecoder = BitmapDecoder.Create(fs, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.None)
        Dim metadata As BitmapMetadata = decoder.Frames(0).Metadata
        ' The list is cleared before the type check, so an image that is not JPEG or TIFF leaves
        ' it empty.
        General.AllMetadataItems.Clear()
        Dim ext = IO.Path.GetExtension(General.PreviewImage).ToLower
        ' Only JPEG and TIFF files are queried; for any other file, or one without metadata, the
        ' stream is closed and the list keeps only the fixed macros.
        If IsNothing(metadata) Or Not (ext = ".jpg" Or ext = ".jpeg" Or ext = ".tif" Or ext = ".tiff") Then fs.Close() : Exit Sub
        Try
            ' The last argument tags each captured item: 1 for the EXIF query and 2 for the IPTC
            ' query. The loop below reads it as item.type.
            General.CaptureMetadata(metadata.GetQuery("/app1/ifd"), "/app1/ifd", 1)
            General.CaptureMetadata(metadata.GetQuery("/app13/{ushort=0}/{ulonglong=61857348781060}/iptc"), "/app13/{ushort=0}/{ulonglong=61857348781060}/iptc", 2)
        Catch ex As Exception
            ' A failing query is swallowed. If the first query throws, the second never runs, and
            ' items captured before the failure stay in the list.
            ex.ToString()
        End Try
        fs.Close()

        For Each item As RawMetadataItem In General.AllMetadataItems
            Try
                If IsNothing(item) OrElse String.IsNullOrEmpty(item.location) Then Continue For
                Dim ind = item.location.LastIndexOf("=")
                If ind = -1 Then Continue For
                ' The code is the text after the last "=" without its final character. For
                ' example, "/app1/ifd/{ushort=306}" gives "306".
                Dim tagCode As String = item.location.Substring(ind + 1, item.location.Length - (ind + 2))
                Dim macro As String = ""
                Dim lbiHeader As String = ""
                If item.type = 1 Then
                    ' An EXIF code must be numeric and known to General.ExifTags; the header joins
                    ' a translated prefix with the tag's name.
                    If IsNumeric(tagCode) AndAlso General.ExifTags.ContainsKey(CInt(tagCode)) Then
                        macro = "<<EXIF:" & tagCode & ">>"
                        lbiHeader = General.Phrases("100") & " - " & General.ExifTags(CInt(tagCode))
                    End If
                ElseIf Not IsNumeric(tagCode) Then
                    ' Only a non-numeric code becomes an IPTC macro; its raw name serves as both
                    ' macro text and header.
                    macro = "<<IPTC:" & tagCode & ">>"
                    lbiHeader = General.Phrases("325") & " - " & tagCode
                End If
                ' A value whose text starts with the BitmapMetadata type name is itself a metadata
                ' block, so no list item is made for it.
                If Not IsNothing(item.value) AndAlso Not item.value.ToString.StartsWith("System.Windows.Media.Imaging.BitmapMetadata") Then
                    Dim lbi As New ListBoxItem
                    lbi.Content = lbiHeader
                    ' InsertMacro reads this Tag from the selected item. For example,
                    ' "<<EXIF:306>>" then passes through its date check.
                    lbi.Tag = macro
                    lbMacros.Items.Add(lbi)
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub

End Class
