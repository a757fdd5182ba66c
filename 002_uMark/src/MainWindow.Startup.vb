' Runs the main window's startup and image-list intake. On load it stacks the tool windows along
' the primary screen's right edge and disables the zoom buttons while the list is empty. It then
' reads registry values (Explorer menu entry, auto-load setting, tips, version checks), applies
' the Pro/Free mode and runs first-run prompts. SetLanguage swaps in translated Phrases text.
' AddImageToList builds each image row as a StackPanel whose child order other methods depend on,
' and it records each distinct folder in InputImageList. SetCurrentImage turns the list selection
' into a position that counts only checked rows.
Imports System.ComponentModel
Imports System.IO
Imports Microsoft.Win32
Imports uMark.Language
Imports uMark.Landaren
Imports LandaRen
Imports System.Xml.XPath
Imports uMark.IniFileHandler

Partial Public Class MainWindow

    ''' <summary>
    ''' The Try covers everything except LoadingComplete. Any failure is logged, the rest of startup
    ''' is skipped, and the flag is still set at the end.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            ' Window placement and the disabled view buttons apply only while no images are
            ' listed. Opening with an empty list takes this path.
            If lstImages.Items.Count = 0 Then
                ' Each window sits a fixed distance from the primary screen's right edge, so they
                ' stagger leftward. On a 1920-pixel screen the watermark settings window lands at
                ' 1300 and the filter window at 1610, all 30 pixels from the top.
                SettingsWindowLeft = SystemParameters.PrimaryScreenWidth - 620
                SettingsWindowTop = 30

                WatermarkSettingsWindow.Instance.Left = SettingsWindowLeft
                WatermarkSettingsWindow.Instance.Top = SettingsWindowTop

                ShapeSettings.Instance.Left = SystemParameters.PrimaryScreenWidth - 510
                ShapeSettings.Instance.Top = 30

                EffectsSettings.Instance.Left = SystemParameters.PrimaryScreenWidth - 460
                EffectsSettings.Instance.Top = 30

                QRWindowSettings.Instance.Top = 30
                QRWindowSettings.Instance.Left = SystemParameters.PrimaryScreenWidth - 410

                FilterWindow.Instance.Top = 30
                FilterWindow.Instance.Left = SystemParameters.PrimaryScreenWidth - 310

                btnFitScreen.IsEnabled = False
                btnFullSize.IsEnabled = False
                btnZoomIn.IsEnabled = False
                btnZoomOut.IsEnabled = False
                btnFullScreen.IsEnabled = False

                ' Fit-to-screen starts as the default view mode until the user picks another zoom.
                FitScreenMode = True

                EnableDisableWaterMarkControls()
            End If

            EnableDisableWaterMarkControls()

            InitializeExifTags()

            ' The Explorer menu item is ticked only when the stored value is exactly "1". Any
            ' other value, including a missing one, leaves it unticked.
            If GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "Add") = "1" Then
                mniExplorerContext.IsChecked = True
            Else
                mniExplorerContext.IsChecked = False
            End If

            ' Pro mode hides the register item. Free mode adds a label named TrialWatermark to the
            ' preview canvas; it gets no content here.
            If Mode = "Pro" Then
                mniRegister.Visibility = Visibility.Collapsed
            ElseIf Mode = "Free" Then
                Dim TextElement As New Label

                TextElement.Name = "TrialWatermark"

                CanvasPreview.Children.Add(TextElement)
            End If

            ' Lets pending UI work run before any first-run message boxes or dialogs block the
            ' thread.
            DoEvents()

            If FirstRun = True Then
                If MsgBox(Phrases.Item("172"), vbQuestion + vbYesNo) = MsgBoxResult.Yes Then
                    AddToExplorer()
                End If

                ' The path comes from a different product registry key. The Settings subfolder
                ' must exist before the import is offered.
                Dim OldUMarkDir As String = GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark Pro", "InstallPath")
                If Not String.IsNullOrEmpty(OldUMarkDir) Then OldUMarkDir += "\Settings"

                ' AndAlso short-circuits. The import question appears only when the path is
                ' non-empty and the folder exists.
                If Not String.IsNullOrEmpty(OldUMarkDir) AndAlso Directory.Exists(OldUMarkDir) AndAlso MsgBox(Phrases("171"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                    ImportOldSettings()
                End If

                ' Creates the settings folder after any import. LoadSetting below then has a
                ' directory to look in.
                If Directory.Exists(SettingsDir) = False Then Directory.CreateDirectory(SettingsDir)
            End If

            If Mode = "Free" Then
                lblVersionStatus.Content = Phrases.Item("205")
            Else
                lblVersionStatus.Content = Phrases.Item("206")
            End If

            Dim AutoLoadSetting As String = GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "AutoLoadSetting")
            ' A setting loads only if a file named with the stored value plus ".ucs" exists in
            ' SettingsDir. A stale name is ignored without an error.
            If Not String.IsNullOrEmpty(AutoLoadSetting) AndAlso File.Exists(Path.Combine(SettingsDir, AutoLoadSetting + ".ucs")) Then
                LoadSetting(AutoLoadSetting)
            End If

            ' Tips open as a modal dialog, so the rest of startup waits until it closes.
            If GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "Tips") = "1" Then
                Dim TipsWindow As New Tips
                TipsWindow.ShowDialog()
            End If

            ' The delayed check is scheduled only when this registry value is empty. The timer
            ' fires once after 30 seconds, so the check runs after the window is already usable.
            If GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "AutoCheckLatestVersion") = "" Then
                Dim VersionTimer As New System.Windows.Threading.DispatcherTimer
                VersionTimer.Interval = New TimeSpan(0, 0, 30)
                AddHandler VersionTimer.Tick, AddressOf VersionTimer_Tick
                VersionTimer.Start()
            End If
        Catch ex As Exception
            LogError(ex)
        End Try

        ' Set whether or not startup threw, so handlers that test this flag know the load phase
        ' has ended.
        LoadingComplete = True
    End Sub

    Private Sub SetLanguage()
        Try
            ' When Lang is "en", the headers and labels keep the text already set on the controls.
            ' Otherwise each one is replaced from Phrases by key.
            If Lang <> "en" Then
                mnuFile.Header = Phrases("20")
                mnuWatermark.Header = Phrases("46")
                mniOptions.Header = Phrases("49")
                mniHelp.Header = Phrases("23")
                mniAddImages.Header = Phrases("7")
                mniAddFolder.Header = Phrases("5")
                mnuStartWatermarking.Header = Phrases("40")
                mniExit.Header = Phrases("379")
                mniAddFilter.Header = Phrases("297")
                ' Paired menu items, such as the ones suffixed 2, share one phrase key so both
                ' copies read the same.
                mniAddFilter2.Header = Phrases("297")
                mniAddTextWaterMark2.Header = Phrases("9")
                mniAddImageWaterMark2.Header = Phrases("6")
                mniAddSavedWatermark2.Header = Phrases("8")
                mniRemoveSelectedWaterMark2.Header = Phrases("35")
                mniMoveUp.Header = Phrases("27")
                mniMoveDown.Header = Phrases("26")
                mniSaveWatermark.Header = Phrases("36")
                mnuImportSettings.Header = Phrases("25")
                mniExplorerContext.Header = Phrases("39")
                mniLanguage.Header = Phrases("50")
                mniHelpContents.Header = Phrases("24")
                mniVideoTutorials.Header = Phrases("43")
                mniContactUs.Header = Phrases("13")
                mnuTips.Header = Phrases("38")
                mniRegister.Header = Phrases("31")
                mnuCheckLatestVersion.Header = Phrases("12")
                mniAbout.Header = Phrases("3")
                MenuItemFB.Header = Phrases("42")
                MenuItemWT.Header = Phrases("44")
                mniAutoRotateImages.Header = Phrases("227")

                lblActualSize.Content = Phrases("4")
                lblFitScreen.Content = Phrases("21")
                lblZoomIn.Content = Phrases("47")
                lblZoomOut.Content = Phrases("48")

                lblFullScreen.Content = Phrases("22")

                imgFacebook.ToolTip = Phrases("42")
                imgBlog.ToolTip = Phrases("266")
                imgTwitter.ToolTip = Phrases("264")

                mniAddBorder.Header = Phrases("263")
                mniAddBorder2.Header = Phrases("263")
                mniAddShape.Header = Phrases("262")
                mniAddShape2.Header = Phrases("262")
                mniAddQRCode.Header = Phrases("276")
                mniAddQRCode2.Header = Phrases("276")

                lblPause.Content = Phrases("370")
                lblCancel.Content = Phrases("372")

                mnuExportSettings.Header = Phrases("301")
                mnuImportWatermarkSettings.Header = Phrases("314")
                mniAddCopyRight.Header = Phrases("336")
                mniAddCopyRight2.Header = Phrases("336")

                ' Context menu entries are addressed by position in the resource's Items
                ' collection. Reordering or inserting items in that menu shifts these indices,
                ' which must be updated to match. Positions 8, 11 and 14 are not relabelled.
                Dim WaterMarkMenu As ContextMenu = Me.Resources.Item("WaterMarkContextMenu")
                ' CType throws if the item at an index is not a MenuItem. The Catch then logs it
                ' and stops relabelling the remaining controls.
                CType(WaterMarkMenu.Items(0), MenuItem).Header = Phrases("9")
                CType(WaterMarkMenu.Items(1), MenuItem).Header = Phrases("6")
                CType(WaterMarkMenu.Items(2), MenuItem).Header = Phrases("262")
                CType(WaterMarkMenu.Items(3), MenuItem).Header = Phrases("276")
                CType(WaterMarkMenu.Items(7), MenuItem).Header = Phrases("8")
                CType(WaterMarkMenu.Items(6), MenuItem).Header = Phrases("336")
                CType(WaterMarkMenu.Items(4), MenuItem).Header = Phrases("263")
                CType(WaterMarkMenu.Items(9), MenuItem).Header = Phrases("35")
                CType(WaterMarkMenu.Items(10), MenuItem).Header = Phrases("33")
                CType(WaterMarkMenu.Items(12), MenuItem).Header = Phrases("27")
                CType(WaterMarkMenu.Items(13), MenuItem).Header = Phrases("26")
                CType(WaterMarkMenu.Items(15), MenuItem).Header = Phrases("36")
                CType(WaterMarkMenu.Items(5), MenuItem).Header = Phrases("296")

                ' Same positional scheme as above. Index 2 of the image menu is skipped.
                Dim ImageContextMenu As ContextMenu = Me.Resources.Item("ImageContextMenu")
                CType(ImageContextMenu.Items(0), MenuItem).Header = Phrases("7")
                CType(ImageContextMenu.Items(1), MenuItem).Header = Phrases("5")
                CType(ImageContextMenu.Items(3), MenuItem).Header = Phrases("34")
                CType(ImageContextMenu.Items(4), MenuItem).Header = Phrases("374")
                CType(ImageContextMenu.Items(5), MenuItem).Header = Phrases("375")
                CType(ImageContextMenu.Items(6), MenuItem).Header = Phrases("376")
                CType(ImageContextMenu.Items(7), MenuItem).Header = Phrases("32")

                mniActualSize.Header = Phrases("4")
                mniFitScreen.Header = Phrases("21")
                mniZoomIn.Header = Phrases("47")
                mniZoomout.Header = Phrases("48")
                mniFullScreen.Header = Phrases("22")

                lblAddImages.Content = Phrases("7")
                lblAddFolder.Content = Phrases("5")
                mniRemoveSelectedImage.Header = Phrases("34")
                mniRemoveAllImages.Header = Phrases("32")
                mniRemoveCheckedImage.Header = Phrases("374")
                mniRemoveUncheckedImage.Header = Phrases("375")
                mniRemoveProcessedImages.Header = Phrases("376")

                mniSelectAllImages.Header = Phrases("321")
                mniDeSelectAllImages.Header = Phrases("322")
                mniToggleCheck.Header = Phrases("323")

                lblAddWatermark.Content = Phrases("10")
                mniAddTextWatermark.Header = Phrases("9")
                mniAddImageWatermark.Header = Phrases("6")
                mniAddSavedWatermark.Header = Phrases("8")

                btnMoveUp.ToolTip = Phrases("27")
                btnMoveDown.ToolTip = Phrases("26")
                btnSaveWatermark.ToolTip = Phrases("36")

                mniRemoveSelectedWaterMark.Header = Phrases("35")
                mniRemoveAllWatermarks.Header = Phrases("33")
                lblStart.Content = Phrases("40")
                lblStart.Content = Phrases("279")
                mnuStartWatermarking.Header = Phrases("279")
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the sender first so the version check runs once per timer rather than every 30
    ''' seconds.
    ''' </summary>
    Private Sub VersionTimer_Tick(ByVal Sender As Object, ByVal e As EventArgs)
        CType(Sender, System.Windows.Threading.DispatcherTimer).Stop()
        LatestVersionCheck()
    End Sub

    Private Sub LatestVersionCheck()
        ' No update prompt appears while watermarking is running.
        If WaterMarkInProgress Then Exit Sub
        Try
            Dim Rand As New Random
            ' Next(1, 100) returns 1 to 99. The values 1 to 33 pass, so a check happens on about
            ' one start in three.
            Dim i As Integer = Rand.Next(1, 100)

            If i <= 33 Then
                Dim CU As New CheckUpdates
                Dim LVN As String = CU.GetLatestVersion("uMark Professional")

                ' Compares the fetched version against a fixed constant through GetVersionValue,
                ' which turns each string into something comparable. The empty Catch discards any
                ' network or parse failure without logging or showing anything.
                If GetVersionValue(LVN) > GetVersionValue("6.5") Then
                    Dim NewVersionWindow As New NewVersion
                    NewVersionWindow.ShowDialog()
                End If
            End If
        Catch
        End Try
    End Sub

    Private Sub btnAddImages_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAddImages.Click
        Try
            ' Resets the limit flag so the Free-mode limit message can appear at most once per add
            ' operation, however many files were picked.
            ImageAmountMsg = False

            Dim dlg As New Microsoft.Win32.OpenFileDialog
            ' Each filter entry is a description followed by a pattern list, separated by "|". The
            ' first entry, which combines all formats, is selected by default.
            dlg.Filter = "Images|*.jpg; *.jpeg; *.bmp; *.png; *.gif; *.tif; *.tiff; *.heic"
            dlg.Filter += "|BMP Images|*.bmp"
            dlg.Filter += "|GIF Images|*.gif"
            dlg.Filter += "|JPG Images|*.jpg; *.jpeg"
            dlg.Filter += "|PNG Images|*.png"
            dlg.Filter += "|TIFF Images|*.tif; *.tiff"
            dlg.Filter += "|HEIC Images|*.heic"
            dlg.Multiselect = True

            Dim LID As String = GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "LastImagesPath")

            ' The dialog opens in the last used image folder if it still exists, and otherwise on
            ' the Desktop.
            If Not String.IsNullOrEmpty(LID) And Directory.Exists(LID) Then dlg.InitialDirectory = LID Else dlg.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)

            Dim LastFile As String = ""

            If dlg.ShowDialog = True Then
                For Each ImageFile As String In dlg.FileNames
                    AddImageToList(ImageFile)
                    LastFile = ImageFile
                Next

                ' The folder is taken from the last file picked. A single dialog returns files
                ' from one folder, so this is the folder the user browsed.
                SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "LastImagesPath", Path.GetDirectoryName(LastFile))

                ' Selects the first row only when nothing is selected, so an existing selection is
                ' not moved.
                If lstImages.HasItems And lstImages.SelectedIndex = -1 Then lstImages.SelectedIndex = 0
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub AddImageToList(ByVal ImgPath As String)
        Try
            Dim ImgExists As Boolean = False

            ' The Free-mode test is equality with 50. Once the list holds 50 rows, each further
            ' call returns before adding anything.
            If Not IsRegistered AndAlso Mode = "Free" AndAlso lstImages.Items.Count = 50 Then
                If Not ImageAmountMsg Then
                    ProFeatureLimitation(Phrases("195"))
                    ImageAmountMsg = True
                End If

                Exit Sub
            End If

            ' Duplicate detection compares the full path text in each row's third child with
            ' ImgPath. It is an exact, case-sensitive string match.
            If lstImages.Items.Count > 0 Then
                For CC As Integer = 0 To lstImages.Items.Count - 1
                    If CStr(CType(CType(lstImages.Items(CC).content, StackPanel).Children.Item(2), Label).Content) = ImgPath Then
                        ImgExists = True
                        Exit For
                    End If
                Next
            End If

            If Not ImgExists Then
                ' Shows the preview canvas as soon as at least one image is being added.
                CanvasPreview.Visibility = Visibility.Visible

                Dim mSP As New StackPanel()
                Dim mImage As New System.Windows.Controls.Image()
                Dim mLabel As New Label()
                Dim Chk As New CheckBox()
                Dim lbiNew1 As New ListBoxItem()

                mSP.Orientation = Controls.Orientation.Horizontal

                Dim myUri As Uri = New Uri("/uMark;component/Images/uMark16.png", UriKind.Relative)
                mLabel.Content = ImgPath
                mImage.Source = New Imaging.BitmapImage(myUri)
                mImage.Width = 16
                mImage.Height = 16
                mLabel.Padding = New Thickness(0)
                mLabel.Margin = New Thickness(4, 0, 0, 0)

                Chk.Margin = New Thickness(2)
                ' New rows start checked. The handlers let later toggles update whatever state
                ' depends on which rows are checked.
                Chk.IsChecked = True
                AddHandler Chk.Checked, AddressOf chkImage_Checked
                AddHandler Chk.Unchecked, AddressOf chkImage_UnChecked

                ' Keep this order. SetCurrentImage reads child 0 as the checkbox, and the
                ' duplicate test reads child 2 as the path.
                mSP.Children.Add(Chk)
                mSP.Children.Add(mImage)
                mSP.Children.Add(mLabel)

                lbiNew1.Content = mSP
                AddHandler lbiNew1.MouseDoubleClick, AddressOf ListBoxItem1_MouseDoubleClick
                lstImages.Items.Add(lbiNew1)

                Dim ImgDir As String = Path.GetDirectoryName(ImgPath)

                ' InputImageList keeps one entry per distinct source folder. A second image from
                ' the same folder adds no entry. New entries start with an empty OutputDirectory.
                If IsNothing(InputImageList.Find(Function(l) l.ImageDirectory = ImgDir)) Then
                    Dim NewImage As New InputImage

                    NewImage.ImageDirectory = ImgDir
                    NewImage.OutputDirectory = ""

                    InputImageList.Add(NewImage)

                    NewImage = Nothing
                End If
            End If
        Catch ex As Exception
            LogError(ex)
        End Try

        ' Runs after the Try, so the watermark controls are refreshed even when adding failed.
        EnableDisableWaterMarkControls()
    End Sub

    Private Sub mniAddShape_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniAddShape.Click, mniAddShape2.Click
        ' When CheckToAddWatermark is false, the limitation message is shown instead of the shape
        ' dialog.
        If CheckToAddWatermark Then
            Dim NewWM As New Watermark(WatermarkType.Shape)
            ' The new Shape watermark is handed to the shared ShapeSettings window. Its modal
            ' dialog edits it, and the result is read back from WShape after the dialog closes.
            ShapeSettings.Instance.WShape = NewWM

            ShapeSettings.Instance.Owner = Me
            ShapeSettings.Instance.ShowDialog()
            NewWM = ShapeSettings.Instance.WShape
        Else
            ProFeatureLimitation(Phrases("196"))
        End If

    End Sub

    Private Sub lstImages_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lstImages.KeyDown
        ' Only the Delete key acts on the list. Other keys keep their default ListBox behaviour.
        If e.Key = Input.Key.Delete Then
            RemoveSelectedImage()
        End If
    End Sub

    ''' <summary>
    ''' Converts the selected row's index into a position among checked rows only. It counts
    ''' unchecked rows up to the end index and subtracts that count. This needs a selection; with
    ''' SelectedItem Nothing, the first line throws.
    ''' </summary>
    Private Sub SetCurrentImage()
        Dim EndIndex As Integer

        ' An unchecked selection stops the count one row earlier. For rows checked, unchecked,
        ' checked, selecting index 2 gives 2 minus 1 = 1. Selecting the unchecked index 1 counts
        ' only row 0 and also gives 1, the checked row that follows it.
        If CType(CType(lstImages.SelectedItem.content, StackPanel).Children.Item(0), CheckBox).IsChecked = False Then
            EndIndex = lstImages.SelectedIndex - 1
        Else
            EndIndex = lstImages.SelectedIndex
        End If

        Dim CheckIndex As Integer = 0

        For i As Integer = 0 To EndIndex
            ' Child 0 of each row's StackPanel must be the CheckBox. The cast throws if the row
            ' layout changes.
            If CType(CType(lstImages.Items(i).content, StackPanel).Children.Item(0), CheckBox).IsChecked = False Then
                CheckIndex += 1
            End If
        Next

        CurrentImage = lstImages.SelectedIndex - CheckIndex


    End Sub
End Class
