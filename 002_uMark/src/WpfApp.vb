' On WPF startup, this code loads the language and prepares the registry, license and settings.
' For unregistered copies it then shows the splash dialog and ends the process unless IsActivated
' was set. Once the main window is shown, startup arguments are added as images. In "Free" mode
' they are added only while the list holds fewer than 50 items; otherwise a one-time limitation
' message appears.
Imports System.Security
Imports System.IO.Packaging
Imports System.Threading.Thread
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.controls.Primitives
Imports System.Windows.Threading.Dispatcher


Public Class WpfApp
    Inherits System.Windows.Application

    Private Sub WpfApp_Startup(sender As Object, e As System.Windows.StartupEventArgs) Handles Me.Startup
        General.ReadLanguage()
        General.LangCulture = General.GetLangCultureFromLang()
        SetFirstRunRegistry()
        CheckLicense()
        MoveSettings()

        Dim frmMain As New MainWindow
        Dim splashScreen As New Splash
        If Not IsRegistered Then splashScreen.ShowDialog()
        ' End terminates the process at once, so the main window created above is never shown.
        If Not IsActivated Then End
        frmMain.Show()
        General.DoEvents()
        If e.Args.Length > 0 Then
            If Mode <> "Free" Then
                frmMain.AddImages(e.Args)
            Else
                ' The count is checked before adding, so 49 existing items plus 10 arguments still
                ' adds all 10.
                If frmMain.lstImages.Items.Count < 50 Then
                    frmMain.AddImages(e.Args)
                Else
                    If Not ExplorerImageAmountMsg Then
                        uMark.ProFeatureLimitation(uMark.General.Phrases("195"))
                        ExplorerImageAmountMsg = True
                    End If
                End If
            End If
        End If
    End Sub
End Class
