' Keeps the watermark settings window's text, font, colour, transparency, rotation, tiling and
' position controls in step with the _WMark model. Most handlers copy one control's value into
' _WMark and then call ReflectWaterMark to redraw. InsertMacro takes the text of the selected
' lbMacros item, can pass it through the AutoNumber or DateFormatSettings dialog, and splices the
' result into txtWatermark at the caret. The tiling and position helpers run in a fixed chain:
' ShowHideHSpacingControls or ShowHideVSpacingControls calls EnableDisablePositionControls, which
' then calls ShowHidePaddingControls. Options that are not allowed while Main.Mode is "Free" undo
' the user's choice and call Main.ProFeatureLimitation.
Imports System.Text.RegularExpressions
Imports System.Windows.Interop
Imports Microsoft.Win32
Imports System.Windows.Threading
Imports Microsoft.Windows.Controls
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class WatermarkSettingsWindow
    Inherits Window

    ''' <summary>
    ''' In Free mode nothing is inserted. Otherwise, list index 0 takes its macro from the
    ''' AutoNumber dialog, and every other item starts from its Tag text, which a date-format dialog
    ''' may replace.
    ''' </summary>
    Private Sub InsertMacro()
        If Not Main.Mode = "Free" Then
            If lbMacros.SelectedItems.Count > 0 Then
                Dim Macro As String = ""
                If lbMacros.SelectedIndex = 0 Then
                    Dim NumeratorWindow As New AutoNumber
                    ' Centres the dialog by assuming it is 300 by 200 pixels. On a 1920-wide
                    ' primary screen, Left is (1920 - 300) / 2 = 810.
                    NumeratorWindow.Left = (SystemParameters.PrimaryScreenWidth - 300) / 2
                    NumeratorWindow.Top = (SystemParameters.PrimaryScreenHeight - 200) / 2
                    NumeratorWindow.HorizontalAlignment = Windows.HorizontalAlignment.Center
                    NumeratorWindow.VerticalAlignment = Windows.VerticalAlignment.Center
                    ' If the dialog is cancelled or returns an empty macro, Macro stays empty. The
                    ' insert below then adds nothing but still resets the caret and redraws.
                    If NumeratorWindow.ShowDialog AndAlso Not String.IsNullOrEmpty(NumeratorWindow.AutoNumberMacro) Then
                        Macro = NumeratorWindow.AutoNumberMacro
                    End If
                Else
                    Macro = CType(lbMacros.SelectedItem, ListBoxItem).Tag.ToString
                    ' \w* accepts only letters, digits and underscores after "EXIF:". exifTagID
                    ' stays 0 unless the part after the colon is wholly numeric.
                    Dim exifregex As Regex = New Regex("<<EXIF:\w*>>")
                    Dim exifmatches As MatchCollection = exifregex.Matches(Macro)
                    Dim exifTagID As Integer
                    If exifmatches.Count > 0 And Macro.Contains(":") Then
                        ' Element 1 of the split is the text between the first and second colon.
                        ' For example, "<<EXIF:123>>" gives "123>>", then "123", then 123.
                        Dim exifTagName As String = Macro.Split(":")(1).Replace(">>", "")
                        If IsNumeric(exifTagName) Then
                            exifTagID = CInt(exifTagName)
                        End If
                    End If
                    ' The lazy (.*?) lets IPTC names contain spaces. Those spaces are removed
                    ' below, so a tag written as "Date Created" compares equal to "DateCreated".
                    Dim iptcregex As Regex = New Regex("<<IPTC:(.*?)>>")
                    Dim iptcmatches As MatchCollection = iptcregex.Matches(Macro)
                    Dim IptcTagName As String = ""
                    If iptcmatches.Count > 0 And Macro.Contains(":") Then
                        IptcTagName = Macro.Split(":")(1).Replace(">>", "")
                        IptcTagName = IptcTagName.Replace(" ", "")
                    End If
                    ' A date-like macro opens the date-format dialog. That covers the listed EXIF
                    ' IDs, the listed IPTC names, and list indices 1, 6 and 7. VB's Or evaluates
                    ' every operand, but none of them has side effects.
                    If exifTagID = 306 Or exifTagID = 33450 Or exifTagID = 36867 Or exifTagID = 36868 Or exifTagID = 50971 Or lbMacros.SelectedIndex = 6 Or lbMacros.SelectedIndex = 7 Or lbMacros.SelectedIndex = 1 Or IptcTagName = "DateSent" Or IptcTagName = "ReleaseDate" Or IptcTagName = "ExpirationDate" Or IptcTagName = "ReferenceDate" Or IptcTagName = "DateCreated" Or IptcTagName = "DigitalCreationDate" Then
                        Dim DateFormatWindow As New DateFormatSettings
                        ' Comparing an Integer with Nothing compares it with 0, so this branch
                        ' runs only for a nonzero numeric EXIF ID. EXIF and IPTC macros pass the
                        ' raw macro text, while the fixed list indices pass a phrase string
                        ' instead.
                        If exifTagID <> Nothing Then
                            DateFormatWindow.ExifTagCode = Macro
                        ElseIf Not String.IsNullOrEmpty(IptcTagName) Then
                            DateFormatWindow.ExifTagCode = Macro
                        ElseIf lbMacros.SelectedIndex = 6 Then
                            DateFormatWindow.ExifTagCode = General.Phrases("62")
                        ElseIf lbMacros.SelectedIndex = 7 Then
                            DateFormatWindow.ExifTagCode = General.Phrases("63")
                        ElseIf lbMacros.SelectedIndex = 1 Then
                            DateFormatWindow.ExifTagCode = General.Phrases("333")
                        End If
                        ' The dialog's result is not checked. Whatever the dialog leaves in its
                        ' Macro property replaces the macro text.
                        DateFormatWindow.ShowDialog()
                        Macro = DateFormatWindow.Macro
                    End If
                End If
                ' Assigning Text moves the caret, so it is put back just after the inserted text.
                ' With the caret at 5 and an 8-character macro, SelectionStart becomes 13.
                Dim IP As Integer = txtWatermark.SelectionStart
                txtWatermark.Text = txtWatermark.Text.Insert(IP, Macro)
                txtWatermark.SelectionStart = IP + Macro.Length
                ReflectWaterMark()
            End If
        Else
            Main.ProFeatureLimitation(General.Phrases("201"))
        End If
    End Sub

    Private Sub sldTransparency_ValueChanged(sender As Object, e As Windows.RoutedPropertyChangedEventArgs(Of Double)) _
        Handles sldTransparency.ValueChanged
        If IsLoaded Then
            ' The label shows the slider's raw Double value with no rounding, followed by a
            ' percent sign.
            lblTransparency.Content = sldTransparency.Value & "%"
            _WMark.Transparency = sldTransparency.Value
            ReflectWaterMark()
        End If
    End Sub

    Private Sub cmbPresetRotation_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles _
        cmbPresetRotation.SelectionChanged
        If IsLoaded Then
            Dim presetRotationIndex As Integer = cmbPresetRotation.SelectedIndex
            ' -1 means nothing is selected. Each item's Tag holds the angle. Setting
            ' nudRotation.Value raises its ValueChanged handler, which updates _WMark.Rotation
            ' and the preview.
            If presetRotationIndex <> -1 Then
                ' CInt throws if an item's Tag is not a numeric string.
                nudRotation.Value = CInt(cmbPresetRotation.Items(presetRotationIndex).Tag.ToString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' In Free mode the box is unchecked again. That raises chkHorizontalTiling_Unchecked, which
    ''' writes False to _WMark and redraws.
    ''' </summary>
    Private Sub chkHorizontalTiling_Checked(sender As Object, e As RoutedEventArgs) Handles chkHorizontalTiling.Checked
        If Not Main.Mode = "Free" Then
            _WMark.HorizontalTiling = chkHorizontalTiling.IsChecked
            ShowHideHSpacingControls()
            ReflectWaterMark()
        Else
            chkHorizontalTiling.IsChecked = False
            Main.ProFeatureLimitation(General.Phrases("202"))
            ShowHideHSpacingControls()
        End If
    End Sub

    ''' <summary>
    ''' Also runs when the Checked handler undoes a tick in Free mode, so _WMark and the layout end
    ''' up matching the cleared box.
    ''' </summary>
    Private Sub chkHorizontalTiling_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkHorizontalTiling.Unchecked
        _WMark.HorizontalTiling = chkHorizontalTiling.IsChecked
        ShowHideHSpacingControls()
        ReflectWaterMark()
    End Sub

    Private Sub chkVerticalTiling_Checked(sender As Object, e As RoutedEventArgs) Handles chkVerticalTiling.Checked
        If Not Main.Mode = "Free" Then
            _WMark.VerticalTiling = chkVerticalTiling.IsChecked
            ShowHideVSpacingControls()
            ReflectWaterMark()
        Else
            chkVerticalTiling.IsChecked = False
            Main.ProFeatureLimitation(General.Phrases("202"))
            ShowHideHSpacingControls()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the Checked handler: reads IsChecked instead of assuming False, then updates the
    ''' vertical spacing fields and the preview.
    ''' </summary>
    Private Sub chkVerticalTiling_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkVerticalTiling.Unchecked
        _WMark.VerticalTiling = chkVerticalTiling.IsChecked
        ShowHideVSpacingControls()
        ReflectWaterMark()
    End Sub

    ''' <summary>
    ''' The shadow colour swatch is shown only while shadowing is ticked. Collapsed also removes it
    ''' from the layout.
    ''' </summary>
    Private Sub ShowHideShadowControls()
        If Not IsLoaded Then
            Exit Sub
        End If
        If chkAddShadow.IsChecked Then
            recShadowColor.Visibility = Visibility.Visible
        Else
            recShadowColor.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Besides toggling the horizontal spacing fields, this starts the chain that re-enables the
    ''' position and padding controls.
    ''' </summary>
    Private Sub ShowHideHSpacingControls()
        If Not IsLoaded Then
            Exit Sub
        End If
        If chkHorizontalTiling.IsChecked Then
            lblHSpacing.Visibility = Visibility.Visible
            txtHSpacing.Visibility = Visibility.Visible
        Else
            lblHSpacing.Visibility = Visibility.Collapsed
            txtHSpacing.Visibility = Visibility.Collapsed
        End If
        EnableDisablePositionControls()
    End Sub

    ''' <summary>
    ''' Same as the horizontal version but for vertical spacing. It also ends by rebuilding the
    ''' position and padding states.
    ''' </summary>
    Private Sub ShowHideVSpacingControls()
        If Not IsLoaded Then
            Exit Sub
        End If
        If chkVerticalTiling.IsChecked Then
            lblVSpacing.Visibility = Visibility.Visible
            txtVSpacing.Visibility = Visibility.Visible
        Else
            lblVSpacing.Visibility = Visibility.Collapsed
            txtVSpacing.Visibility = Visibility.Collapsed
        End If
        EnableDisablePositionControls()
    End Sub

    ''' <summary>
    ''' Every padding label starts disabled and is then enabled by rule. With any tiling, all four
    ''' sides are enabled. With a preset position and no tiling, only the sides the anchor is
    ''' measured from are enabled: MC enables left and top, and BR enables right and bottom. With a
    ''' custom position and no tiling, all four stay disabled.
    ''' </summary>
    Private Sub ShowHidePaddingControls()
        If Not IsLoaded Then
            Exit Sub
        End If
        lblPaddingTop.IsEnabled = False
        lblPaddingBottom.IsEnabled = False
        lblPaddingLeft.IsEnabled = False
        lblPaddingRight.IsEnabled = False
        If chkHorizontalTiling.IsChecked Or chkVerticalTiling.IsChecked Then
            lblPaddingTop.IsEnabled = True
            lblPaddingLeft.IsEnabled = True
            lblPaddingBottom.IsEnabled = True
            lblPaddingRight.IsEnabled = True
        Else
            If rbPresetPosition.IsChecked Then
                lblPaddingLeft.IsEnabled = rbPresetPositionTL.IsChecked Or rbPresetPositionML.IsChecked Or rbPresetPositionBL.IsChecked Or rbPresetPositionTC.IsChecked Or rbPresetPositionMC.IsChecked Or rbPresetPositionBC.IsChecked
                lblPaddingRight.IsEnabled = rbPresetPositionTR.IsChecked Or rbPresetPositionMR.IsChecked Or rbPresetPositionBR.IsChecked
                lblPaddingTop.IsEnabled = rbPresetPositionTL.IsChecked Or rbPresetPositionTC.IsChecked Or rbPresetPositionTR.IsChecked Or rbPresetPositionML.IsChecked Or rbPresetPositionMC.IsChecked Or rbPresetPositionMR.IsChecked
                lblPaddingBottom.IsEnabled = rbPresetPositionBL.IsChecked Or rbPresetPositionBC.IsChecked Or rbPresetPositionBR.IsChecked
            End If
        End If
        ' Each text box copies its label's enabled state, so the rules above only need to be
        ' written once.
        txtPaddingTop.IsEnabled = lblPaddingTop.IsEnabled
        txtPaddingBottom.IsEnabled = lblPaddingBottom.IsEnabled
        txtPaddingLeft.IsEnabled = lblPaddingLeft.IsEnabled
        txtPaddingRight.IsEnabled = lblPaddingRight.IsEnabled
    End Sub

    Private Sub btnChangeFontColor_Click(sender As Object, e As Input.MouseButtonEventArgs)
        ' The Windows Forms colour dialog is used. Only R, G and B are copied, so FromRgb gives a
        ' fully opaque colour.
        Dim ChooseColor As New Forms.ColorDialog
        If ChooseColor.ShowDialog = Forms.DialogResult.OK Then
            recFontColor.Fill = New Media.SolidColorBrush(Windows.Media.Color.FromRgb(ChooseColor.Color.R, ChooseColor.Color.G, ChooseColor.Color.B))
            _WMark.TextColor = Windows.Media.Color.FromRgb(ChooseColor.Color.R, ChooseColor.Color.G, ChooseColor.Color.B)
            ReflectWaterMark()
        End If
    End Sub

    Private Sub btnChangeShadowColor_Click(sender As Object, e As Input.MouseButtonEventArgs) Handles _
        recShadowColor.MouseDown
        Dim ChooseColor As New Forms.ColorDialog
        If ChooseColor.ShowDialog = Forms.DialogResult.OK Then
            recShadowColor.Fill = New Media.SolidColorBrush(Windows.Media.Color.FromRgb(ChooseColor.Color.R, ChooseColor.Color.G, ChooseColor.Color.B))
            _WMark.ShadowColor = Windows.Media.Color.FromRgb(ChooseColor.Color.R, ChooseColor.Color.G, ChooseColor.Color.B)
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' Tiling decides which preset anchors can still be chosen. With only vertical tiling, the
    ''' middle row stays usable (horizontal placement). With only horizontal tiling, the centre
    ''' column stays usable. With both, all anchors are disabled. Custom Left and Top are disabled
    ''' whenever tiling is on.
    ''' </summary>
    Private Sub EnableDisablePositionControls()
        If Not IsLoaded Then
            Exit Sub
        End If
        If chkHorizontalTiling.IsChecked Or chkVerticalTiling.IsChecked Then
            rbPresetPosition.IsEnabled = False
            rbCustomPosition.IsEnabled = False
            rbPresetPositionTL.IsEnabled = False
            rbPresetPositionTC.IsEnabled = False
            rbPresetPositionTR.IsEnabled = False
            rbPresetPositionML.IsEnabled = False
            rbPresetPositionMC.IsEnabled = False
            rbPresetPositionMR.IsEnabled = False
            rbPresetPositionBL.IsEnabled = False
            rbPresetPositionBC.IsEnabled = False
            rbPresetPositionBR.IsEnabled = False
            If chkVerticalTiling.IsChecked And chkHorizontalTiling.IsChecked = False Then
                rbPresetPositionML.IsEnabled = True
                rbPresetPositionMC.IsEnabled = True
                rbPresetPositionMR.IsEnabled = True
                ' If no allowed anchor is selected, one is forced so the remaining choice is
                ' always valid. In this case that is middle-left.
                If Not rbPresetPositionMC.IsChecked And Not rbPresetPositionML.IsChecked And Not rbPresetPositionMR.IsChecked Then
                    rbPresetPositionML.IsChecked = True
                End If
            End If
            If chkHorizontalTiling.IsChecked And chkVerticalTiling.IsChecked = False Then
                rbPresetPositionTC.IsEnabled = True
                rbPresetPositionMC.IsEnabled = True
                rbPresetPositionBC.IsEnabled = True
                ' The same rule for horizontal-only tiling, where the default is top-centre.
                If Not rbPresetPositionTC.IsChecked And Not rbPresetPositionMC.IsChecked And Not rbPresetPositionBC.IsChecked Then
                    rbPresetPositionTC.IsChecked = True
                End If
            End If
            txtLeft.IsEnabled = False
            txtTop.IsEnabled = False
            lblLeft.IsEnabled = False
            lblTop.IsEnabled = False
        Else
            ' Without tiling, the anchor grid works only in preset mode, and the Left and Top
            ' fields only in custom mode.
            rbPresetPosition.IsEnabled = True
            rbCustomPosition.IsEnabled = True
            rbPresetPositionTL.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionTC.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionTR.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionML.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionMC.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionMR.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionBL.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionBC.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionBR.IsEnabled = rbPresetPosition.IsChecked
            txtLeft.IsEnabled = rbCustomPosition.IsChecked
            txtTop.IsEnabled = rbCustomPosition.IsChecked
            lblLeft.IsEnabled = rbCustomPosition.IsChecked
            lblTop.IsEnabled = rbCustomPosition.IsChecked
        End If
        ' Padding is done last because its rules read the tiling and radio states set above.
        ShowHidePaddingControls()
    End Sub

    Private Sub rbPresetPosition_Checked(sender As Object, e As RoutedEventArgs) Handles rbPresetPosition.Checked
        If IsLoaded Then
            ' PrevPosition brings back the preset anchor that was in effect before custom mode was
            ' chosen.
            _WMark.Position = PrevPosition
            ReflectWaterMark()
            EnableDisablePositionControls()
        End If
    End Sub

    Private Sub rbCustomPosition_Checked(sender As Object, e As RoutedEventArgs) Handles rbCustomPosition.Checked
        ' In Free mode the preset option is checked again, which runs rbPresetPosition_Checked and
        ' restores PrevPosition.
        If Not Main.Mode = "Free" Then
            _WMark.Position = WatermarkPosition.Custom
            ReflectWaterMark()
            EnableDisablePositionControls()
        Else
            rbPresetPosition.IsChecked = True
            Main.ProFeatureLimitation(General.Phrases("203"))
            EnableDisablePositionControls()
        End If
    End Sub

    Private Sub btnInsertSpecialChar_Click(sender As Object, e As RoutedEventArgs) Handles _
        btnInsertSpecialChar.Click
        ' An empty or null Special string inserts nothing. Otherwise the caret is moved to just
        ' after the inserted text.
        If Not String.IsNullOrEmpty(Special) Then
            Dim IP As Integer = txtWatermark.SelectionStart
            txtWatermark.Text = txtWatermark.Text.Insert(IP, Special)
            txtWatermark.SelectionStart = IP + Special.Length
        End If
    End Sub

    Private Sub txtWatermark_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' The whole text is copied on every change, including changes made by the macro and
        ' special-character inserts.
        _WMark.Text = txtWatermark.Text
        ReflectWaterMark()
    End Sub

    Private Sub cmbFont_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not IsLoaded Then
            Exit Sub
        End If
        ' Stores the first entry of the font's FamilyNames dictionary as a plain string. The CType
        ' cast throws if the selected value is not a FontFamily.
        _WMark.FontFamily = CType(cmbFont.SelectedValue, Windows.Media.FontFamily).FamilyNames.Values(0)
        ReflectWaterMark()
    End Sub

    ''' <summary>
    ''' The Checked and Unchecked handlers for each style button share one body. They read
    ''' IsChecked, so either event leaves _WMark matching the button.
    ''' </summary>
    Private Sub btnBold_Checked(sender As Object, e As RoutedEventArgs)
        _WMark.FontBold = btnBold.IsChecked
        ReflectWaterMark()
    End Sub

    Private Sub btnBold_Unchecked(sender As Object, e As RoutedEventArgs)
        _WMark.FontBold = btnBold.IsChecked
        ReflectWaterMark()
    End Sub

    Private Sub btnItalic_Checked(sender As Object, e As RoutedEventArgs)
        _WMark.FontItalic = btnItalic.IsChecked
        ReflectWaterMark()
    End Sub

    Private Sub btnItalic_Unchecked(sender As Object, e As RoutedEventArgs)
        _WMark.FontItalic = btnItalic.IsChecked
        ReflectWaterMark()
    End Sub

    Private Sub btnUnderline_Checked(sender As Object, e As RoutedEventArgs)
        _WMark.FontUnderline = btnUnderline.IsChecked
        ReflectWaterMark()
    End Sub

    Private Sub btnUnderline_Unchecked(sender As Object, e As RoutedEventArgs)
        _WMark.FontUnderline = btnUnderline.IsChecked
        ReflectWaterMark()
    End Sub

    Private Sub btnStrikethrough_Checked(sender As Object, e As RoutedEventArgs)
        _WMark.FontStrikethrough = btnStrikeThrough.IsChecked
        ReflectWaterMark()
    End Sub

    Private Sub btnStrikethrough_Unchecked(sender As Object, e As RoutedEventArgs)
        _WMark.FontStrikethrough = btnStrikeThrough.IsChecked
        ReflectWaterMark()
    End Sub

    Private Sub nudRotation_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles _
        nudRotation.ValueChanged
        If IsLoaded Then
            ' A cleared or blank rotation box is set to 0, so _WMark.Rotation never receives an
            ' empty value.
            If String.IsNullOrEmpty(nudRotation.Text.Trim) Then nudRotation.Value = 0
            _WMark.Rotation = nudRotation.Value
            ReflectWaterMark()
        End If
    End Sub

End Class
