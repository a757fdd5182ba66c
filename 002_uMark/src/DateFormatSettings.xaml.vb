Imports System.Globalization
Imports System.Windows

''' <summary>
''' Lets the user pick a date format for a date macro. ExifTagCode names the date: a whole
''' &lt;&lt;EXIF:...&gt;&gt; or &lt;&lt;IPTC:...&gt;&gt; macro, a bare EXIF tag number, or the
''' created, modified or today caption (Phrases 62, 63, 333). Macro holds the macro with the
''' chosen format in brackets, as ParseMacros reads it; with no format chosen, the macro in the form
''' ParseMacros replaces with its default date; after a cancel it stays empty, so nothing is inserted.
''' </summary>
Public Class DateFormatSettings

    Public Macro As String = ""
    Private BareMacro As String = ""
    Private _ExifTagCode As Object

    Public Property ExifTagCode As Object
        Get
            Return _ExifTagCode
        End Get
        Set(value As Object)
            _ExifTagCode = value
            Dim code As String = CStr(value)
            If code.StartsWith("<<") Then
                BareMacro = code
            ElseIf IsNumeric(code) Then
                BareMacro = "<<EXIF:" & code & ">>"
            ElseIf code = CStr(Phrases("62")) Then
                BareMacro = "<<CREATEDATE>>"
            ElseIf code = CStr(Phrases("63")) Then
                BareMacro = "<<MODDATE>>"
            ElseIf code = CStr(Phrases("333")) Then
                BareMacro = "<<TODAYDATE>>"
            End If
            lblDate.Content = code
        End Set
    End Property

    Private Sub DateFormatSettings_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        If Lang <> "en" Then
            Title = Phrases("383")
            lblSelectFormat.Content = Phrases("384")
            btnOK.Content = Phrases("99")
            btnCancel.Content = Phrases("372")
        End If
        ' Each entry shows today's date in its format, in the culture of the chosen language.
        For Each item As Controls.ListBoxItem In lbFormats.Items
            item.Content = Date.Now.ToString(GetDateFormatFromMacro(item.Tag), CultureInfo.GetCultureInfo(LangCulture).DateTimeFormat)
        Next
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Macro = BareMacro
        If lbFormats.SelectedItem IsNot Nothing AndAlso Macro.EndsWith(">>") Then
            Macro = Macro.Substring(0, Macro.Length - 2) & "[" & CType(lbFormats.SelectedItem, Controls.ListBoxItem).Tag & "]>>"
        ElseIf Macro = "<<TODAYDATE>>" Then
            ' ParseMacros replaces today's date only in brackets; empty ones give the short date.
            Macro = "<<TODAYDATE[]>>"
        End If
        DialogResult = True
    End Sub

    Private Sub lbFormats_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lbFormats.MouseDoubleClick
        btnOK_Click(sender, Nothing)
    End Sub

End Class
