Imports System.Windows

''' <summary>
''' Shown by LatestVersionCheck when the version service reports a newer version. Download opens
''' the download page and closes the window.
''' </summary>
Public Class NewVersion

    Private Sub NewVersion_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        If Lang <> "en" Then
            Title = Phrases("12")
            txtMessage.Text = Phrases("1")
            btnDownload.Content = Phrases("180")
            btnClose.Content = Phrases("372")
        End If
    End Sub

    Private Sub btnDownload_Click(sender As Object, e As RoutedEventArgs) Handles btnDownload.Click
        System.Diagnostics.Process.Start("http://www.landaren.example/Downloads.aspx")
        Close()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Close()
    End Sub

End Class
