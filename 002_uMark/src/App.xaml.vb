' Application hooks: any exception left unhandled on the UI dispatcher is passed to Main.LogError,
' and startup does nothing.
Partial Class WpfApp

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        Main.LogError(e.Exception)
    End Sub


    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
    End Sub
End Class
