Namespace Landaren

    ''' <summary>
    ''' Asks the version service (GET version?product=NAME under Main.ServiceAddress) for the latest
    ''' version of a product.
    ''' </summary>
    Public Class CheckUpdates

        ''' <summary>
        ''' The version the service gives, e.g. "6.5". Throws when the service does not answer or
        ''' does not know the product.
        ''' </summary>
        Public Function GetLatestVersion(ByVal Product As String) As String
            Using wc As New Net.WebClient()
                Return wc.DownloadString(ServiceAddress & "version?product=" & Uri.EscapeDataString(Product)).Trim
            End Using
        End Function

    End Class

End Namespace
