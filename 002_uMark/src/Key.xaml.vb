Imports System.Windows
Imports Microsoft.Win32

''' <summary>
''' Takes a licence key and asks the licence service about it. An accepted key is stored in the
''' registry value LicenseKey, which CheckLicense reads at the next start, and the program is Pro
''' from now on; a refused key changes nothing.
''' </summary>
Public Class Key

    Private Sub Key_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        If Lang <> "en" Then
            Title = Phrases("31")
            lblKey.Content = Phrases("385")
            btnOK.Content = Phrases("99")
            btnCancel.Content = Phrases("372")
        End If
        txtKey.Focus()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Dim LicenseKey As String = txtKey.Text.Trim
        If CheckLicenseKey(LicenseKey) Then
            SetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "LicenseKey", LicenseKey)
            ' The same state CheckLicense gives a registered key.
            Mode = "Pro"
            IsRegistered = True
            IsActivated = True
            DialogResult = True
        Else
            MsgBox(Phrases("386"), MsgBoxStyle.Exclamation)
            txtKey.Focus()
        End If
    End Sub

End Class
