''' <summary>
''' This entry point registers a domain-wide unhandled-exception logger and runs ApplicationEvents
''' with the command-line arguments. It logs any exception that escapes Run and removes the handler
''' afterwards.
''' </summary>
Public Class Startup
    <STAThread()> _
           Public Shared Sub Main(ByVal args() As String)
        AddHandler System.AppDomain.CurrentDomain.UnhandledException, New UnhandledExceptionEventHandler(AddressOf uMark.Startup.DomainExceptionHandler)
        Try
            Dim app As New ApplicationEvents
            app.Run(args)
        Catch ex As Exception
            uMark.LogError(ex)
        Finally
            RemoveHandler System.AppDomain.CurrentDomain.UnhandledException, New UnhandledExceptionEventHandler(AddressOf uMark.Startup.DomainExceptionHandler)
        End Try

    End Sub
    Public Shared Sub DomainExceptionHandler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        uMark.LogError(DirectCast(e.ExceptionObject, Exception))
    End Sub
End Class
