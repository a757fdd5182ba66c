Imports System.Windows
Imports System.Windows.Navigation

''' <summary>
''' The program's name and version, read from the assembly, and the pages the menus link to.
''' </summary>
Public Class About

    ''' <summary>
    ''' Shows the product name and the version of the running assembly. For any language other than
    ''' "en", the captions are replaced with Phrases entries; otherwise they stay as the window
    ''' defines them.
    ''' </summary>
    Private Sub About_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        Dim asm As Reflection.AssemblyName = Reflection.Assembly.GetExecutingAssembly().GetName()
        lblProduct.Content = asm.Name
        ' Version.ToString gives all four parts, for example 6.5.0.0.
        lblVersion.Content = asm.Version.ToString()
        If Lang <> "en" Then
            Title = Phrases("3")
            runContact.Text = Phrases("13")
            runVideos.Text = Phrases("43")
            runBlog.Text = Phrases("266")
            runFacebook.Text = Phrases("42")
            runTwitter.Text = Phrases("264")
            btnOK.Content = Phrases("99")
        End If
    End Sub

    ''' <summary>
    ''' One handler serves all five links and opens each one's absolute address as a separate
    ''' process. Marking the event handled stops its routing here.
    ''' </summary>
    Private Sub Link_RequestNavigate(sender As Object, e As RequestNavigateEventArgs) Handles lnkContact.RequestNavigate, lnkVideos.RequestNavigate, lnkBlog.RequestNavigate, lnkFacebook.RequestNavigate, lnkTwitter.RequestNavigate
        System.Diagnostics.Process.Start(e.Uri.AbsoluteUri)
        e.Handled = True
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Close()
    End Sub

End Class
