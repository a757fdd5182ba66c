' Shows tips one at a time from the shared htTips table and stores the "show at startup" choice in
' the user's registry. On initialization, captions are translated. On load, the checkbox is set
' from the registry, tips are read if the table is empty, and the next tip is shown. CurrentTip
' persists outside the window, so each opening continues from the last tip.
Imports System.Windows
Imports Microsoft.Win32

Public Class Tips

    Private Sub Tips_Initialized(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Initialized
        Call SetLanguage()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Any value other than "1" leaves the box unchecked; setting True here raises Checked,
        ' which writes "1" back.
        If GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "Tips") = "1" Then
            chkStartup.IsChecked = True
        Else
            chkStartup.IsChecked = False
        End If
        ' Tips are read only while the shared table is empty, so later openings reuse them.
        If htTips.Count = 0 Then
            Call ReadTips()
        End If
        Call ShowNextTip()
    End Sub

    '------ Begin translator code
    Private Sub SetLanguage()
        If Lang <> "en" Then
            Title = Phrases("38")
            lblTips.Content = Phrases("186")
            chkStartup.Content = Phrases("146")
            lblNextTip.Content = Phrases("147")
            lblOK.Content = Phrases("99")
        End If
    End Sub

    Private Sub ShowNextTip()
        CurrentTip += 1
        ' Wraps to the first tip: with 5 tips, CurrentTip 4 becomes 5, then 0. Nums maps that
        ' position to the table's key.
        If CurrentTip = htTips.Count Then CurrentTip = 0
        txtTip.Text = htTips(Nums(CurrentTip).ToString)
    End Sub

    Private Sub chkStartup_Checked(sender As Object, e As RoutedEventArgs) Handles chkStartup.Checked
        SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "Tips", "1")
    End Sub

    Private Sub chkStartup_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkStartup.Unchecked
        SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "Tips", "2")
    End Sub

    Private Sub btnNextTip_Click(sender As Object, e As RoutedEventArgs) Handles btnNextTip.Click
        Call ShowNextTip()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Close()
    End Sub

End Class
