' Shows an image in a borderless, maximized window sized to the primary screen. When the window
' loads, an image larger than the screen is scaled down with its aspect ratio kept, and a smaller
' one is shown at its own size. The image is then centred, and the close button is moved to the
' top-right corner. Escape, the close button and the menu item all close the window.
Imports System.Windows.Interop
Imports System.Windows.Forms

Public Class FullScreen

    Private Sub FullScreen_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        SetLanguage()
    End Sub

    Private Sub FullScreen_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Input.Key.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub SetLanguage()

        ' English keeps the header text set in XAML; any other language takes phrase "134" from
        ' the shared Phrases table.
        If lang <> "en" Then
            mniCloseFullScreen.Header = Phrases.Item("134")
        End If

    End Sub

    Private Sub FullScreen_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.WindowStyle = Windows.WindowStyle.None
        Me.WindowState = Windows.WindowState.Maximized
        Me.Height = Screen.PrimaryScreen.Bounds.Height
        Me.Width = Screen.PrimaryScreen.Bounds.Width

        If FullScreenImage.Source IsNot Nothing Then
            If FullScreenImage.Source.Width > Screen.PrimaryScreen.Bounds.Width Or FullScreenImage.Source.Height > Screen.PrimaryScreen.Bounds.Height Then
                ' Fit to whichever side overflows more, e.g. a 4000x2000 image on 1920x1080: 2.0 >
                ' 1.78, so width 1920 and height 960.
                If FullScreenImage.Source.Width / FullScreenImage.Source.Height > Screen.PrimaryScreen.Bounds.Width / Screen.PrimaryScreen.Bounds.Height Then
                    FullScreenImage.Width = Screen.PrimaryScreen.Bounds.Width
                    FullScreenImage.Height = FullScreenImage.Width * FullScreenImage.Source.Height / FullScreenImage.Source.Width
                Else
                    FullScreenImage.Height = Screen.PrimaryScreen.Bounds.Height
                    FullScreenImage.Width = FullScreenImage.Height * FullScreenImage.Source.Width / FullScreenImage.Source.Height
                End If
                FullScreenImage.Stretch = Windows.Media.Stretch.Fill
            Else
                FullScreenImage.Width = FullScreenImage.Source.Width
                FullScreenImage.Height = FullScreenImage.Source.Height
                FullScreenImage.Stretch = Windows.Media.Stretch.None
            End If
            ' Equal opposite margins centre the image, e.g. (1080-960)/2 = 60 above and below.
            FullScreenImage.Margin = New Thickness((Me.Width - FullScreenImage.Width) / 2, (Me.Height - FullScreenImage.Height) / 2, (Me.Width - FullScreenImage.Width) / 2, (Me.Height - FullScreenImage.Height) / 2)
        End If

        ' A left margin of window width minus button width pins the button to the right edge.
        btnClose.Margin = New Thickness(Me.Width - btnClose.Width, 0, 0, 0)

    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub mniCloseFullScreen_Click(sender As Object, e As RoutedEventArgs) Handles mniCloseFullScreen.Click
        Me.Close()
    End Sub
End Class
