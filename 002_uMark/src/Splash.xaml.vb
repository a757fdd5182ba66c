' This startup window offers activation by email, registration through the Key dialog, a purchase
' link, or simply continuing. Its texts come from General.Phrases by key, and the continue button
' and status text depend on Mode. ShowHideActivatationControls chooses between the activation
' panel and the splash panel using the "Activated" registry value and the _ActivationError flag.
' That method also sets IsActivated, which WpfApp reads after this dialog closes to decide whether
' to exit.
Imports System.Windows
Imports Microsoft.Win32

Public Class Splash

    Private Sub Splash_Initialized(sender As Object, e As System.EventArgs) Handles Me.Initialized
        SetLanguage()
    End Sub
    ''' <summary>
    ''' This flag is set after an activation attempt returns empty or "0". It forces the splash
    ''' panel to show even though the registry still reads not activated, so the user can continue.
    ''' </summary>
    Private _ActivationError As Boolean = False
    Public Property ActivationError As Boolean
        Get
            Return _ActivationError
        End Get
        Set(value As Boolean)
            _ActivationError = value
        End Set
    End Property
    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ShowHideActivatationControls()
    End Sub

    Private Sub SetLanguage()
        lblActivate.Content = General.Phrases("369")
        btnBuyUmark.Content = General.Phrases("217")
        btnRegister.Content = General.Phrases("152")
        lblEmailActivate.Text = General.Phrases("360")

        ' Only "ProTrial" and "Free" change these two texts. Any other mode leaves them as defined
        ' in the XAML.
        If Mode = "ProTrial" Then
            btnContinue.Content = General.Phrases("215")
            lblCurrentstat.Text = General.Phrases("212")
        ElseIf Mode = "Free" Then
            btnContinue.Content = General.Phrases("216")
            lblCurrentstat.Text = General.Phrases("214")
        End If

        lblContinuity.Text = General.Phrases("213")
        lblProfdesc.Text = General.Phrases("211")
        lblProf.Content = General.Phrases("210")
        lblFreedesc.Text = General.Phrases("209")
        lblFree.Content = General.Phrases("208")
        lblMode.Content = General.Phrases("207")
        lblWelcome.Content = General.Phrases("219")
        lblMessage.Text = General.Phrases("361")
        btnRegisteruMark.Content = General.Phrases("152")
        lblRegister.Text = General.Phrases("362")
        btnActivate.Content = General.Phrases("363")
    End Sub
    Private Sub btnBuyUmark_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnBuyUmark.Click
        Process.Start("http://www.landaren.com/Products/uMark/Default.aspx")
    End Sub
    Private Sub btnContinue_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnContinue.Click
        Close()
    End Sub
    Private Sub btnRegister_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnRegister.Click, btnRegisteruMark.Click
        Dim kr As New Key
        kr.ShowDialog()
        ' The Key dialog counts as successful only if it leaves Mode at "Pro". Otherwise this
        ' window stays open.
        If Mode = "Pro" Then Close()
    End Sub

    Private Sub btnActivate_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnActivate.Click
        ' The address is trimmed and lowercased before it is validated and sent.
        Dim strEmail As String = txtEmail.Text.Trim().ToLower()
        If IsEmail(strEmail) Then
            Dim strResult As String = ActivateuMark(strEmail)
            _ActivationError = False
            ' An empty or "0" result counts as failure. A 19-character result is treated as
            ' success and closes the window without refreshing the panels. A "1" result shows an
            ' information message, and any other value only refreshes the panels.
            If String.IsNullOrEmpty(strResult) Or strResult = "0" Then

                _ActivationError = True
            Else
                _ActivationError = False
                If strResult.Count() = 19 Then
                    Close()
                    Exit Sub
                Else
                    If strResult = "1" Then
                        MsgBox(General.Phrases("366"), MsgBoxStyle.Information)
                    End If

                End If
            End If
            ' The registry is read again so the panels reflect whatever the activation call
            ' stored.
            ShowHideActivatationControls()
        Else
            MsgBox(General.Phrases("367"), MsgBoxStyle.Information)
            txtEmail.Focus()
        End If
    End Sub

    Sub ShowHideActivatationControls()
        Dim strActivated As String = GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "Activated")
        ' If the registry value is missing and there is no error, the activation panel shows and
        ' IsActivated becomes False. After a failed attempt, the splash panel shows and
        ' IsActivated becomes True, even while the registry still reads "0".
        If (String.IsNullOrEmpty(strActivated) Or strActivated = "0") And Not _ActivationError Then
            pnlActivate.Visibility = System.Windows.Visibility.Visible
            pnlSplash.Visibility = System.Windows.Visibility.Collapsed
            txtEmail.Focus()
            IsActivated = False
        Else
            pnlActivate.Visibility = System.Windows.Visibility.Collapsed
            pnlSplash.Visibility = System.Windows.Visibility.Visible
            IsActivated = True
        End If
    End Sub
End Class
