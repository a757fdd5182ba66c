' Runs the program as a single instance through the Visual Basic application framework. Startup
' creates the WPF application, and its Run call blocks until that application exits. Later
' launches pass their command-line arguments to the existing main window, which adds them as
' images. If CheckToAddImage refuses them, a one-time limitation message is shown instead.
Imports Microsoft.VisualBasic.ApplicationServices

Public Class ApplicationEvents
    Inherits Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase

    Sub New()
        IsSingleInstance = True
    End Sub

    Private app As WpfApp
    Protected Overrides Function OnStartup(ByVal eventArgs As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) As Boolean

        app = New WpfApp
        app.Run()
        ' Returning False stops the framework from creating its own main form. The WPF run has
        ' already finished by this point, so the program ends.
        Return False
    End Function

    Private Sub ApplicationEvents_StartupNextInstance(sender As Object, e As StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
        If e.CommandLine.Count > 0 Then
            e.BringToForeground = True
            Dim theArgs(e.CommandLine.Count - 1) As String
            For i = 0 To e.CommandLine.Count - 1
                theArgs(i) = e.CommandLine.Item(i)
            Next
            Dim frm As New MainWindow
            ' If no WPF main window exists yet, this falls back to a fresh, unshown MainWindow so
            ' the calls below never act on Nothing.
            If System.Windows.Application.Current.MainWindow IsNot Nothing Then frm = DirectCast(System.Windows.Application.Current.MainWindow, MainWindow)
            If frm.CheckToAddImage Then
                frm.AddImages(theArgs)
            Else
                ' ExplorerImageAmountMsg is shared with WpfApp startup, so the limitation message
                ' appears at most once per run.
                If Not ExplorerImageAmountMsg Then
                    uMark.ProFeatureLimitation(uMark.General.Phrases("195"))
                    ExplorerImageAmountMsg = True
                End If
            End If
        End If
    End Sub
End Class
