' Code-behind for a dialog that offers continuing free or buying a license: continuing closes the
' window, buying passes the product page address to Process.Start, and the labels get their
' captions on load.
Imports System.Windows

Public Class ProFeature
    Private Sub btnContinueFree_Click(sender As Object, e As RoutedEventArgs) Handles btnContinueFree.Click
        Close()
    End Sub

    Private Sub btnBuyLicense_Click(sender As Object, e As RoutedEventArgs) Handles btnBuyLicense.Click
        Process.Start("http://www.vendor.example/Products/uMark/Default.aspx")
    End Sub

    Private Sub ProFeature_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Captions come from General.Phrases by string key.
        lblContinueFree.Content = General.Phrases("19") ' Continue Free
        lblBuy.Content = General.Phrases("153") ' Buy Pro
    End Sub

End Class
