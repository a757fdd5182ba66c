' Dialog that collects a folder path for an import or export operation, with its captions, icon
' and title chosen by ImportType. Text is applied once on initialization and again whenever
' ImportType is set, so assigning the property after construction relabels the window. The chosen
' folder stays in txtDirectory, and the import button closes the window as accepted.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Forms


''' <summary>
''' Interaction logic for ImportSettings.xaml
''' </summary>
Public Class ImportSettings

    Private _ImportType As Integer = 0

    Public Property ImportType As Integer
        Get
            Return _ImportType
        End Get
        Set(value As Integer)
            _ImportType = value
            ' Reapplies the captions so a mode set after the window has initialized still changes
            ' its text and icon.
            SetLanguage()
        End Set
    End Property


    Private Sub ImportSettings_Initialized(sender As Object, e As System.EventArgs) Handles Me.Initialized
        SetLanguage()
    End Sub

    Private Sub SetLanguage()
        gbSettings.Header = Phrases("167")
        btnSelectFolder.Content = Phrases("54")

        ' Mode 2 alone gets the export icon and its own phrases; mode 1 and every other value use
        ' the import icon.
        If ImportType = 1 Then
            txtNote.Text = Phrases("299")
            lblImport.Content = Phrases("314")
            ButtonIcon.Source = New BitmapImage(New Uri("/uMark;component/Images/import_icon.png", UriKind.Relative))
            Me.Title = Phrases("299")
        ElseIf ImportType = 2 Then
            lblImport.Content = Phrases("301")
            txtNote.Text = Phrases("300")
            ButtonIcon.Source = New BitmapImage(New Uri("/uMark;component/Images/export.png", UriKind.Relative))
            Me.Title = Phrases("301")
        Else
            txtNote.Text = Phrases("168")
            lblImport.Content = Phrases("169")
            ButtonIcon.Source = New BitmapImage(New Uri("/uMark;component/Images/import_icon.png", UriKind.Relative))
            Me.Title = Phrases("169")
        End If

    End Sub

    
    Private Sub btnSelectFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectFolder.Click
        Dim dg As New FolderBrowserDialog
        If dg.ShowDialog = Forms.DialogResult.OK Then
            ' A cancelled folder dialog leaves the previously entered directory unchanged.
            txtDirectory.Text = dg.SelectedPath
        End If
    End Sub

    Private Sub btnImport_Click(sender As Object, e As RoutedEventArgs) Handles btnImport.Click
        ' Setting DialogResult to True is what marks the dialog as accepted; closing it any other
        ' way does not report True.
        Me.DialogResult = True
        Me.Close()
    End Sub
End Class
