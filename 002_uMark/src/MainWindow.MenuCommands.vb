Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Documents
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns a value from the registry as a string; callers test the result with
    ''' String.IsNullOrEmpty because a missing value gives Nothing and a failure gives an empty
    ''' string.
    ''' </summary>
    Public Function GetRegValue(ByVal HKey As Microsoft.Win32.RegistryKey, ByVal SubKey As String, ByVal ValueName As String) As String
        Dim Value As String
        Try
            ' CreateSubKey opens the key, or creates it if it is not there, so a first run gets an
            ' empty key rather than an error; the Using block disposes the handle.
            Using Key As Microsoft.Win32.RegistryKey = HKey.CreateSubKey(SubKey)
                ' A value that is not set comes back as Nothing from GetValue and stays Nothing
                ' after CType.
                Value = CType(Key.GetValue(ValueName), String)
            End Using
        Catch ex As Exception
            ' Any registry error, for example denied access, is turned into an empty string so
            ' startup code falls back to its defaults.
            Value = ""
        End Try

        Return Value
    End Function

    ''' <summary>
    ''' Turns the watermark editing controls on or off based on the image count alone, so it must be
    ''' called after every change to lstImages.
    ''' </summary>
    Private Sub EnableDisableWaterMarkControls()
        If lstImages.Items.Count < 1 Then
            btnAddWatermark.IsEnabled = False
            btnDelete.IsEnabled = False
            btnSaveWatermark.IsEnabled = False
            btnMoveUp.IsEnabled = False
            btnMoveDown.IsEnabled = False
            btnStartWatermarking.IsEnabled = False
            mnuWatermark.IsEnabled = False
            lvWatermarks.ContextMenu.IsEnabled = False
            ' With no image the whole preview area is hidden, not just the image, so leftover
            ' watermark labels are not shown over an empty canvas.
            CanvasOuter.Visibility = Windows.Visibility.Hidden
        Else
            btnSaveWatermark.IsEnabled = True
            btnAddWatermark.IsEnabled = True
            btnDelete.IsEnabled = True
            btnMoveUp.IsEnabled = True
            btnMoveDown.IsEnabled = True
            btnStartWatermarking.IsEnabled = True
            mnuWatermark.IsEnabled = True
            lvWatermarks.ContextMenu.IsEnabled = True
            CanvasOuter.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Opens the remove-image popup menu just above the button instead of removing anything at
    ''' once; the menu items choose between one image and all.
    ''' </summary>
    Private Sub btnRemoveImages_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRemoveImages.Click

        mnuRemoveImage.PlacementTarget = btnRemoveImages
        mnuRemoveImage.Placement = PlacementMode.Top
        mnuRemoveImage.IsOpen = True
    End Sub

    ''' <summary>
    ''' Removes the selected image and moves the selection: to the previous item if there is one,
    ''' otherwise to the new first item, or clears the preview once the list is empty.
    ''' </summary>
    Private Sub RemoveSelectedImage()
        If lstImages.SelectedIndex <> -1 Then
            Dim index As Integer = lstImages.SelectedIndex
            lstImages.Items.RemoveAt(index)
            ' Example: removing index 3 selects index 2; removing index 0 falls through to the
            ' branches below.
            If index > 0 Then
                lstImages.SelectedIndex = index - 1
            ElseIf index = lstImages.Items.Count And lstImages.Items.Count = 0 Then
                lstImages.SelectedIndex = -1
                imgPreview.Source = Nothing
                imgPreview.Tag = Nothing
                CanvasPreview.Visibility = Windows.Visibility.Hidden
                DisableViewControls()
            ElseIf index = 0 Then
                lstImages.SelectedIndex = index
            End If
            EnableDisableWaterMarkControls()
        End If

    End Sub

    ''' <summary>
    ''' Builds the four padding XML elements for a watermark position, separated by CRLF; padleft
    ''' and padTop must be whole-number strings wherever CInt is applied to them, or an
    ''' InvalidCastException is thrown.
    ''' </summary>
    Private Function GetPadding(ByVal Position As WatermarkPosition, ByVal padleft As String, ByVal padTop As String) As String
        Dim XMLStr As String
        XMLStr = ""

        ' Top and middle positions on the left or centre keep both values positive; right-side
        ' positions move the left value into PaddingRight with its sign flipped, and bottom
        ' positions move the top value into PaddingBottom.
        Select Case Position
            Case WatermarkPosition.TopLeft, WatermarkPosition.TopCenter, WatermarkPosition.MiddleLeft, WatermarkPosition.MiddleCenter
                XMLStr = "<PaddingTop>" & padTop & "</PaddingTop>" & vbCrLf & _
                                "<PaddingBottom>0</PaddingBottom>" & vbCrLf & _
                                "<PaddingLeft>" & padleft & "</PaddingLeft>" & _
                                vbCrLf & "<PaddingRight>0</PaddingRight>"
            ' Example: padleft "10", padTop "5" at TopRight gives PaddingTop 5, PaddingBottom 0,
            ' PaddingLeft 0, PaddingRight -10.
            Case WatermarkPosition.TopRight, WatermarkPosition.MiddleRight
                XMLStr = "<PaddingTop>" & padTop & "</PaddingTop>" & vbCrLf & _
                                "<PaddingBottom>0</PaddingBottom>" & vbCrLf & _
                                "<PaddingLeft>0</PaddingLeft>" & _
                                vbCrLf & "<PaddingRight>" & -1 * CInt(padleft) & "</PaddingRight>"
            Case WatermarkPosition.BottomLeft, WatermarkPosition.BottomCenter
                XMLStr = "<PaddingTop>0</PaddingTop>" & vbCrLf & _
                               "<PaddingBottom>" & padTop & "</PaddingBottom>" & vbCrLf & _
                               "<PaddingLeft>" & padleft & "</PaddingLeft>" & _
                               vbCrLf & "<PaddingRight>0</PaddingRight>"
            ' BottomRight negates both values, so padleft "10", padTop "5" gives PaddingBottom -5
            ' and PaddingRight -10.
            Case WatermarkPosition.BottomRight
                XMLStr = "<PaddingTop>0</PaddingTop>" & vbCrLf & _
                              "<PaddingBottom>" & -1 * CInt(padTop) & "</PaddingBottom>" & vbCrLf & _
                              "<PaddingLeft>0</PaddingLeft>" & _
                              vbCrLf & "<PaddingRight>" & -1 * CInt(padleft) & "</PaddingRight>"
        End Select
        Return XMLStr
    End Function

    ''' <summary>
    ''' Like GetPadding but with different signs and scales per position: top and middle positions
    ''' negate the values, and centre or middle rows double them.
    ''' </summary>
    Private Function GetWaterMarkPadding(ByVal Position As WatermarkPosition, ByVal padleft As String, ByVal PadTop As String) As String
        Dim XMLStr As String
        XMLStr = ""

        Select Case Position
            Case WatermarkPosition.TopLeft
                XMLStr = "<PaddingTop>" & -1 * CInt(PadTop) & "</PaddingTop>" & vbCrLf & _
                                 "<PaddingBottom>0</PaddingBottom>" & vbCrLf & _
                                 "<PaddingLeft>" & -1 * CInt(padleft) & "</PaddingLeft>" & _
                                 vbCrLf & "<PaddingRight>0</PaddingRight>"
            ' Centre columns double the left value: padleft "10" gives PaddingLeft -20 while
            ' PaddingTop is just the negated top value.
            Case WatermarkPosition.TopCenter
                XMLStr = "<PaddingTop>" & -1 * CInt(PadTop) & "</PaddingTop>" & vbCrLf & _
                               "<PaddingBottom>0</PaddingBottom>" & vbCrLf & _
                               "<PaddingLeft>" & -2 * CInt(padleft) & "</PaddingLeft>" & _
                               vbCrLf & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.TopRight
                XMLStr = "<PaddingTop>" & -1 * CInt(PadTop) & "</PaddingTop>" & vbCrLf & _
                               "<PaddingBottom>0</PaddingBottom>" & vbCrLf & _
                               "<PaddingLeft>0</PaddingLeft>" & _
                               vbCrLf & "<PaddingRight>" & -1 * CInt(padleft) & "</PaddingRight>"
            Case WatermarkPosition.MiddleLeft
                XMLStr = "<PaddingTop>" & -2 * CInt(PadTop) & "</PaddingTop>" & vbCrLf & _
                              "<PaddingBottom>0</PaddingBottom>" & vbCrLf & _
                              "<PaddingLeft>" & -1 * CInt(padleft) & "</PaddingLeft>" & _
                              vbCrLf & "<PaddingRight>0</PaddingRight>"
            ' Both values are doubled and negated here, so padleft "10", padTop "5" gives
            ' PaddingTop -10 and PaddingLeft -20.
            Case WatermarkPosition.MiddleCenter
                XMLStr = "<PaddingTop>" & -2 * CInt(PadTop) & "</PaddingTop>" & vbCrLf & _
                             "<PaddingBottom>0</PaddingBottom>" & vbCrLf & _
                             "<PaddingLeft>" & -2 * CInt(padleft) & "</PaddingLeft>" & _
                             vbCrLf & "<PaddingRight>0</PaddingRight>"
            ' PaddingRight takes padleft as it is, with no sign change and no numeric check,
            ' unlike the other right-side case, TopRight.
            Case WatermarkPosition.MiddleRight
                XMLStr = "<PaddingTop>" & -2 * CInt(PadTop) & "</PaddingTop>" & vbCrLf & _
                             "<PaddingBottom>0</PaddingBottom>" & vbCrLf & _
                             "<PaddingLeft>0</PaddingLeft>" & _
                             vbCrLf & "<PaddingRight>" & padleft & "</PaddingRight>"
            ' The bottom cases copy PadTop unchanged into PaddingBottom; only the horizontal value
            ' is negated, and only in BottomLeft and BottomCenter.
            Case WatermarkPosition.BottomLeft
                XMLStr = "<PaddingTop>0</PaddingTop>" & vbCrLf & _
                              "<PaddingBottom>" & PadTop & "</PaddingBottom>" & vbCrLf & _
                              "<PaddingLeft>" & -1 * CInt(padleft) & "</PaddingLeft>" & _
                              vbCrLf & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.BottomCenter
                XMLStr = "<PaddingTop>0</PaddingTop>" & vbCrLf & _
                              "<PaddingBottom>" & PadTop & "</PaddingBottom>" & vbCrLf & _
                              "<PaddingLeft>" & -1 * CInt(padleft) & "</PaddingLeft>" & _
                              vbCrLf & "<PaddingRight>0</PaddingRight>"
            Case WatermarkPosition.BottomRight
                XMLStr = "<PaddingTop>0</PaddingTop>" & vbCrLf & _
                             "<PaddingBottom>" & PadTop & "</PaddingBottom>" & vbCrLf & _
                             "<PaddingLeft>0</PaddingLeft>" & _
                             vbCrLf & "<PaddingRight>" & padleft & "</PaddingRight>"
        End Select
        Return XMLStr
    End Function

    ''' <summary>
    ''' Renders the composed preview to a bitmap at the preview canvas size, shows it in a modal
    ''' full-screen window, then puts the zoom mode back.
    ''' </summary>
    Private Sub btnFullScreen_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnFullScreen.Click, mniFullScreen.Click

        Dim FS As New FullScreen

        Try
            ' Lets pending layout and rendering finish so CanvasOuter is drawn in its current
            ' state before it is captured.
            DoEvents()
            ' The capture uses the preview canvas's actual size, so what is shown full screen is
            ' the on-screen preview and not the full-resolution image.
            FS.FullScreenImage.Source = getImageFromControl(CanvasOuter, ".bmp", 90, "", CanvasPreview.ActualWidth, CanvasPreview.ActualHeight)
            FS.ShowDialog()
            ' Restores the view based on FitScreenMode, since the capture and dialog can leave the
            ' preview sized differently.
            If FitScreenMode = False Then
                FullSize()
            Else
                FitScreen()
            End If
        Catch ex As Exception
            ' On failure the full-screen window is closed if it is still open, a message is shown,
            ' and the view is restored the same way as on success.
            If FS.IsActive Then
                FS.Close()
            End If
            MsgBox(Phrases("18"))

            If FitScreenMode = False Then
                FullSize()
            Else
                FitScreen()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Sizes Viewbox1 to the image, shrinking it to fit the primary screen while keeping the aspect
    ''' ratio whenever either side is too large.
    ''' </summary>
    Private Sub SetHeightAndWidth()

        ' Example: a 4000x2000 image on a 1920x1080 screen is too wide; its ratio 2.0 is above
        ' 1.78, so width becomes 1920 and height 1920*2000/4000 = 960.
        If imgPreview.Source.Width > System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width Or imgPreview.Source.Height > System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height Then
            ' Comparing aspect ratios picks the side that limits the fit; a taller image than the
            ' screen is fitted by height instead.
            If imgPreview.Source.Width / imgPreview.Source.Height > System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width / System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height Then
                Viewbox1.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
                Viewbox1.Height = Viewbox1.Width * imgPreview.Source.Height / imgPreview.Source.Width
            Else
                Viewbox1.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
                Viewbox1.Width = Viewbox1.Height * imgPreview.Source.Width / imgPreview.Source.Height
            End If
            ' Fill is safe here because the box already has the image's proportions, so nothing is
            ' distorted.
            Viewbox1.Stretch = System.Windows.Media.Stretch.Fill
        Else
            ' An image that fits the screen keeps its pixel size with no stretching.
            Viewbox1.Width = imgPreview.Source.Width
            Viewbox1.Height = imgPreview.Source.Height

            Viewbox1.Stretch = System.Windows.Media.Stretch.None
        End If

    End Sub

    ''' <summary>
    ''' Deletes a placed text or QR watermark whose text is empty or only whitespace; watermarks
    ''' with no LabelName are not on the canvas and are left alone.
    ''' </summary>
    Private Sub RemoveEmptyWaterMarks(ByVal wmrk As Watermark)
        If wmrk.LabelName IsNot Nothing Then
            If wmrk.Type = WatermarkType.Text Or wmrk.Type = WatermarkType.QRCode Then
                If String.IsNullOrEmpty(wmrk.Text.Trim) Then
                    RemoveWaterMark(wmrk)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checked and Unchecked fire whenever IsChecked changes, including when code sets it, so
    ''' setting the item at startup also runs these registry actions.
    ''' </summary>
    Private Sub mniExplorerContext_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniExplorerContext.Checked

        Main.AddToExplorer()

    End Sub

    Private Sub mniExplorerContext_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniExplorerContext.Unchecked

        Main.RemoveFromExplorer()

    End Sub

    ''' <summary>
    ''' Entry point for adding a batch of image paths: brings the window back if minimized, adds
    ''' each path, selects the first image if none is selected, then fits the preview.
    ''' </summary>
    Public Sub AddImages(ByVal Images() As String)
        Try
            ' Reset before the batch so the image-count message can be shown once for this batch.
            ImageAmountMsg = False
            If Me.WindowState = Windows.WindowState.Minimized Then
                Me.WindowState = Windows.WindowState.Normal
            End If
            Show()

            ' Paths are added in array order; AddImageToList decides per path what goes into the
            ' list.
            For index = 0 To Images.Length - 1
                AddImageToList(Images(index))
            Next
            ' An existing selection is kept, so adding to a list that already has one does not
            ' jump the preview.
            If lstImages.HasItems And lstImages.SelectedIndex = -1 Then
                lstImages.SelectedIndex = 0
            End If
            FitScreen()
        Catch ex As Exception
            ' Errors are logged and not shown, so a bad path or a Nothing array ends the batch
            ' quietly.
            LogError(ex)
        End Try
    End Sub

    Private Sub mnuImportSettings_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuImportSettings.Click
        Main.ImportOldSettings()
    End Sub

    Private Sub mniAbout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniAbout.Click
        Dim About As New About
        About.ShowDialog()
    End Sub

    ''' <summary>
    ''' The activation dialog is modal, so Mode is read only after it closes and the status label
    ''' updates if it switched to Pro.
    ''' </summary>
    Private Sub mniRegister_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniRegister.Click

        Dim Activation As New Key
        Activation.ShowDialog()

        If Mode = "Pro" Then
            Me.lblVersionStatus.Content = Phrases("206")
        End If

    End Sub

    ''' <summary>
    ''' Opens the contact page in the default browser through the shell.
    ''' </summary>
    Private Sub mniContactUs_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniContactUs.Click
        System.Diagnostics.Process.Start("http://www.landaren.example/Contact.aspx?s=uMark")
    End Sub

    Private Sub mnuTips_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuTips.Click
        Dim Tips As New Tips
        Tips.ShowDialog()
    End Sub

    ''' <summary>
    ''' Opens the tutorial page in the default browser through the shell.
    ''' </summary>
    Private Sub mniVideoTutorials_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniVideoTutorials.Click
        System.Diagnostics.Process.Start("http://www.landaren.example/Products/umark/Videos.aspx")
    End Sub

    ''' <summary>
    ''' Locks the window during a long operation; besides the editing controls it also disables
    ''' pause, cancel and the progress bar.
    ''' </summary>
    Private Sub DisableControls()
        btnAddFolder.IsEnabled = False
        btnChkImages.IsEnabled = False
        btnAddWatermark.IsEnabled = False
        btnDelete.IsEnabled = False
        btnAddImages.IsEnabled = False
        btnRemoveImages.IsEnabled = False
        btnFullSize.IsEnabled = False
        btnFitScreen.IsEnabled = False
        btnZoomIn.IsEnabled = False
        btnZoomOut.IsEnabled = False
        btnFullScreen.IsEnabled = False
        btnMoveUp.IsEnabled = False
        btnMoveDown.IsEnabled = False

        btnDelete.IsEnabled = False
        btnStartWatermarking.IsEnabled = False

        btnSaveWatermark.IsEnabled = False
        mnuWatermark.IsEnabled = False
        mnuFile.IsEnabled = False
        lvWatermarks.IsEnabled = False
        lstImages.ContextMenu.IsEnabled = False
        lvWatermarks.ContextMenu.IsEnabled = False
        btnPause.IsEnabled = False
        btnCancel.IsEnabled = False
        progressSave.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Reverses most of DisableControls but leaves pause, cancel and the progress bar as they are,
    ''' and resets the cursor to the arrow.
    ''' </summary>
    Private Sub EnableControls()

        btnAddFolder.IsEnabled = True
        btnChkImages.IsEnabled = True
        btnAddWatermark.IsEnabled = True
        btnDelete.IsEnabled = True
        btnAddImages.IsEnabled = True
        btnRemoveImages.IsEnabled = True
        btnFullSize.IsEnabled = True
        btnFitScreen.IsEnabled = True
        btnZoomIn.IsEnabled = True
        btnZoomOut.IsEnabled = True
        btnFullScreen.IsEnabled = True
        btnMoveUp.IsEnabled = True
        btnMoveDown.IsEnabled = True

        btnDelete.IsEnabled = True
        btnStartWatermarking.IsEnabled = True

        btnSaveWatermark.IsEnabled = True
        Me.Cursor = Cursors.Arrow
        mnuWatermark.IsEnabled = True
        mnuFile.IsEnabled = True
        lvWatermarks.IsEnabled = True
        lstImages.ContextMenu.IsEnabled = True
        lvWatermarks.ContextMenu.IsEnabled = True
    End Sub

    Private Sub mniRemoveAllWatermarks_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniRemoveAllWatermarks.Click
        RemoveAllWatermarks()
    End Sub

    Private Sub mniRemoveSelectedWaterMark_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniRemoveSelectedWaterMark.Click
        RemoveSelectedWatermark()
    End Sub

    Private Sub mniRemoveSelectedImage_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniRemoveSelectedImage.Click
        RemoveSelectedImage()
    End Sub

    Private Sub mniRemoveAllImages_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniRemoveAllImages.Click
        RemoveAllImages()
    End Sub

    ''' <summary>
    ''' Clears both the visible list and InputImageList together so the two stay in step, then hides
    ''' the preview and turns off the controls that need an image.
    ''' </summary>
    Private Sub RemoveAllImages()
        lstImages.Items.Clear()
        InputImageList.Clear()
        imgPreview.Source = Nothing
        imgPreview.Tag = Nothing
        CanvasPreview.Visibility = Windows.Visibility.Hidden
        EnableDisableWaterMarkControls()
        DisableViewControls()
    End Sub

    ''' <summary>
    ''' Turns off only the zoom and full-screen buttons, which have nothing to act on without a
    ''' preview image.
    ''' </summary>
    Private Sub DisableViewControls()
        btnFitScreen.IsEnabled = False
        btnFullSize.IsEnabled = False
        btnZoomIn.IsEnabled = False
        btnZoomOut.IsEnabled = False
        btnFullScreen.IsEnabled = False
    End Sub

    Private Sub mniRemoveSelectedWaterMarks_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        RemoveSelectedWatermark()
    End Sub

    ''' <summary>
    ''' The help file path is built from the application folder and the current Lang value, so each
    ''' language folder must have its own help file.
    ''' </summary>
    Private Sub mniHelpContents_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniHelpContents.Click
        System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory & "Languages\" & Lang & "\uMark.chm")
    End Sub

    ''' <summary>
    ''' Asks the update service for the latest version number and offers the download page only when
    ''' it is newer than the version built into this code.
    ''' </summary>
    Private Sub mnuCheckLatestVersion_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCheckLatestVersion.Click
        Dim Updates As New Landaren.CheckUpdates
        Try
            Dim Version As String = Updates.GetLatestVersion("uMark Professional")
            ' Both sides go through GetVersionValue so they compare as numbers, not strings.
            If GetVersionValue(Version) > GetVersionValue("6.5") Then
                If MsgBox(Phrases("1"), MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    System.Diagnostics.Process.Start("http://www.landaren.example/Downloads.aspx")
                End If
            Else
                MsgBox(Phrases("28"), MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            ' Any failure, whether in the lookup or in reading the version text, ends in the same
            ' warning.
            MsgBox(Phrases("11"), MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Turns "major.minor" into major*100+minor; for example "6.5" gives 605 and "6.12" gives 612,
    ''' and parts after the second dot are ignored.
    ''' </summary>
    Private Function GetVersionValue(ByVal Str As String) As Integer
        Dim Arr = Str.Split(New Char() {"."c})
        If Arr.Length = 1 Then
            'Should not be case
            Return CInt(Arr(0)) * 100
        Else
            ' Non-numeric parts make CInt throw, which the caller turns into its warning.
            Return CInt(Arr(0)) * 100 + CInt(Arr(1))
        End If
    End Function

    ''' <summary>
    ''' Opens the social page in the default browser through the shell; the link images below do the
    ''' same on a mouse press.
    ''' </summary>
    Private Sub MenuItemFB_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuItemFB.Click
        System.Diagnostics.Process.Start("http://www.facebook.com/umarkwatermark")
    End Sub

    Private Sub imgFacebook_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgFacebook.MouseDown
        System.Diagnostics.Process.Start("http://www.facebook.com/umarkwatermark")
    End Sub

    Private Sub imgBlog_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgBlog.MouseDown
        System.Diagnostics.Process.Start("http://www.landaren.example/Products/uMark/Blog/")
    End Sub

    Private Sub imgTwitter_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgTwitter.MouseDown
        System.Diagnostics.Process.Start("https://twitter.com/uMarkWatermark")
    End Sub

    Private Sub MenuItemWT_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuItemWT.Click
        System.Diagnostics.Process.Start("http://www.landaren.example/Products/uMark/Blog/")
    End Sub
    ''' <summary>
    ''' The list item's Tag holds an error message for images that could not be loaded;
    ''' double-clicking shows it, and items with no message do nothing.
    ''' </summary>
    Private Sub ListBoxItem1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim ImageError As String = CType(CType(sender, ListBoxItem).Tag, String)
        If Not String.IsNullOrEmpty(ImageError) Then
            MsgBox(ImageError, MsgBoxStyle.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Restores the window size and position from the registry before the window is shown, then
    ''' applies the language and the auto-rotate default.
    ''' </summary>
    Private Sub MainWindow_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Initialized

        ' With no stored state the window opens maximized and centred.
        Dim WindowState As String = GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "WinState")

        If String.IsNullOrEmpty(WindowState) Then
            Me.WindowState = Windows.WindowState.Maximized
            Me.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        Else
            ' The stored text is the integer value of the WindowState enum.
            Me.WindowState = CInt(WindowState)
            Dim Width As String = GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "WinWidth")
            ' Size and position are restored only when a width was saved; height, top and left are
            ' expected to have been saved with it.
            If Not String.IsNullOrEmpty(Width) Then
                Me.Width = CType(Width, Double)
                Me.Height = CDbl(GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "WinHeight"))
                Me.Top = CDbl(GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "WinTop"))
                Me.Left = CDbl(GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "WinLeft"))
            End If
        End If

        ' Language is applied after sizing and before the menu check state is set.
        SetLanguage()

        'Checking Auto Rotate option
        Dim AutoRotate As String = GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "AutoRotate")
        ' A missing value counts as on, and is written back as "1" so later reads find an explicit
        ' setting.
        If String.IsNullOrEmpty(AutoRotate) Or AutoRotate = "1" Then
            mniAutoRotateImages.IsChecked = True
            Main.SetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "AutoRotate", "1")
        Else
            mniAutoRotateImages.IsChecked = False
        End If

    End Sub

    ''' <summary>
    ''' The language dialog is blocked only in "Free" mode; any other Mode value allows it.
    ''' </summary>
    Private Sub mniLanguage_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniLanguage.Click
        If Mode <> "Free" Then
            Dim Language As New SetLanguage
            Language.ShowDialog()
        Else
            ProFeatureLimitation("Language Selection is available only for Pro mode of uMark")
        End If

    End Sub

    ''' <summary>
    ''' Opens the settings dialog for the watermark label that was double-clicked, chosen by
    ''' watermark type: shape, QR code, or the general dialog for text and image.
    ''' </summary>
    Private Sub Handle_DoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim sndr As Label = sender
        ' imgPreview.Tag must hold the preview image path; a Nothing Tag throws here before any
        ' dialog opens.
        PreviewImage = imgPreview.Tag.ToString()
        ' Set before the dialogs open so other handlers can tell a double-click edit is in
        ' progress.
        DoubleClickinProgress = True

        Dim wmark As Watermark = CType(sndr.Tag, Watermark)

        ' The dialogs are shared single instances, so the watermark and owner must be set again on
        ' each call before ShowDialog.
        If wmark.Type = WatermarkType.Shape Then
            ShapeSettings.Instance.WShape = wmark
            ShapeSettings.Instance.Owner = Me
            ShapeSettings.Instance.ShowDialog()
        ElseIf wmark.Type = WatermarkType.QRCode Then
            QRWindowSettings.Instance.WQRMark = wmark
            QRWindowSettings.Instance.LoadEXIFTags()
            QRWindowSettings.Instance.Owner = Me
            QRWindowSettings.Instance.ShowDialog()
        Else

            ' The general dialog gets the preview canvas size so it can position the watermark
            ' relative to what is on screen.
            WatermarkSettingsWindow.Instance.PreviewImageWidth = CanvasPreview.ActualWidth
            WatermarkSettingsWindow.Instance.PreviewImageHeight = CanvasPreview.ActualHeight
            WatermarkSettingsWindow.Instance.WMark = wmark

            ' Only text watermarks load EXIF tags, which need PreviewImage to point at the current
            ' image.
            If wmark.Type = WatermarkType.Text Then
                PreviewImage = imgPreview.Tag.ToString()
                WatermarkSettingsWindow.Instance.LoadEXIFTags()
            End If
            WatermarkSettingsWindow.Instance.Owner = Me
            WatermarkSettingsWindow.Instance.ShowDialog()
        End If

        ' Marks the event handled so the double-click does not also reach the canvas behind the
        ' label.
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Starts dragging a watermark label; the mouse-move and release handlers use the state set
    ''' here.
    ''' </summary>
    Private Sub Handle_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim sndr As Label = CType(sender, Label)
        Dim wmark As Watermark = CType(sndr.Tag, Watermark)

        ' Tiled watermarks cover the image and have no single position, so they cannot be dragged.
        If wmark.HorizontalTiling = True Or wmark.VerticalTiling = True Then
            Exit Sub
        End If

        ' The press point is stored relative to the label so the drag can keep the same grab
        ' offset.
        OriginalLabelMousePos = e.GetPosition(sndr)
        DragLabel = sndr
        DragInProgress = True
        DragMoved = False
        ' Capturing the mouse sends move and release events to the label even when the pointer
        ' leaves it.
        Mouse.Capture(sndr)

    End Sub

    ''' <summary>
    ''' Edits the photo effect in a shared modal dialog, then applies whatever effect the dialog
    ''' holds when it closes.
    ''' </summary>
    Private Sub mniAddBorder_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniAddBorder2.Click, mniAddBorder.Click

        EffectsSettings.Instance.PhotoEffect = PhotoEffect
        EffectsSettings.Instance.Owner = Me
        EffectsSettings.Instance.ShowDialog()
        AddEffects(EffectsSettings.Instance.PhotoEffect, True)

    End Sub

    Private Sub mniAddCopyRight_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mniAddCopyRight2.Click, mniAddCopyRight.Click

        If CheckToAddWatermark() Then
            OpenCopyrightMetadata()
        Else
            ProFeatureLimitation(Phrases("196"))
        End If
    End Sub

    Private Sub OpenCopyrightMetadata()

        Dim CR As New CopyrightMetadata
        CR.Top = 30
        ' Loading first means the dialog starts from saved values, and the Nothing test below sees
        ' whether a row already existed.
        LoadCopyrightData()
        CR.CopyRightData = CopyrightData
        CR.ShowDialog()
        If CR.CopyRightData IsNot Nothing And CopyrightData Is Nothing Then
            AddCopyrightData(CR.CopyRightData)
        End If
        ' The dialog's result becomes current even when it is Nothing, but only data that is not
        ' Nothing is saved.
        CopyrightData = CR.CopyRightData
        If CopyrightData IsNot Nothing Then SaveCopyrightData()

        CR.CopyRightData = Nothing
        CR = Nothing

    End Sub

    Private Sub AddCopyrightData(ByVal CopyrightData As CopyRight)

        Dim index As Integer = 0

        ' The entry goes at the top of the list, or at position 1 below the filter row.
        If FilterListItem IsNot Nothing Then
            index += 1
        End If

        Dim itm As New System.Windows.Controls.ListViewItem

        AddHandler itm.MouseDoubleClick, AddressOf Copyright_DoubleClick
        AddHandler itm.KeyDown, AddressOf Copyright_KeyDown

        Dim SP As New StackPanel
        Dim Img As New System.Windows.Controls.Image
        Dim lbl As New Label
        lbl.VerticalContentAlignment = VerticalAlignment.Center

        SP.Orientation = Orientation.Horizontal
        ' The icon is loaded from a resource packed into the application.
        Dim u As New Uri("/uMark;component/Images/copyright.png", UriKind.Relative)
        lbl.Content = "Copyright"
        Img.Source = New System.Windows.Media.Imaging.BitmapImage(u)
        Img.Width = 16
        Img.Height = 16

        lbl.Padding = New Thickness(0)
        lbl.Margin = New Thickness(4, 0, 0, 0)
        Dim chk As New CheckBox
        chk.Margin = New Thickness(2)
        ' The checkbox state is set before the Checked and Unchecked handlers are attached, so
        ' setting it here does not run them.
        If CopyrightData.Enabled = True Then
            chk.IsChecked = True
        Else
            chk.IsChecked = False
        End If
        AddHandler chk.Checked, AddressOf Copyright_Checked
        AddHandler chk.Unchecked, AddressOf Copyright_UnChecked
        SP.Children.Add(chk)
        chk = Nothing
        SP.Children.Add(Img)
        Img = Nothing
        SP.Children.Add(lbl)
        lbl = Nothing
        itm.Content = SP
        SP = Nothing
        ' The row is inserted at a fixed position instead of appended, so it stays above the
        ' watermark rows.
        lvWatermarks.Items.Insert(index, itm)
        itm = Nothing

    End Sub

    ''' <summary>
    ''' Walks the watermark labels on the preview canvas and branches on their type.
    ''' </summary>
    Private Sub RemoveAdorners()

        ' Starts at 1, leaving the first canvas child untouched; every later child must be a Label
        ' or the cast throws.
        For index As Integer = 1 To CanvasPreview.Children.Count - 1
            Dim Lbl As Label = CType(CanvasPreview.Children(index), Label)
            Dim wmrk As Watermark = CType(Lbl.Tag, Watermark)
            If wmrk IsNot Nothing Then
                Select Case wmrk.Type
                    Case WatermarkType.Text, WatermarkType.QRCode, WatermarkType.Image
                End Select
            End If
        Next
    End Sub


End Class
