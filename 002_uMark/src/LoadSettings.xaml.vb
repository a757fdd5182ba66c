' Dialog that lists saved settings files (*.ucs) from the shared settings directory and lets the
' user load one, delete one, or mark one as the automatically loaded setting. Each list item is a
' Label whose content is the file name without extension, and every handler recovers the name from
' the selected Label. The auto-load choice is kept as the AutoLoadSetting value under the current
' user's registry key. The list shows that entry in bold, and lblAutoLoad switches between two
' phrases as the selection changes. Loading or double-clicking puts the name in Setting and sets
' DialogResult to True.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class LoadSettings

    Public Setting As String
    ''' <summary>
    ''' File paths are formed by plain concatenation, e.g. SettingsDir + "Mine" + ".ucs", so no
    ''' separator is inserted between directory and name.
    ''' </summary>
    Private SettingsDir As String = Main.SettingsDir

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' A missing directory leaves the list empty instead of failing.
        If Directory.Exists(SettingsDir) Then
            Dim asl As String = Main.GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "AutoLoadSetting")
            For Each foundFile As String In Directory.GetFiles(SettingsDir, "*.ucs")

                Dim lbs As New Label
                lbs.Padding = New Thickness(0)
                Dim fname As String = Path.GetFileNameWithoutExtension(foundFile)
                lbs.Content = fname

                ' Only the registry value is trimmed; file names are compared as they come from
                ' disk.
                If Not String.IsNullOrEmpty(asl) Then
                    If asl.Trim = fname Then
                        lbs.FontWeight = FontWeights.Bold
                    End If
                End If


                lstSettings.Items.Add(lbs)
            Next
        End If
    End Sub

    Private Sub SetLanguage()
        ' For "en" the captions defined in markup stay unchanged.
        If Lang <> "en" Then
            Title = Phrases("141")
            lblLoad.Content = Phrases("142")
            lblDelete.Content = Phrases("143")
            lblAutoLoad.Content = Phrases("334")
        End If
    End Sub

    Private Sub btnLoadSettings_Click(sender As Object, e As RoutedEventArgs) Handles btnLoadSettings.Click
        ' Window_Loaded is the only place items are added, and it adds only Labels, so the cast
        ' guards against other content.
        If lstSettings.SelectedIndex <> -1 Then
            Dim lbs As Label = TryCast(lstSettings.Items(lstSettings.SelectedIndex), Label)
            If lbs IsNot Nothing Then
                Setting = lbs.Content.ToString
            End If

            Me.DialogResult = True
            Me.Close()
        End If
    End Sub

    Private Sub btnDeleteSettings_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteSettings.Click
        If lstSettings.SelectedIndex <> -1 Then
            ' Deletion asks for confirmation first; answering No changes nothing.
            If MsgBox(Phrases("144"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Dim lbs As Label = TryCast(lstSettings.Items(lstSettings.SelectedIndex), Label)
                If lbs IsNot Nothing Then
                    Setting = lbs.Content.ToString
                End If

                Dim fullpath As String = SettingsDir + Setting + ".ucs"
                If File.Exists(fullpath) Then
                    File.Delete(fullpath)
                End If

                ' The list item is removed even if the file was already gone, which keeps the list
                ' in step with the disk.
                lstSettings.Items.RemoveAt(lstSettings.SelectedIndex)
            End If
        End If
    End Sub

    Private Sub lstSettings_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lstSettings.MouseDoubleClick
        If lstSettings.SelectedIndex <> -1 Then
            Dim lbs As Label = TryCast(lstSettings.Items(lstSettings.SelectedIndex), Label)
            If lbs IsNot Nothing Then
                Setting = lbs.Content.ToString
            End If

            Me.DialogResult = True
            Me.Close()
        End If
    End Sub

    Private Sub Window_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        SetLanguage()
    End Sub

    Private Sub btnAutoLoad_Click(sender As Object, e As RoutedEventArgs) Handles btnAutoLoad.Click
        If lstSettings.SelectedIndex <> -1 Then
            Dim lbs As Label = TryCast(lstSettings.Items(lstSettings.SelectedIndex), Label)
            If lbs IsNot Nothing Then

                Dim asl As String = Main.GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "AutoLoadSetting")
                If Not String.IsNullOrEmpty(asl) Then
                    asl = asl.Trim
                End If

                Dim sel As String = lbs.Content.ToString

                If Not String.IsNullOrEmpty(sel) Then
                    sel = sel.Trim
                End If


                ' The current caption decides the direction. Phrase 334 means the selection is not
                ' yet the auto-load entry, so it becomes one; otherwise the auto-load entry is
                ' cleared.
                If lblAutoLoad.Content = Phrases("334") Then

                    'Reset selected
                    For Each item As Label In lstSettings.Items
                        ' Unbolds only the previous auto-load entry. The loop casts every item to
                        ' Label.
                        If item.Content = asl Then
                            item.FontWeight = FontWeights.Normal
                            Exit For
                        End If
                    Next

                    ' The trimmed name is stored, matching how Window_Loaded and SelectionChanged
                    ' compare against it.
                    Main.SetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "AutoLoadSetting", sel)
                    lblAutoLoad.Content = Phrases("335")
                    lbs.FontWeight = FontWeights.Bold
                Else
                    ' Removes the registry value entirely instead of storing an empty name, so no
                    ' entry is bolded the next time the window loads.
                    Main.DeleteRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "AutoLoadSetting")
                    lblAutoLoad.Content = Phrases("334")
                    lbs.FontWeight = FontWeights.Normal
                End If
            End If
        End If

    End Sub

    Private Sub lstSettings_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstSettings.SelectionChanged
        If lstSettings.SelectedIndex <> -1 Then
            Dim lbs As Label = TryCast(lstSettings.Items(lstSettings.SelectedIndex), Label)
            If lbs IsNot Nothing Then
                Dim asl As String = Main.GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "AutoLoadSetting")
                If Not String.IsNullOrEmpty(asl) Then
                    asl = asl.Trim
                End If

                Dim sel As String = lbs.Content.ToString
                If Not String.IsNullOrEmpty(sel) Then
                    sel = sel.Trim
                End If

                ' Example: the registry value "Holiday " trims to "Holiday". Selecting Holiday
                ' shows phrase 335, and any other item shows phrase 334.
                If sel = asl Then
                    lblAutoLoad.Content = Phrases("335")
                Else
                    lblAutoLoad.Content = Phrases("334")
                End If
            End If
        End If
    End Sub

End Class
