Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Text
Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO
Imports System.Net
Imports System.Xml

''' <summary>
''' Dialog for choosing the interface language: Loaded fills the combo box from the local packs, the
''' link fetches the server's list of packs, Download installs one of them, and OK stores the
''' choice.
''' </summary>
Public Class SetLanguage

  ''' <summary>
  ''' Shows the download group with a single placeholder entry and a wait cursor. It then replaces
  ''' that entry with one item per Language node from the server's default.xml, using the node's
  ''' text as the label and keeping its file attribute in Tag for btnDownload_Click.
  ''' </summary>
  Private Sub lnkDownloadMore_Click(sender As Object, e As RoutedEventArgs) Handles lnkDownloadMore.Click
    gbLanguages.Visibility = Windows.Visibility.Visible
    Dim li As New ListBoxItem
    li.Content = Phrases("181")
    lbLanguages.Items.Add(li)
    Cursor = Input.Cursors.Wait
    ' DoEvents lets the placeholder and the cursor be drawn before the blocking download starts.
    DoEvents()

    Try
      Dim url = ServiceAddress & "Lang/default.xml"
      Dim xml As String
      Using wc As New WebClient With {.Encoding = Encoding.UTF8}
        xml = wc.DownloadString(url)
      End Using
      lbLanguages.Items.Clear()
      Dim xd As New Xml.XmlDocument
      xd.LoadXml(xml)
      Dim xn As XmlNodeList = xd.SelectNodes("Languages/Language")
      For Each n As XmlNode In xn
        Dim l As New ListBoxItem
        l.Content = n.InnerText
        l.Tag = n.Attributes("file").Value
        lbLanguages.Items.Add(l)
      Next
      btnDownload.IsEnabled = True
    Catch ex As Exception
      ' Any failure, from the network to a node without a file attribute, empties the list and
      ' disables Download, so no partly filled entry can be chosen.
      MsgBox(Phrases("182"), MsgBoxStyle.Exclamation)
      lbLanguages.Items.Clear()
      btnDownload.IsEnabled = False
    Finally
      Cursor = Input.Cursors.Arrow
    End Try
  End Sub

  Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
    ' Eventuell Sprache ändern
    If cmbLanguage.SelectedItem IsNot Nothing AndAlso CType(cmbLanguage.SelectedItem, ComboBoxItem).Tag <> Lang Then
      Lang = CType(cmbLanguage.SelectedItem, ComboBoxItem).Tag
      SetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "Lang", Lang)
      MsgBox(Phrases("183"), MsgBoxStyle.Information)
    End If

    ' Fenster schließen
    DialogResult = True
  End Sub

  Private Sub ApplyPhrases()
    ' English needs no replacement, so the texts set in XAML are kept.
    If Lang = "en" Then Return
    Title = Phrases("50")
    lblSelect.Content = Phrases("50")
    btnOK.Content = Phrases("99")
    lnkDownloadMore.Inlines.Clear()
    lnkDownloadMore.Inlines.Add(Phrases("178"))
    gbLanguages.Header = Phrases("179")
    btnDownload.Content = Phrases("180")
  End Sub

  Private Sub SetLanguage_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
    ApplyPhrases()
  End Sub

  Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    LoadLanguages()
  End Sub

  ''' <summary>
  ''' Lists each two-letter subfolder of Languages that has a phrases.lr file, taking the label and
  ''' code from its first LanguagePhrases/Language node and preselecting the entry that matches
  ''' Lang. A file that fails to load, or lacks the node or its code, is left out.
  ''' </summary>
  Private Sub LoadLanguages()
    Dim LanguageDir As String = AppDomain.CurrentDomain.BaseDirectory & "\Languages"
    Dim di As New DirectoryInfo(LanguageDir)
    Dim dArr As DirectoryInfo() = di.GetDirectories
    cmbLanguage.Items.Clear()
    For Each d As DirectoryInfo In dArr
      If d.Name.Length = 2 Then
        LanguageDir = d.FullName & "\phrases.lr"
        If File.Exists(LanguageDir) Then
          Try
            Dim xd As New XmlDocument
            xd.Load(LanguageDir)
            Dim n As XmlNode = xd.SelectSingleNode("LanguagePhrases/Language")
            Dim c As New ComboBoxItem
            c.Content = n.InnerText
            c.Tag = n.Attributes("code").Value
            If Lang = n.Attributes("code").Value Then c.IsSelected = True
            cmbLanguage.Items.Add(c)
          Catch ex As Exception

          End Try
        End If
      End If
    Next
  End Sub

  Private Sub btnDownload_Click(sender As Object, e As RoutedEventArgs) Handles btnDownload.Click
    If lbLanguages.SelectedIndex > -1 Then
      Try
        btnDownload.IsEnabled = False
        Dim url As String = ServiceAddress & "Lang/"
        ' Tag is the file attribute read from default.xml, appended to the service's Lang/ path.
        url += CType(lbLanguages.SelectedItem, ListBoxItem).Tag
        Dim destFile As String = IO.Path.GetTempPath
        ' The pack's name comes from the server's list, so only its file name part is used.
        destFile += IO.Path.GetFileName(CType(lbLanguages.SelectedItem, ListBoxItem).Tag)
        Dim destDir As String = AppDomain.CurrentDomain.BaseDirectory & "Languages\"
        Using client As New WebClient()
          client.DownloadFile(url, destFile)
        End Using
        If File.Exists(destFile) Then
          Dim fz As New FastZip
          ' With an empty file filter every entry is extracted into Languages, and LoadLanguages
          ' then rebuilds the combo box so the new pack can be picked at once.
          fz.ExtractZip(destFile, destDir, "")
          LoadLanguages()
          MsgBox(Phrases("185"), MsgBoxStyle.Information)
        Else
          MsgBox(Phrases("184"), MsgBoxStyle.Exclamation)
        End If
      Catch ex As Exception
        MsgBox(Phrases("184"), MsgBoxStyle.Exclamation)
      Finally
        ' The button is re-enabled whether the install succeeded or not.
        btnDownload.IsEnabled = True
      End Try
    End If
  End Sub

End Class
