Imports System.Windows.Controls

Public Class ErrorWindow
   Private Sub btnCopyToClipBoard_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnCopyToClipBoard.Click
      My.Computer.Clipboard.SetText(txtErrorMessage.Text)
      MsgBox(General.Phrases.Item("230"))
   End Sub

   Private Sub btnSendErrorMessage_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnSendErrorMessage.Click
      ' UploadValues blocks until the server replies, so the button stays disabled to stop
      ' repeated sends.
      btnSendErrorMessage.IsEnabled = False
      Me.Cursor = Windows.Input.Cursors.Wait
      ' An empty address is still sent, as an empty value.
      Dim sender_email As String = txtEmail.Text.Trim.ToLower
      Using ws As Net.WebClient = New Net.WebClient()
         Try
            Dim s As System.Collections.Specialized.NameValueCollection = New Specialized.NameValueCollection()
            s.Add("err", txtErrorMessage.Text)
            s.Add("email", sender_email)
            s.Add("p", "2")
            Dim data As Byte() = ws.UploadValues(ServiceAddress & "PostError.ashx", "POST", s)
            ' Only a reply body of exactly "0" counts as a failed send. Any other reply is taken
            ' as success and closes the window.
            If New System.Text.UTF8Encoding().GetString(data) = "0" Then
               ShowSendingErrorMessageBox()
            Else
               MsgBox(General.Phrases.Item("228")) 'Fehlermeldung abgesendet. Wird so schnell wie möglich bearbeitet. Vielen Dank fürs Mithelfen zur Optimierung der Software.
               Close()
            End If
         Catch ex As Exception
            ' Upload exceptions, such as network errors, take the same failure path as a "0"
            ' reply.
            ShowSendingErrorMessageBox()
         Finally
            ' Runs on every path, including after Close, so the button and cursor are always
            ' restored.
            btnSendErrorMessage.IsEnabled = True
            Me.Cursor = Windows.Input.Cursors.Arrow
         End Try
      End Using
   End Sub

   Private Sub ShowSendingErrorMessageBox()
      MsgBox(General.Phrases.Item("226")) 'Fehler beim absenden der Fehlermeldung. Entweder ist die Datei zu groß (zu viel Text), oder es gibt einen Internetverbindungsfehler.
   End Sub
End Class
