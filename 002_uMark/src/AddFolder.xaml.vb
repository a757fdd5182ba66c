' Dialog that asks for a folder, whether to include its subdirectories, and which image extensions
' to accept, and exposes these choices in public fields once DialogResult is True. The current
' user's registry key remembers the last chosen folder and the subdirectory setting: Initialized
' restores them, and folder selection and Add store them.
Imports System.Windows

Public Class AddFolder
    Public IncludeSubdirectories As Boolean
    Public ExtensionList As String
    Public Directory As String

    Private Sub SetLanguage()
        ' Only non-English languages replace the captions; English keeps the text defined in the
        ' XAML.
        If Not General.Lang = "en" Then
            Me.Title = General.Phrases.Item("5")

            Me.gbInputFolder.Header = General.Phrases.Item("135")
            Me.btnSelectFolder.Content = General.Phrases.Item("103")
            Me.chkIncludeSubDirectories.Content = General.Phrases.Item("136")
            Me.gbExtensions.Header = General.Phrases.Item("137")
            Me.lblExtensions.Content = General.Phrases.Item("138")
            Me.lblAdd.Content = General.Phrases.Item("139")
        End If
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnAdd.Click
        ' An empty path keeps the dialog open, so the result fields stay unset.
        If String.IsNullOrEmpty(txtDirectory.Text) Then
            MsgBox(General.Phrases.Item("140"))
        Else
            Me.IncludeSubdirectories = chkIncludeSubDirectories.IsChecked
            Me.Directory = txtDirectory.Text

            ' Stored as 1 or 0, which matches the "1" test when the dialog loads.
            Main.SetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "IncludeSubdirectories", Convert.ToInt32(Me.IncludeSubdirectories))

            ' Each checked type appends its extensions with a trailing semicolon, so JPEG plus PNG
            ' gives ".jpeg;.jpg;.png;" and no checks leave an empty string.
            Me.ExtensionList = ""
            If chkGif.IsChecked Then Me.ExtensionList += ".gif;"
            If chkJpeg.IsChecked Then Me.ExtensionList += ".jpeg;.jpg;"
            If chkPng.IsChecked Then Me.ExtensionList += ".png;"
            If chkTiff.IsChecked Then Me.ExtensionList += ".tiff;.tif;"
            If chkBmp.IsChecked Then Me.ExtensionList += ".bmp;"
            If chkHeic.IsChecked Then Me.ExtensionList += ".heic;"

            Me.DialogResult = True
            Me.Close()
        End If
    End Sub

    Private Sub btnSelectFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectFolder.Click
        Dim openFolder As New System.Windows.Forms.FolderBrowserDialog

        ' And evaluates both sides, but Directory.Exists returns False for an empty path, so only
        ' an existing typed folder is preselected.
        If Not String.IsNullOrEmpty(txtDirectory.Text) And System.IO.Directory.Exists(txtDirectory.Text) Then openFolder.SelectedPath = txtDirectory.Text

        If openFolder.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            txtDirectory.Text = openFolder.SelectedPath
            Main.SetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "LastFolderPath", txtDirectory.Text)
        End If
    End Sub

    Private Sub AddFolder_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        SetLanguage()
        Dim storedValue = Main.GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "LastFolderPath")
        If Not String.IsNullOrEmpty(storedValue) And System.IO.Directory.Exists(storedValue) Then txtDirectory.Text = storedValue

        storedValue = Main.GetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "IncludeSubdirectories")
        ' A missing value leaves the checkbox at its XAML default; any value other than "1"
        ' unchecks it.
        If Not String.IsNullOrEmpty(storedValue) Then
            If storedValue = "1" Then
                chkIncludeSubDirectories.IsChecked = True
            Else
                chkIncludeSubDirectories.IsChecked = False
            End If
        End If
    End Sub
End Class
