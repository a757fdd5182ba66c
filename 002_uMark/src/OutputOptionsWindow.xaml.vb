' Collects image output settings in a reusable options window and hands them back through the
' public OutputFormat and Proceed fields. A single shared instance comes from Instance, and
' closing the window only hides it, so the controls and OutputFormat keep their values between
' uses. On load the controls are filled from a registry value and then from OutputSettings.xml in
' AppdataFolder, which btnSetDefault_Click writes with the same element names. Checkbox, radio and
' text handlers keep the enabled and visible controls in step with the chosen format and resize
' mode, and hold back rename, resize and other formats when Mode is "Free". btnOK_Click validates
' the folder and resize inputs, copies everything into OutputFormat, sets Proceed to True and
' hides the window.
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Xml
Imports System.Windows.Markup
Imports System.Text
Imports System.IO
Imports Microsoft.Windows.Controls
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Interaction logic for OutputOptionsWindow.xaml
''' </summary>
Partial Public Class OutputOptionsWindow
    ''' <summary>
    ''' Backing field for Instance; it is created on first access and then reused.
    ''' </summary>
    Private Shared _Instance As OutputOptionsWindow
    ''' <summary>
    ''' Filled by btnOK_Click on each accepted OK. Because the window is reused, members that OK
    ''' sets only in some branches, such as the resize sizes, keep whatever an earlier OK stored.
    ''' </summary>
    Public OutputFormat As New OutputOptions
    ''' <summary>
    ''' True only after btnOK_Click passes every check; the Closing handler resets it to False, so a
    ''' hidden window with Proceed False means the user left without OK.
    ''' </summary>
    Public Proceed As Boolean
    Public MetadataPresent As Boolean

    Public Shared ReadOnly Property Instance() As OutputOptionsWindow
        Get
            ' The first call constructs the window and later calls return the same object. Because
            ' Closing hides instead of closing, the returned window can be shown again.
            If _Instance Is Nothing Then
                _Instance = New OutputOptionsWindow()
            End If
            Return _Instance
        End Get
    End Property
    ''' <summary>
    ''' Runs from Window_Initialized, before the window is shown. For Lang "en" the XAML text stays;
    ''' any other language replaces captions with entries from phrases keyed by number.
    ''' </summary>
    Private Sub SetLanguage()
        If Lang <> "en" Then

            Me.Title = phrases("101")
            gbOutputLocation.Header = phrases("102")
            lblSaveInFolder.Content = phrases("104")
            btnSelectFolder.Content = phrases("103")
            chkDirectoryStructure.Content = phrases("295")
            gbOutputFormat.Header = phrases("105")
            lblOutputFormat.Content = phrases("105")
            lblJpegQuality.Content = phrases("107")
            cbiSameasSource.Content = phrases("106")
            chkCombine.Content = phrases("294")
            gbRename.Header = phrases("108")
            chkRename.Content = phrases("109")
            lblRenameFormat.Content = phrases("110")
            btnRenameMacro.Content = phrases("111")
            ' Macro menu captions keep the literal token in front of the translated text, so the
            ' user still sees what gets inserted, for example "[#] = " followed by the phrase and
            ' the sample "(1,2,3...)".
            mnuMacroOriginalName.Header = "[O] = " & phrases("112")
            mnuMacroNumber.Header = "[#] = " & phrases("113") & " (1,2,3...)"
            mnuMacroNumber2.Header = "[##] = " & phrases("114") & " (01,02,03...)"
            mnuMacroNumber3.Header = "[###] = " & phrases("115") & " (001,002,003...)"
            mnuMacroNumber4.Header = "[####] = " & phrases("116") & " (0001,0002,0003...)"
            mnuMacroDateMDY.Header = "[D] = " & phrases("117") & " (MMDDYYYY)"
            mnuMacroDateDMY.Header = "[DD] = " & phrases("117") & " (DDMMYYYY)"
            gbResize.Header = phrases("118")
            chkResize.Content = phrases("119")
            chkPreserveAspectRatio.Content = phrases("120")
            rbResizePercentage.Content = phrases("121")
            rbResizeAbsolute.Content = phrases("122")
            chkDontEnlarge.Content = phrases("125")
            ' The percentage and absolute panels share captions, so label2 and label6 both use
            ' phrase 123, and label4 and label8 both use phrase 124.
            label2.Content = phrases("123")
            label6.Content = phrases("123")
            label4.Content = phrases("124")
            label8.Content = phrases("124")
            rbLongest.Content = phrases("320")
            chkOpenOutputDir.Content = phrases("373")
            btnSetDefault.Content = phrases("126")
            btnOK.Content = phrases("127")
            lblMetaData.Content = phrases("332")
            cmbIncludeAll.Content = phrases("329")
            cmbExcludeGeo.Content = phrases("330")
            cmbExcludeAll.Content = phrases("331")
            cmbCopyrightonly.Content = phrases("354")
            lblCopyrightWarning.Content = phrases("355")

        End If

    End Sub

    ''' <summary>
    ''' Checks run in a fixed order: folder entered, folder exists or can be created, folder
    ''' writable, no clash with input folders, then resize values. Any failure shows a message and
    ''' returns with Proceed unchanged and the window still open; only a full pass copies the
    ''' controls into OutputFormat.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        ' OutputPath is stored before any check runs, so it changes even when a later check
        ' rejects the OK.
        If Not String.IsNullOrEmpty(txtSaveLocation.Text) Then
            OutputFormat.OutputPath = txtSaveLocation.Text
        End If

        ' Falls back to the first format when none is selected, so the later
        ' SelectedValue.ToString has a value to read.
        If cmbOutputFormat.SelectedIndex = -1 Then
            cmbOutputFormat.SelectedIndex = 0
        End If

        If txtSaveLocation.Text.Trim = "" Then
            MsgBox(Phrases("128"))
            Exit Sub
        End If
        ' The owner is taken as the main window so its InputImageList can be searched.
        Dim parentwin As MainWindow
        If txtSaveLocation.Text.Trim <> "" Then
            parentwin = Me.Owner
            ' A missing folder is offered for creation; declining or a failed CreateDirectory ends
            ' the OK without storing the other settings. A newly created folder skips the access
            ' probe and the input-folder check.
            If Not Directory.Exists(txtSaveLocation.Text) Then
                If MsgBox(Phrases("129"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Try
                        Directory.CreateDirectory(txtSaveLocation.Text)
                    Catch ex As Exception
                        MsgBox(Phrases("291"))
                        Exit Sub
                    End Try
                Else : Exit Sub
                End If
            Else
                'check if we have access to the folder
                If Not Me.IsAccessible(txtSaveLocation.Text) Then
                    'no access
                    MsgBox(Phrases("291"))
                    Exit Sub
                End If
                'test if the output folder is in the list of inputs who have the original folder structure
                If Not IsNothing(parentwin.InputImageList.Find(Function(p) p.ImageDirectory = txtSaveLocation.Text)) And txtRenameFormat.Text = "[O]" And cmbOutputFormat.SelectedValue <> "pdf" Then

                    MsgBox(Phrases("292"))
                    Exit Sub

                End If
            End If
        End If

        ' With aspect ratio preserved, one absolute side is enough. Without it, both sides are
        ' required. The longest side mode needs its size either way.
        If chkResize.IsChecked And (rbResizeAbsolute.IsChecked Or rbLongest.IsChecked) Then
            ' With aspect ratio kept in absolute mode, W "800" and H "" passes, while both empty
            ' shows phrase 130. Longest-side mode always takes the Else branch, since aspect ratio
            ' does not matter there.
            If chkPreserveAspectRatio.IsChecked And Not rbLongest.IsChecked Then
                If txtResizeAbsoluteH.Text.Trim = "" And txtResizeAbsoluteW.Text.Trim = "" Then
                    MsgBox(Phrases("130"), MsgBoxStyle.Information)
                    Exit Sub
                End If
            Else
                If rbLongest.IsChecked Then
                    ' IsNumeric rejects text like "abc"; the Integer.MaxValue bound rejects
                    ' "1e10", which IsNumeric accepts but which cannot fit an Integer.
                    If Not IsNumeric(txtLongSize.Text) OrElse Math.Abs(CDbl(txtLongSize.Text)) >= Integer.MaxValue Then
                        MsgBox("You need to enter the size of the longest side of the image", MsgBoxStyle.Information)
                        Exit Sub
                    End If
                Else
                    ' Without aspect ratio both sides are required: W "800" with H "" shows phrase
                    ' 131.
                    If txtResizeAbsoluteH.Text.Trim = "" Or txtResizeAbsoluteW.Text.Trim = "" Then
                        MsgBox(Phrases("131"), MsgBoxStyle.Information)
                        Exit Sub
                    End If
                End If
            End If
        End If
        ' Every check has passed from here; the controls are copied into OutputFormat.
        OutputFormat.KeepDirectoryStructure = chkDirectoryStructure.IsChecked
        OutputFormat.OutputFormat = cmbOutputFormat.SelectedValue.ToString
        OutputFormat.Rename = chkRename.IsChecked
        OutputFormat.RenameFormat = txtRenameFormat.Text
        ' Stores the combo position as a number, not the item text, so the order of items in
        ' cmbExifInclude fixes its meaning.
        OutputFormat.ExifDataToInclude = cmbExifInclude.SelectedIndex
        If chkPreserveAspectRatio.IsChecked Then
            OutputFormat.AspectRatio = True
        Else : OutputFormat.AspectRatio = False
        End If

        ' Sizes are written only when resizing is on; with it off they keep their earlier values
        ' and ResizeImage below records that resizing is off.
        If chkResize.IsChecked Then
            If rbResizeAbsolute.IsChecked Then

                OutputFormat.ResizeFormat = OutputOptions.ResizeType.Absolute
                ' An empty side is stored as Nothing, which the aspect-ratio rule above permits
                ' for one side.
                If String.IsNullOrEmpty(txtResizeAbsoluteW.Text) Then
                    OutputFormat.ResizeWidth = Nothing
                Else : OutputFormat.ResizeWidth = txtResizeAbsoluteW.Text
                End If

                If String.IsNullOrEmpty(txtResizeAbsoluteH.Text) Then
                    OutputFormat.ResizeHeight = Nothing
                Else : OutputFormat.ResizeHeight = txtResizeAbsoluteH.Text
                End If
            ElseIf rbLongest.IsChecked And Not String.IsNullOrEmpty(txtLongSize.Text) Then
                OutputFormat.ResizeFormat = OutputOptions.ResizeType.LongestSide
                OutputFormat.LongestSideSize = txtLongSize.Text
            Else
                ' After load the percentage boxes are not left empty, since their TextChanged
                ' handlers replace empty text with 100.
                OutputFormat.ResizeFormat = OutputOptions.ResizeType.Percentage
                If String.IsNullOrEmpty(txtResizePercentW.Text) Then
                    OutputFormat.ResizeWidth = Nothing
                Else : OutputFormat.ResizeWidth = txtResizePercentW.Text
                End If

                If String.IsNullOrEmpty(txtResizePercentH.Text) Then
                    OutputFormat.ResizeHeight = Nothing
                Else : OutputFormat.ResizeHeight = txtResizePercentH.Text
                End If
            End If
        End If

        OutputFormat.ResizeImage = chkResize.IsChecked
        OutputFormat.CombineToSinglePDF = chkCombine.IsChecked
        OutputFormat.DontEnlargeSmallImage = chkDontEnlarge.IsChecked

        ' Quality comes from nudJpegQuality only when the second format entry is selected; every
        ' other format stores "90".
        If cmbOutputFormat.SelectedIndex = 1 Then
            OutputFormat.jpegQuality = nudJpegQuality.Text
        Else
            OutputFormat.jpegQuality = "90"
        End If
        OutputFormat.OpenOutputDirectory = chkOpenOutputDir.IsChecked

        ' Set only after all values are copied; the window then hides rather than closing, so
        ' Instance can show it again.
        Proceed = True

        Me.Hide()
    End Sub
    ''' <summary>
    ''' Tests write access by creating and deleting a new file with a random name in the folder.
    ''' Only the file the probe created is removed. Any exception, including a missing folder, gives
    ''' False.
    ''' </summary>
    Private Function IsAccessible(ByVal Directory As String) As Boolean
        Dim accessible As Boolean = True
        ' CreateNew below fails instead of opening a file that already exists, so together with
        ' the random name the probe does not touch files already in the folder.
        Dim probe As String = Directory & "\" & Path.GetRandomFileName()
        Try
            ' Dispose closes the handle at once, which File.Delete in the Finally block needs in
            ' order to remove the file.
            System.IO.File.Open(probe, FileMode.CreateNew).Dispose()
        Catch ex As Exception
            accessible = False
        Finally
            If accessible Then
                File.Delete(probe)
            End If

        End Try
        Return accessible
    End Function
    ''' <summary>
    ''' Opens the macro menu on a left click, placed relative to the button.
    ''' </summary>
    Private Sub btnRenameMacro_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRenameMacro.Click
        mnuRenameMacros.PlacementTarget = Me.btnRenameMacro
        mnuRenameMacros.Placement = System.Windows.Controls.Primitives.PlacementMode.Relative
        mnuRenameMacros.IsOpen = True
    End Sub

    ''' <summary>
    ''' Cancels the close and hides the window so the shared instance survives for the next use;
    ''' Proceed False marks the dialog as dismissed without OK.
    ''' </summary>
    Private Sub OutputOptionsWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing


        Proceed = False
        e.Cancel = True
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Fills the controls from saved values, then applies the format-dependent layout and the Free
    ''' mode limits.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' With On Error Resume Next any failing statement, such as CBool on bad text or a missing
        ' child node, is skipped and loading continues at the next statement, so one bad setting
        ' does not stop the rest.
        On Error Resume Next
        Dim outputFolder As String, xmldoc As XmlDocument, outputSetting As XmlNode
        ' The folder stored by btnSelectFolder_Click is used first, and only if it exists and
        ' passes the write probe.
        outputFolder = GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "OutputPath")
        If Not String.IsNullOrEmpty(outputFolder) And Directory.Exists(outputFolder) And IsAccessible(outputFolder) Then

            txtSaveLocation.Text = outputFolder
        End If

        'Load the last used output settings
        Dim OutputSettingsXML As String = Path.Combine(AppdataFolder, "OutputSettings.xml")
        ' Settings are applied in the file's element order; a SavePath element that passes the
        ' probe replaces the registry folder.
        If File.Exists(OutputSettingsXML) Then

            xmldoc = New XmlDocument()
            xmldoc.XmlResolver = Nothing
            xmldoc.Load(OutputSettingsXML)
            outputSetting = xmldoc.SelectSingleNode("OutputSettings")
            ' Each element's first child node is read as its text; the names match those written
            ' by btnSetDefault_Click.
            For Each xn As XmlNode In outputSetting.ChildNodes
                Select Case xn.Name
                    Case "SavePath"
                        ' The access probe creates and removes a randomly named file in this folder.
                        If IsAccessible(xn.ChildNodes(0).Value) Then
                            txtSaveLocation.Text = xn.ChildNodes(0).Value
                        End If

                    Case "OutputFormat"
                        ' In Free mode format, rename, resize and Exif settings are not restored,
                        ' while JpegQuality, DirectoryStructure, Combine and OpenOutputDir are.
                        If Mode <> "Free" Then
                            cmbOutputFormat.SelectedValue = xn.ChildNodes(0).Value
                            ' An unknown saved format leaves no selection, so the first entry is
                            ' chosen.
                            If cmbOutputFormat.SelectedIndex = -1 Then
                                cmbOutputFormat.SelectedIndex = 0
                            End If
                        End If
                    Case "JpegQuality"
                        nudJpegQuality.Value = CInt(xn.ChildNodes(0).Value)
                    Case "DirectoryStructure"
                        chkDirectoryStructure.IsChecked = CBool(xn.ChildNodes(0).Value)
                    Case "Combine"
                        chkCombine.IsChecked = CBool(xn.ChildNodes(0).Value)
                    Case "Rename"
                        If Mode <> "Free" Then
                            chkRename.IsChecked = CBool(xn.ChildNodes(0).Value)
                        End If

                    Case "RenameFormat"
                        If Mode <> "Free" Then
                            txtRenameFormat.Text = xn.ChildNodes(0).Value
                        End If

                    Case "Resize"
                        If Mode <> "Free" Then
                            chkResize.IsChecked = CBool(xn.ChildNodes(0).Value)
                        End If
                    Case "PreserveAspect"
                        If Mode <> "Free" Then
                            chkPreserveAspectRatio.IsChecked = CBool(xn.ChildNodes(0).Value)
                        End If
                    Case "ResizeMode"
                        If Mode <> "Free" Then
                            ' "LongestSize" as a ResizeMode value selects rbLongest; the separate
                            ' LongestSize element holds the size itself.
                            If xn.ChildNodes(0).Value = "Absolute" Then
                                rbResizeAbsolute.IsChecked = True
                            ElseIf xn.ChildNodes(0).Value = "Percentage" Then
                                rbResizePercentage.IsChecked = True
                            ElseIf xn.ChildNodes(0).Value = "LongestSize" Then
                                rbLongest.IsChecked = True
                            End If
                        End If
                    Case "LongestSize"
                        If Mode <> "Free" Then
                            txtLongSize.Text = xn.ChildNodes(0).Value
                        End If
                    Case "PercentageW"
                        If Mode <> "Free" Then
                            txtResizePercentW.Text = xn.ChildNodes(0).Value
                        End If
                    Case "PercentageH"
                        If Mode <> "Free" Then
                            txtResizePercentH.Text = xn.ChildNodes(0).Value
                        End If
                    Case "AbsoluteW"
                        If Mode <> "Free" Then
                            txtResizeAbsoluteW.Text = xn.ChildNodes(0).Value
                        End If
                    Case "AbsoluteH"
                        If Mode <> "Free" Then
                            txtResizeAbsoluteH.Text = xn.ChildNodes(0).Value
                        End If
                    Case "DontEnlarge"
                        If Mode <> "Free" Then
                            chkDontEnlarge.IsChecked = CBool(xn.ChildNodes(0).Value)
                        End If
                    Case "ExifDataToInclude"
                        If Mode <> "Free" Then
                            ' Restored by position, matching the index btnSetDefault_Click writes.
                            cmbExifInclude.SelectedIndex = CInt(xn.ChildNodes(0).Value)
                        End If
                    Case "OpenOutputDir"
                        chkOpenOutputDir.IsChecked = CType(xn.ChildNodes(0).Value, Boolean)
                End Select
            Next
            outputSetting = Nothing
            xmldoc = Nothing
        End If

        ' Same layout rules as cmbOutputFormat_SelectionChanged, but applied whatever the Mode:
        ' jpg shows quality and hides Combine, pdf shows Combine and disables renaming, anything
        ' else hides both and clears Combine.
        If cmbOutputFormat.SelectedValue = "jpg" Then
            lblJpegQuality.Visibility = Windows.Visibility.Visible
            nudJpegQuality.Visibility = Windows.Visibility.Visible
            chkCombine.Visibility = Windows.Visibility.Collapsed
            chkCombine.IsChecked = False
            gbRename.IsEnabled = True
        ElseIf cmbOutputFormat.SelectedValue = "pdf" Then
            lblJpegQuality.Visibility = Windows.Visibility.Collapsed
            nudJpegQuality.Visibility = Windows.Visibility.Collapsed
            chkCombine.Visibility = Windows.Visibility.Visible
            gbRename.IsEnabled = False
        Else
            lblJpegQuality.Visibility = Windows.Visibility.Collapsed
            nudJpegQuality.Visibility = Windows.Visibility.Collapsed
            chkCombine.Visibility = Windows.Visibility.Collapsed
            gbRename.IsEnabled = True
            chkCombine.IsChecked = False
        End If

        ' Free mode clears rename and resize after loading, whatever the controls held.
        If Mode = "Free" Then
            chkRename.IsChecked = False
            chkResize.IsChecked = False
        End If
        ' Enabled states are refreshed last, after every check box and radio has its final value.
        EnableDisableRenameControls()
        EnableDisableResizeControls()
    End Sub

    ''' <summary>
    ''' Opens the dialog at the current folder when it exists; a picked folder must pass the write
    ''' probe before it is shown and stored.
    ''' </summary>
    Private Sub btnSelectFolder_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSelectFolder.Click
        Dim ofd As New Forms.FolderBrowserDialog
        If Not String.IsNullOrEmpty(txtSaveLocation.Text) And Directory.Exists(txtSaveLocation.Text) Then
            ofd.SelectedPath = txtSaveLocation.Text
        End If

        If ofd.ShowDialog = Forms.DialogResult.OK Then
            'check if we have access to the folder
            If Not Me.IsAccessible(ofd.SelectedPath) Then
                'no access
                MsgBox(Phrases("291"))
                Exit Sub
            End If
            txtSaveLocation.Text = ofd.SelectedPath
            ' Saved as OutputPath for the current user, which Window_Loaded reads first on the
            ' next load.
            SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "OutputPath", ofd.SelectedPath)
        End If
    End Sub

    ''' <summary>
    ''' In Free mode ProFeatureLimitation is called and the box is unchecked again; that raises
    ''' chkResize_Unchecked, and IsChecked is then False, so the per-mode refresh below is skipped.
    ''' </summary>
    Private Sub chkResize_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkResize.Checked
        If Mode = "Free" Then
            ProFeatureLimitation(Phrases("198"))
            chkResize.IsChecked = False
        End If

        EnableDisableResizeControls()
        ' The per-mode helpers look only at their own radio buttons, so they run only while
        ' resizing is on.
        If chkResize.IsChecked Then
            EnableDisableAbsoluteResizeControls()
            EnableDisablePercentageResizeControls()
            EnableDisableLongestSizeControls()
        End If
    End Sub

    Private Sub chkResize_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkResize.Unchecked
        EnableDisableResizeControls()
    End Sub

    Private Sub cmbOutputFormat_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbOutputFormat.SelectionChanged
        ' Ignored until loaded; Window_Loaded applies the same layout itself.
        If Not Me.IsLoaded Then Exit Sub
        If Mode <> "Free" Then
            If cmbOutputFormat.SelectedValue = "jpg" Then

                lblJpegQuality.Visibility = Windows.Visibility.Visible
                nudJpegQuality.Visibility = Windows.Visibility.Visible
                chkCombine.Visibility = Windows.Visibility.Collapsed
                chkCombine.IsChecked = False
                gbRename.IsEnabled = True
            ElseIf cmbOutputFormat.SelectedValue = "pdf" Then
                lblJpegQuality.Visibility = Windows.Visibility.Collapsed
                nudJpegQuality.Visibility = Windows.Visibility.Collapsed
                chkCombine.Visibility = Windows.Visibility.Visible
                gbRename.IsEnabled = False

            Else
                lblJpegQuality.Visibility = Windows.Visibility.Collapsed
                nudJpegQuality.Visibility = Windows.Visibility.Collapsed
                chkCombine.Visibility = Windows.Visibility.Collapsed
                gbRename.IsEnabled = True
                chkCombine.IsChecked = False
            End If
        Else
            ' Free mode allows only the first format; resetting to index 0 raises this handler
            ' again, which then finds index 0 and does nothing.
            If cmbOutputFormat.SelectedIndex <> 0 Then
                ProFeatureLimitation(Phrases("199"))
                cmbOutputFormat.SelectedIndex = 0
            End If
        End If

    End Sub
    ''' <summary>
    ''' Same Free mode pattern as chkResize_Checked: unchecking raises chkRename_Unchecked, which
    ''' refreshes the controls.
    ''' </summary>
    Private Sub chkRename_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkRename.Checked
        If Mode = "Free" Then
            ProFeatureLimitation(Phrases("200"))
            chkRename.IsChecked = False
        End If
        EnableDisableRenameControls()

    End Sub
    ''' <summary>
    ''' The format box and macro button follow the rename check box; before load it does nothing,
    ''' and Window_Loaded calls it at the end.
    ''' </summary>
    Private Sub EnableDisableRenameControls()
        If Not Me.IsLoaded Then Exit Sub
        txtRenameFormat.IsEnabled = chkRename.IsChecked
        btnRenameMacro.IsEnabled = chkRename.IsChecked
    End Sub
    Private Sub chkRename_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkRename.Unchecked
        EnableDisableRenameControls()
    End Sub

    ''' <summary>
    ''' Each size box is enabled only when resizing is on and its own mode is chosen; chkDontEnlarge
    ''' applies only to absolute and longest-side modes.
    ''' </summary>
    Private Sub EnableDisableResizeControls()
        If Not Me.IsLoaded Then Exit Sub
        txtResizeAbsoluteH.IsEnabled = chkResize.IsChecked And rbResizeAbsolute.IsChecked
        txtResizeAbsoluteW.IsEnabled = chkResize.IsChecked And rbResizeAbsolute.IsChecked
        txtResizePercentH.IsEnabled = chkResize.IsChecked And rbResizePercentage.IsChecked
        txtResizePercentW.IsEnabled = chkResize.IsChecked And rbResizePercentage.IsChecked
        txtLongSize.IsEnabled = chkResize.IsChecked And rbLongest.IsChecked

        rbLongest.IsEnabled = chkResize.IsChecked
        rbResizeAbsolute.IsEnabled = chkResize.IsChecked
        rbResizePercentage.IsEnabled = chkResize.IsChecked
        chkPreserveAspectRatio.IsEnabled = chkResize.IsChecked
        chkDontEnlarge.IsEnabled = chkResize.IsChecked And (rbResizeAbsolute.IsChecked Or rbLongest.IsChecked)
    End Sub
    Private Function getImageFromControl(ByVal controlToConvert As Grid) As PngBitmapEncoder
        Dim startSize = New Size(controlToConvert.ActualWidth, controlToConvert.ActualHeight)
        controlToConvert.Measure(startSize)
        controlToConvert.Arrange(New Rect(startSize))

        Dim bmp = New RenderTargetBitmap( _
        CInt(startSize.Width), _
        CInt(startSize.Height), 96, 96, System.Windows.Media.PixelFormats.Pbgra32)

        bmp.Render(controlToConvert)

        Dim enc = New PngBitmapEncoder
        enc.Frames.Add(BitmapFrame.Create(bmp))

        Return enc
    End Function
    Private Function GetImageOfControl(ByVal controlToConvert As Grid) As ImageSource
        Return getImageFromControl(controlToConvert).Frames(0)
    End Function
    Private Function SaveImageOfControl(ByVal controlToConvert As Grid, ByVal fileName As String) As Boolean
        Try
            Using stm = New IO.FileStream(fileName, IO.FileMode.Create)
                Dim enc = getImageFromControl(controlToConvert)
                enc.Save(stm)
            End Using
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Inserts at the caret position given by SelectionStart; any selected text stays in place.
    ''' </summary>
    Private Sub mnuMacroOriginalName_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuMacroOriginalName.Click
        txtRenameFormat.Text = txtRenameFormat.Text.Insert(txtRenameFormat.SelectionStart, "[O]")
    End Sub

    ''' <summary>
    ''' The typed text follows the hash marks: entering 5 inserts "[#5]". Cancelling InputBox
    ''' returns an empty string, giving "[#]".
    ''' </summary>
    Private Sub mnuMacroNumber_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuMacroNumber.Click
        Dim number As String
        number = InputBox(Phrases("378"), , "1")
        txtRenameFormat.Text = txtRenameFormat.Text.Insert(txtRenameFormat.SelectionStart, "[#" & number & "]")
    End Sub

    ''' <summary>
    ''' Same as mnuMacroNumber_Click with two hashes; entering 10 inserts "[##10]".
    ''' </summary>
    Private Sub mnuMacroNumber2_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuMacroNumber2.Click
        Dim number As String
        number = InputBox(Phrases("378"), , "1")
        txtRenameFormat.Text = txtRenameFormat.Text.Insert(txtRenameFormat.SelectionStart, "[##" & number & "]")
    End Sub

    ''' <summary>
    ''' Three hashes; the default 1 inserts "[###1]".
    ''' </summary>
    Private Sub mnuMacroNumber3_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuMacroNumber3.Click
        Dim number As String
        number = InputBox(Phrases("378"), , "1")
        txtRenameFormat.Text = txtRenameFormat.Text.Insert(txtRenameFormat.SelectionStart, "[###" & number & "]")
    End Sub

    ''' <summary>
    ''' Four hashes; the default 1 inserts "[####1]".
    ''' </summary>
    Private Sub mnuMacroNumber4_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuMacroNumber4.Click
        Dim number As String
        number = InputBox(Phrases("378"), , "1")
        txtRenameFormat.Text = txtRenameFormat.Text.Insert(txtRenameFormat.SelectionStart, "[####" & number & "]")
    End Sub

    ''' <summary>
    ''' Inserts [D], which the menu caption lists as MMDDYYYY.
    ''' </summary>
    Private Sub mnuMacroDateMDY_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuMacroDateMDY.Click
        txtRenameFormat.Text = txtRenameFormat.Text.Insert(txtRenameFormat.SelectionStart, "[D]")
    End Sub

    ''' <summary>
    ''' Inserts [DD], which the menu caption lists as DDMMYYYY.
    ''' </summary>
    Private Sub mnuMacroDateDMY_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuMacroDateDMY.Click
        txtRenameFormat.Text = txtRenameFormat.Text.Insert(txtRenameFormat.SelectionStart, "[DD]")
    End Sub

    Private Sub txtResizePercentH_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If chkPreserveAspectRatio.IsChecked Then
            txtResizePercentH.Text = txtResizePercentW.Text
        End If

    End Sub

    Private Sub txtResizePercentW_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If chkPreserveAspectRatio.IsChecked Then
            txtResizePercentW.Text = txtResizePercentH.Text
        End If

    End Sub

    ''' <summary>
    ''' Empty, non-numeric, negative or over-long text is replaced by 100. That assignment raises this handler
    ''' again, which then mirrors 100 to the height if aspect ratio is kept. Zero is accepted.
    ''' </summary>
    Private Sub txtResizePercentW_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtResizePercentW.TextChanged
        ' Examples: "abc" and "-5" become 100; "1e10" passes IsNumeric but is beyond
        ' Integer.MaxValue and becomes 100; "12.6" is kept because CInt gives 13, and "-0.4" is
        ' kept because CInt gives 0.
        If Not Me.IsLoaded Then Exit Sub
        If txtResizePercentW.Text.Trim = "" Then
            txtResizePercentW.Text = 100
            Exit Sub
        Else
            If Not IsNumeric(txtResizePercentW.Text) OrElse Math.Abs(CDbl(txtResizePercentW.Text)) >= Integer.MaxValue Then
                txtResizePercentW.Text = 100
                Exit Sub
            End If
            If CInt(txtResizePercentW.Text) < 0 Then
                txtResizePercentW.Text = 100
                Exit Sub
            End If
        End If
        ' Mirroring sets the height box, which runs txtResizePercentH_TextChanged and copies the
        ' same text back into the width.
        If chkPreserveAspectRatio.IsChecked Then
            txtResizePercentH.Text = txtResizePercentW.Text
        End If
    End Sub

    ''' <summary>
    ''' Same checks as the width handler, mirroring into the width when aspect ratio is kept.
    ''' </summary>
    Private Sub txtResizePercentH_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtResizePercentH.TextChanged
        If Not Me.IsLoaded Then Exit Sub
        If txtResizePercentH.Text.Trim = "" Then
            txtResizePercentH.Text = 100
            Exit Sub
        Else

            If Not IsNumeric(txtResizePercentH.Text) OrElse Math.Abs(CDbl(txtResizePercentH.Text)) >= Integer.MaxValue Then
                txtResizePercentH.Text = 100
                Exit Sub
            End If
            If CInt(txtResizePercentH.Text) < 0 Then
                txtResizePercentH.Text = 100
                Exit Sub
            End If
        End If
        If chkPreserveAspectRatio.IsChecked Then
            txtResizePercentW.Text = txtResizePercentH.Text
        End If
    End Sub
    ''' <summary>
    ''' Unlike the percentage boxes, empty text stays empty, since btnOK_Click accepts one empty
    ''' side with aspect ratio kept and stores it as Nothing. Non-numeric, oversized or negative
    ''' text becomes 100; for example "-20" becomes 100.
    ''' </summary>
    Private Sub txtResizeAbsoluteW_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtResizeAbsoluteW.TextChanged
        If Not Me.IsLoaded Then Exit Sub
        If txtResizeAbsoluteW.Text.Trim = "" Then Exit Sub
        If Not IsNumeric(txtResizeAbsoluteW.Text) OrElse Math.Abs(CDbl(txtResizeAbsoluteW.Text)) >= Integer.MaxValue Then
            txtResizeAbsoluteW.Text = 100
            Exit Sub
        End If
        If CInt(txtResizeAbsoluteW.Text) < 0 Then
            txtResizeAbsoluteW.Text = 100
        End If
    End Sub

    ''' <summary>
    ''' Same rules as txtResizeAbsoluteW_TextChanged, for the height.
    ''' </summary>
    Private Sub txtResizeAbsoluteH_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtResizeAbsoluteH.TextChanged
        If Not Me.IsLoaded Then Exit Sub
        If txtResizeAbsoluteH.Text.Trim = "" Then Exit Sub
        If Not IsNumeric(txtResizeAbsoluteH.Text) OrElse Math.Abs(CDbl(txtResizeAbsoluteH.Text)) >= Integer.MaxValue Then
            txtResizeAbsoluteH.Text = 100
            Exit Sub
        End If
        If CInt(txtResizeAbsoluteH.Text) < 0 Then
            txtResizeAbsoluteH.Text = 100
        End If
    End Sub

    ''' <summary>
    ''' Copies the width percentage into the height so both start equal when aspect ratio is
    ''' switched on; the height handler then mirrors it back.
    ''' </summary>
    Private Sub chkPreserveAspectRatio_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkPreserveAspectRatio.Checked
        If Me.IsInitialized Then
            txtResizePercentH.Text = txtResizePercentW.Text
        End If

    End Sub

    Private Sub rbResizePercentage_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbResizePercentage.Checked
        EnableDisablePercentageResizeControls()
    End Sub
    ''' <summary>
    ''' Uses only rbResizePercentage; the resize check box is covered by
    ''' EnableDisableResizeControls.
    ''' </summary>
    Private Sub EnableDisablePercentageResizeControls()
        If Not Me.IsLoaded Then Exit Sub
        label2.IsEnabled = rbResizePercentage.IsChecked
        label3.IsEnabled = rbResizePercentage.IsChecked
        label4.IsEnabled = rbResizePercentage.IsChecked
        label5.IsEnabled = rbResizePercentage.IsChecked
        txtResizePercentW.IsEnabled = rbResizePercentage.IsChecked
        txtResizePercentH.IsEnabled = rbResizePercentage.IsChecked
    End Sub
    ''' <summary>
    ''' Enables chkDontEnlarge for longest-side or absolute mode.
    ''' </summary>
    Private Sub EnableDisableLongestSizeControls()
        If Not Me.IsLoaded Then Exit Sub
        label77.IsEnabled = rbLongest.IsChecked
        txtLongSize.IsEnabled = rbLongest.IsChecked
        chkDontEnlarge.IsEnabled = rbLongest.IsChecked Or rbResizeAbsolute.IsChecked
    End Sub
    ''' <summary>
    ''' Called from the absolute radio handlers and from chkResize_Checked.
    ''' </summary>
    Private Sub EnableDisableAbsoluteResizeControls()
        If Not Me.IsLoaded Then Exit Sub
        label6.IsEnabled = rbResizeAbsolute.IsChecked
        label7.IsEnabled = rbResizeAbsolute.IsChecked
        label8.IsEnabled = rbResizeAbsolute.IsChecked
        label9.IsEnabled = rbResizeAbsolute.IsChecked
        txtResizeAbsoluteW.IsEnabled = rbResizeAbsolute.IsChecked
        txtResizeAbsoluteH.IsEnabled = rbResizeAbsolute.IsChecked
        chkDontEnlarge.IsEnabled = rbResizeAbsolute.IsChecked
    End Sub

    Private Sub rbResizePercentage_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbResizePercentage.Unchecked
        EnableDisablePercentageResizeControls()
    End Sub

    Private Sub rbResizeAbsolute_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbResizeAbsolute.Checked
        EnableDisableAbsoluteResizeControls()
    End Sub

    Private Sub rbResizeAbsolute_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbResizeAbsolute.Unchecked
        EnableDisableAbsoluteResizeControls()
    End Sub

    ''' <summary>
    ''' Writes the current control values to OutputSettings.xml, replacing any earlier file, for
    ''' Window_Loaded to read back on the next load. Check boxes are written with ToString as "True"
    ''' or "False", which CBool accepts.
    ''' </summary>
    Private Sub btnSetDefault_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSetDefault.Click

        Try
            Dim settings As New XmlWriterSettings()
            settings.Indent = True
            settings.Encoding = Encoding.UTF8
            Using writer As XmlWriter = XmlWriter.Create(Path.Combine(AppdataFolder, "OutputSettings.xml"), settings)
                writer.WriteStartDocument()

                'begin writing our elements
                writer.WriteStartElement("OutputSettings")


                writer.WriteElementString("SavePath", txtSaveLocation.Text.Trim)
                writer.WriteElementString("OutputFormat", cmbOutputFormat.SelectedValue)
                writer.WriteElementString("JpegQuality", nudJpegQuality.Value)
                writer.WriteElementString("Rename", chkRename.IsChecked.ToString)
                writer.WriteElementString("RenameFormat", txtRenameFormat.Text.Trim)
                writer.WriteElementString("Resize", chkResize.IsChecked.ToString)
                writer.WriteElementString("PreserveAspect", chkPreserveAspectRatio.IsChecked.ToString)
                writer.WriteElementString("OpenOutputDir", chkOpenOutputDir.IsChecked.ToString)
                ' One ResizeMode element is written per checked radio; if none is checked, none is
                ' written and loading keeps the XAML default.
                If rbResizeAbsolute.IsChecked Then
                    writer.WriteElementString("ResizeMode", "Absolute")
                End If
                If rbResizePercentage.IsChecked Then
                    writer.WriteElementString("ResizeMode", "Percentage")
                End If
                If rbLongest.IsChecked Then
                    writer.WriteElementString("ResizeMode", "LongestSize")
                End If
                writer.WriteElementString("PercentageW", txtResizePercentW.Text.Trim)
                writer.WriteElementString("LongestSize", txtLongSize.Text.Trim)
                writer.WriteElementString("PercentageH", txtResizePercentH.Text.Trim)
                writer.WriteElementString("AbsoluteW", txtResizeAbsoluteW.Text.Trim)
                writer.WriteElementString("AbsoluteH", txtResizeAbsoluteH.Text.Trim)
                writer.WriteElementString("DontEnlarge", chkDontEnlarge.IsChecked.ToString)
                writer.WriteElementString("Combine", chkCombine.IsChecked.ToString)
                writer.WriteElementString("DirectoryStructure", chkDirectoryStructure.IsChecked.ToString)
                ' Written as the index, matching the CInt read in Window_Loaded.
                writer.WriteElementString("ExifDataToInclude", cmbExifInclude.SelectedIndex)

                writer.WriteEndElement()
                writer.WriteEndDocument()
                writer.Close()
                MsgBox(phrases("132"), MsgBoxStyle.Information)
            End Using
        Catch ex As Exception
            ' Any failure while creating or writing the file shows phrase 133 instead of the
            ' success message.
            MsgBox(phrases("133"), MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Initialized fires before Loaded, so captions are translated before any saved values are
    ''' applied.
    ''' </summary>
    Private Sub Window_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Initialized
        Me.SetLanguage()
    End Sub

    ''' <summary>
    ''' An emptied quality box is reset to 90, the same value btnOK_Click stores for formats other
    ''' than the second entry.
    ''' </summary>
    Private Sub nudJpegQuality_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles nudJpegQuality.ValueChanged
        If String.IsNullOrEmpty(nudJpegQuality.Text) Then
            nudJpegQuality.Value = 90
        End If

    End Sub

    ''' <summary>
    ''' Combining turns directory structure off and locks it; unchecking only unlocks it and leaves
    ''' it unchecked.
    ''' </summary>
    Private Sub chkCombine_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkCombine.Checked
        chkDirectoryStructure.IsChecked = False
        chkDirectoryStructure.IsEnabled = False
    End Sub

    Private Sub chkCombine_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkCombine.Unchecked
        chkDirectoryStructure.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Longest-side controls are refreshed on both check and uncheck.
    ''' </summary>
    Private Sub rbLongest_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbLongest.Checked
        EnableDisableLongestSizeControls()
    End Sub

    Private Sub rbLongest_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbLongest.Unchecked
        EnableDisableLongestSizeControls()
    End Sub

    ''' <summary>
    ''' The warning shows only when MetadataPresent is True and the entry at index 3 is chosen;
    ''' every other case hides it.
    ''' </summary>
    Private Sub cmbExifInclude_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbExifInclude.SelectionChanged
        If Not Me.IsLoaded Then Exit Sub
        If MetadataPresent And cmbExifInclude.SelectedIndex = 3 Then
            lblCopyrightWarning.Visibility = Windows.Visibility.Visible
        Else : lblCopyrightWarning.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub
End Class
