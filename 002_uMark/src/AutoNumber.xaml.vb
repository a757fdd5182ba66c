Imports System.Windows
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

''' <summary>
''' Builds the auto-number macro that ParseMacros reads: one "#" per leading zero, the start
''' number and the step, for example &lt;&lt;AUTO:##1+1&gt;&gt;. ShowDialog returns True on OK.
''' </summary>
Public Class AutoNumber

    Public AutoNumberMacro As String = ""

    Private Sub AutoNumber_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        If Lang <> "en" Then
            Title = Phrases("280")
            lblStart.Content = Phrases("378")
            lblStep.Content = Phrases("380")
            lblLeadingZeros.Content = Phrases("381")
            btnOK.Content = Phrases("99")
            btnCancel.Content = Phrases("372")
        End If
        ' The last run stored its final number, so the next run is offered the number after it.
        Dim LastNumber As String = GetRegValue(Registry.CurrentUser, "Software\Landaren\uMark", "LastAutoNumber")
        If IsNumeric(LastNumber) Then txtStart.Text = CInt(LastNumber) + 1
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' ParseMacros matches digits only, so anything else would leave the macro as plain text.
        If Not Regex.IsMatch(txtStart.Text.Trim, "^\d+$") OrElse Not Regex.IsMatch(txtStep.Text.Trim, "^\d+$") Then
            MsgBox(Phrases("382"), MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        AutoNumberMacro = "<<AUTO:" & New String("#"c, cmbLeadingZeros.SelectedIndex) & txtStart.Text.Trim & "+" & txtStep.Text.Trim & ">>"
        DialogResult = True
    End Sub

End Class
