' Handles the main window's events for the image list, for settings import and export and for
' keyboard shortcuts, and runs the background worker that saves watermarked images. The image-list
' handlers assume that each list item's content is a StackPanel whose first child is the item's
' CheckBox. The worker calls ProcessWaterMarks in DoWork and reports a count of processed records.
' ProgressUpdate turns that count into a bar value and a percentage of RecordCount, and
' RunWorkerCompleted reports the outcome and resets the shared state. Pause, resume and cancel
' work through resetevent, ResetWorker and _Process_Started, and PlayPauseMode ("P" or "R") picks
' which of the two the pause button does.
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml.Serialization

Imports FilterEffects.Catalog.Blurs
Imports FilterEffects.Catalog.Edge
Imports FilterEffects.Catalog.Noise


Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Form_Events"

    ''' <summary>
    ''' Shows the shared FilterWindow instance as a modal dialog owned by this window;
    ''' Filter_KeyDown does the same when Return is pressed.
    ''' </summary>
    Private Sub Filter_DoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        FilterWindow.Instance.Owner = Me
        FilterWindow.Instance.ShowDialog()
    End Sub

    Private Sub Copyright_DoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

        OpenCopyrightMetadata()
    End Sub

    Private Sub mnuImportWatermarkSettings_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuImportWatermarkSettings.Click
        'import user settings 
        Dim objImportSettings As New ImportSettings
        ' The same dialog is used for import here with ImportType 1 and for export with ImportType
        ' 2.
        objImportSettings.ImportType = 1
        If objImportSettings.ShowDialog() = True Then
            ' Only the top-level .ucs files in the chosen folder are copied; GetFiles throws if
            ' that folder does not exist.
            Dim lstFiles As String() = Directory.GetFiles(objImportSettings.txtDirectory.Text, "*.ucs")
            For Each sFile As String In lstFiles
                ' The settings folder is created inside the loop, so it is only created when at
                ' least one file matched.
                If Not Directory.Exists(SettingsDir) Then : Directory.CreateDirectory(SettingsDir) : End If
                Dim SettingsCopyFile As String = Path.Combine(SettingsDir, Path.GetFileName(sFile))
                ' On a name clash a counter is added to the base name, so if "a.ucs" exists the
                ' copy becomes "a1.ucs", then "a2.ucs", until a free name is found; no existing
                ' file is overwritten.
                Dim nRepeat As Integer = 1
                While File.Exists(SettingsCopyFile)
                    SettingsCopyFile = Path.Combine(SettingsDir, Path.GetFileNameWithoutExtension(sFile) & nRepeat & ".ucs")
                    nRepeat += 1
                End While
                File.Copy(sFile, SettingsCopyFile)
            Next
            ' The message appears even when no files matched.
            MsgBox(Phrases("319"))
        End If
    End Sub

    Private Sub mnuExportSettings_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuExportSettings.Click
        'export user settings 
        Dim objImportSettings As New ImportSettings
        objImportSettings.ImportType = 2
        If objImportSettings.ShowDialog() = True Then
            'copy from base folder to destination directory
            Dim DestCopyDir As String = objImportSettings.txtDirectory.Text
            If Not Directory.Exists(DestCopyDir) Then : Directory.CreateDirectory(DestCopyDir) : End If
            Dim lstFiles As String() = Directory.GetFiles(SettingsDir, "*.ucs")
            For Each sFile As String In lstFiles
                Dim SettingsCopyFile As String = Path.Combine(DestCopyDir, Path.GetFileName(sFile))
                ' Export uses the same counter scheme to avoid overwriting files that are already
                ' in the destination folder.
                If File.Exists(SettingsCopyFile) Then
                    Dim nRepeat As Integer = 1
                    While File.Exists(SettingsCopyFile)
                        SettingsCopyFile = Path.Combine(DestCopyDir, Path.GetFileNameWithoutExtension(sFile) & nRepeat & ".ucs")
                        nRepeat += 1
                    End While
                End If
                File.Copy(sFile, SettingsCopyFile)
            Next
            MsgBox(Phrases("318"))
        End If
    End Sub

    Private Sub btnImageSelection_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnChkImages.Click

        ' Opens the selection menu just above the button.
        mnuChkImages.PlacementTarget = btnChkImages
        mnuChkImages.Placement = System.Windows.Controls.Primitives.PlacementMode.Top
        mnuChkImages.IsOpen = True
    End Sub

    Private Sub mniSelectAllImages_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mniSelectAllImages.Click

        For i = 0 To lstImages.Items.Count - 1
            ' Casts the first child of each item's StackPanel to a CheckBox; any other item layout
            ' throws an InvalidCastException.
            CType(CType(lstImages.Items(i).content, Windows.Controls.StackPanel).Children(0), Windows.Controls.CheckBox).IsChecked = True
        Next

    End Sub

    Private Sub mniDeSelectAllImages_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mniDeSelectAllImages.Click

        For i = 0 To lstImages.Items.Count - 1
            CType(CType(lstImages.Items(i).content, Windows.Controls.StackPanel).Children(0), Windows.Controls.CheckBox).IsChecked = False
        Next
    End Sub

    Private Sub mniToggleCheck_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mniToggleCheck.Click
        Dim CurChk As Windows.Controls.CheckBox
        For i = 0 To lstImages.Items.Count - 1
            CurChk = CType(CType(lstImages.Items(i).content, Windows.Controls.StackPanel).Children(0), Windows.Controls.CheckBox)
            ' IsChecked is a nullable Boolean, so an indeterminate (Nothing) state takes the Else
            ' branch and becomes checked.
            If CurChk.IsChecked Then : CurChk.IsChecked = False : Else : CurChk.IsChecked = True : End If
        Next
    End Sub

    Private Sub chkImage_Checked(sender As Object, e As System.Windows.RoutedEventArgs)

        ' Both checking and unchecking an image recompute the current image and redraw the
        ' watermark overlays.
        SetCurrentImage()
        RefreshWatermarks()
    End Sub

    Private Sub chkImage_UnChecked(sender As Object, e As System.Windows.RoutedEventArgs)

        SetCurrentImage()
        RefreshWatermarks()
    End Sub

    Private Sub Filter_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)

        If e.Key = System.Windows.Input.Key.Return Then
            FilterWindow.Instance.Owner = Me
            FilterWindow.Instance.ShowDialog()
            Return
        End If
    End Sub

    Private Sub Copyright_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)

        If e.Key = System.Windows.Input.Key.Return Then
            OpenCopyrightMetadata()
            Return
        End If
    End Sub

#End Region

#Region "Form_Events Not To Regions"

    Private Sub Window_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        ' The modifiers are compared for equality, so only Ctrl alone triggers a save;
        ' Ctrl+Shift+S does not.
        If e.Key = System.Windows.Input.Key.S And System.Windows.Input.Keyboard.Modifiers = System.Windows.Input.ModifierKeys.Control Then
            ' btnStartWatermarking_Click gets Nothing for both arguments and must not rely on sender or e.
            btnStartWatermarking_Click(Nothing, Nothing)
            Return
        End If
    End Sub

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Total records in the current run; ProgressUpdate uses it as the bar maximum and as the
    ''' divisor for the percentage.
    ''' </summary>
    Public Property RecordCount As Integer

#End Region

#Region "Threading Operations"

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        _Process_Started = False
        If Not BGWorker_SaveImages Is Nothing Then
            If BGWorker_SaveImages.WorkerSupportsCancellation Then
                BGWorker_SaveImages.CancelAsync()
                ' ResumeWorker also sets resetevent and ResetWorker while the worker is busy,
                ' which releases the pause signal during a cancel.
                ResumeWorker()
            End If
        End If
    End Sub

    Sub BGSaveImages_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BGWorker_SaveImages.ProgressChanged
        ' When a cancel is pending, -1 is passed so that ProgressUpdate resets the UI instead of
        ' showing a figure.
        If BGWorker_SaveImages.CancellationPending Then
            BGWorker_SaveImages.CancelAsync()
            ProgressUpdate(-1)

            Return
        End If

        'Update the percentage complete
        ProgressUpdate(e.ProgressPercentage.ToString())
    End Sub

    ''' <summary>
    ''' The value is a processed-record count passed as a String and compared and divided through
    ''' VB's implicit conversion: with 25 of RecordCount 200, the bar shows 25 and the text shows
    ''' "12.5%". A negative value clears the progress text and bar, re-enables controls and clears
    ''' WaterMarkInProgress.
    ''' </summary>
    Public Sub ProgressUpdate(ByVal PercentageComplete As String)
        If PercentageComplete < 0 Then
            txtProgressDescr.Text = ""
            progressSave.Value = 0
            ' Goes through the Dispatcher with the EnableDisableControls delegate pointing at
            ' EnableControls.
            Me.Dispatcher.Invoke(New EnableDisableControls(AddressOf EnableControls))
            WaterMarkInProgress = False
            GC.Collect()

        Else
            progressSave.Maximum = Me.RecordCount
            progressSave.Value = PercentageComplete
            txtProgress.Text = Math.Round(PercentageComplete / RecordCount * 100, 2) & "%"
        End If
    End Sub

    Private Sub BGSaveImages_DoWork(sender As Object, e As DoWorkEventArgs) Handles BGWorker_SaveImages.DoWork
        ' The run is marked as started even if it is cancelled before any processing.
        _Process_Started = True
        If BGWorker_SaveImages.CancellationPending Then
            e.Cancel = True
        Else
            ProcessWaterMarks()
        End If

        ' Checked again after ProcessWaterMarks returns, so a cancel requested during processing
        ' reaches the completed handler as Cancelled and clears the progress instead of showing
        ' the success message.
        If BGWorker_SaveImages.CancellationPending Then : e.Cancel = True : End If
    End Sub

    Private Sub MniRemoveCheckedImage_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Uses an index-based While because RemoveAt shifts later items down; the index only
        ' advances when an item is kept.
        Dim nCurIndex As Integer = 0
        While nCurIndex < lstImages.Items.Count
            If CType(CType(lstImages.Items(nCurIndex).content, Windows.Controls.StackPanel).Children(0), Windows.Controls.CheckBox).IsChecked Then
                lstImages.Items.RemoveAt(nCurIndex)
            Else
                nCurIndex += 1
            End If
        End While

        ' An empty list clears the preview and disables the view controls; otherwise the first
        ' item is selected so that a preview stays shown.
        If lstImages.Items.Count = 0 Then
            lstImages.SelectedIndex = -1
            imgPreview.Source = Nothing
            imgPreview.Tag = Nothing
            CanvasPreview.Visibility = Windows.Visibility.Hidden
            DisableViewControls()
        Else
            lstImages.SelectedIndex = 0
        End If
        EnableDisableWaterMarkControls()
    End Sub

    Private Sub MniRemoveUncheckedImage_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim nCurIndex As Integer = 0
        While nCurIndex < lstImages.Items.Count
            If CType(CType(lstImages.Items(nCurIndex).content, Windows.Controls.StackPanel).Children(0), Windows.Controls.CheckBox).IsChecked Then
                nCurIndex += 1
            Else
                lstImages.Items.RemoveAt(nCurIndex)
            End If
        End While

        If lstImages.Items.Count = 0 Then
            lstImages.SelectedIndex = -1
            imgPreview.Source = Nothing
            imgPreview.Tag = Nothing
            CanvasPreview.Visibility = Windows.Visibility.Hidden
            DisableViewControls()
        Else
            lstImages.SelectedIndex = 0
        End If
        EnableDisableWaterMarkControls()
    End Sub

    Private Sub MniRemoveProcessedImages_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        Dim nCurIndex As Integer = 0
        While nCurIndex < lstImages.Items.Count
            ' Items tagged "OK" count as processed; an untagged item compares as an empty string
            ' and is kept.
            If lstImages.Items(nCurIndex).Tag = "OK" Then
                lstImages.Items.RemoveAt(nCurIndex)
            Else
                nCurIndex += 1
            End If
        End While

        If lstImages.Items.Count = 0 Then
            lstImages.SelectedIndex = -1
            imgPreview.Source = Nothing
            imgPreview.Tag = Nothing
            CanvasPreview.Visibility = Windows.Visibility.Hidden
            DisableViewControls()
        Else
            lstImages.SelectedIndex = 0
        End If
        EnableDisableWaterMarkControls()
    End Sub

    Private Sub BtnTmp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim img As Windows.Controls.ListViewItem
        For Each img In lvWatermarks.Items
            ' Skips untagged items and Filter entries, so one message box appears per Watermark,
            ' showing its stored size, the canvas size, its padding and its position.
            If img.Tag Is Nothing OrElse img.Tag.GetType() Is GetType(Filter) Then Continue For

            Dim wm As Watermark = img.Tag
            System.Windows.Forms.MessageBox.Show($" Original W: {wm.PositionOriginalWidth}, H: {wm.PositionOriginalHeight}{vbNewLine} Canvas W:{CanvasPreview.ActualWidth}, H:{CanvasPreview.ActualHeight}{vbNewLine} Padding: T:{wm.PaddingTop}, R:{wm.PaddingRight}, B:{wm.PaddingBottom}, L:{wm.PaddingLeft}{vbNewLine} Position: {wm.Position}")
        Next
    End Sub

    Private Sub Window_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs)
        ' The IsLoaded guard ignores size events raised before the window finishes loading, so
        ' only user resizes or state changes write the window state, size and position under the
        ' current user's key.
        If IsLoaded Then
            SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "WinState", WindowState)
            SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "WinWidth", Me.Width)
            SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "WinHeight", Me.Height)
            SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "WinTop", Me.Top)
            SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "WinLeft", Me.Left)
        End If
    End Sub

    Private Sub BGSaveImages_Completed(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BGWorker_SaveImages.RunWorkerCompleted

        ' Any exception in these steps is caught and ignored, and the steps after it are skipped.
        Try
            'Check for any error
            If Not e.Error Is Nothing Then
                System.Windows.Forms.MessageBox.Show(e.Error.Message)
            ElseIf e.Cancelled() Then
                progressSave.Value = 0
                txtProgress.Text = ""
            Else
                MsgBox(Phrases("15"), MsgBoxStyle.Information)
            End If

            spProgress.Visibility = Windows.Visibility.Hidden
            ' The output folder is opened after an error, a cancel or a success alike, whenever
            ' OpenOutputDirectory is set.
            If OutputFormat.OpenOutputDirectory Then
                Process.Start("explorer.exe", OutputFormat.OutputPath)
            End If

            ' Clears the pause signal and the started flag so that the next run begins from a
            ' known state.
            resetevent.Reset()

            _Process_Started = False

        Catch ex As Exception
        End Try
    End Sub

    Private Sub ResumeWorker()

        ' Acts only while the worker is busy; PauseWorker reverses both values.
        If BGWorker_SaveImages.IsBusy Then
            ResetWorker = True
            resetevent.Set()
        End If
    End Sub

    Private Sub PauseWorker()
        If BGWorker_SaveImages.IsBusy Then

            ResetWorker = False
            resetevent.Reset()

        End If

    End Sub

    Private Sub btnPause_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnPause.Click
        If Not BGWorker_SaveImages Is Nothing Then

            ' Mode "P" means the button currently pauses: clicking shows the play icon, switches
            ' to "R" and pauses. Mode "R" does the reverse, and any other value does nothing.
            If PlayPauseMode = "P" Then
                _Process_Started = True
                lblPause.Content = Phrases("371")
                imgPause.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/uMark;component/Images/play-icon.png", UriKind.Relative))
                PlayPauseMode = "R"
                PauseWorker()
                Return

            ElseIf PlayPauseMode = "R" Then
                _Process_Started = True
                lblPause.Content = Phrases("370")
                imgPause.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/uMark;component/Images/pause-icon.png", UriKind.Relative))
                PlayPauseMode = "P"
                ResumeWorker()
                Return

            End If

        End If

    End Sub

#End Region

End Class
