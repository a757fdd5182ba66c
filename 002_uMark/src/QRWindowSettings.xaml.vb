' Edits a QR-code watermark in a WPF window that the app holds as one shared instance, and pushes
' each edit to the main window that owns it. Assigning WQRMark copies the watermark into the
' controls through LoadWatermark. The text, position, size and background handlers write back to
' that same object and call ReflectWaterMark, which refreshes or adds the watermark on the owner.
' Nearly every handler does nothing until the window is loaded. Closing only hides the window, so
' the instance can be shown again, and LoadEXIFTags rebuilds the macro list from the preview
' image's metadata.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class QRWindowSettings

#Region "Properties"

#Region "Singleton Components"
    ''' <summary>
    ''' Holds the single window; the constructor is private, so the Instance property is the only
    ''' way to get one.
    ''' </summary>
    Private Shared _Instance As QRWindowSettings
    ''' <summary>
    ''' Creates the window on first read and returns that same object on every later read.
    ''' </summary>
    Public Shared ReadOnly Property Instance As QRWindowSettings
        Get
            If _Instance Is Nothing Then _Instance = New QRWindowSettings
            ' This code makes sure the _Instance variable is always referencing just 1 instance of this class
            Return _Instance
        End Get
    End Property
#End Region

    Private _QRMark As Watermark
    ''' <summary>
    ''' The getter makes a fresh QR-type watermark if none has been set. The setter stores the given
    ''' object (the handlers then edit it in place) and fills the controls from it.
    ''' </summary>
    Public Property WQRMark As Watermark
        Get
            If _QRMark Is Nothing Then
                _QRMark = New Watermark(WatermarkType.QRCode)
            End If
            Return _QRMark
        End Get
        Set(value As Watermark)
            _QRMark = value
            LoadWatermark()
        End Set
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Replaces the shared metadata list with an empty one, which LoadEXIFTags later clears and
    ''' reads.
    ''' </summary>
    Private Sub New()
        InitializeComponent()
        General.AllMetadataItems = New List(Of RawMetadataItem)
    End Sub

    ''' <summary>
    ''' Copies the watermark into the controls. Setting a control fires its handler, and once the
    ''' window is loaded that handler writes the value straight back into _QRMark. Because of this,
    ''' the order of the steps below matters.
    ''' </summary>
    Private Sub LoadWatermark()
        If _QRMark.Position = WatermarkPosition.Custom Then
            rbCustomPosition.IsChecked = True
            txtLeft.Text = _QRMark.CustomPositionLeft
            txtTop.Text = _QRMark.CustomPositionTop
            rbPresetPositionTL.IsChecked = True
            ' The grid shows top left, so switching back to a preset goes there.
            PrevPosition = WatermarkPosition.TopLeft
        Else
            ' rbPresetPosition_Checked restores PrevPosition, so it is this watermark's position.
            PrevPosition = _QRMark.Position
            rbPresetPosition.IsChecked = True
            ' Each cell's Tag holds the position as an integer, and its Checked handler writes
            ' that value back to Position and PrevPosition.
            Select Case _QRMark.Position
                Case WatermarkPosition.TopLeft : rbPresetPositionTL.IsChecked = True
                Case WatermarkPosition.TopCenter : rbPresetPositionTC.IsChecked = True
                Case WatermarkPosition.TopRight : rbPresetPositionTR.IsChecked = True
                Case WatermarkPosition.MiddleLeft : rbPresetPositionML.IsChecked = True
                Case WatermarkPosition.MiddleCenter : rbPresetPositionMC.IsChecked = True
                Case WatermarkPosition.MiddleRight : rbPresetPositionMR.IsChecked = True
                Case WatermarkPosition.BottomLeft : rbPresetPositionBL.IsChecked = True
                Case WatermarkPosition.BottomCenter : rbPresetPositionBC.IsChecked = True
                Case WatermarkPosition.BottomRight : rbPresetPositionBR.IsChecked = True
            End Select
        End If

        ' Selecting the combo item runs its handler, which rewrites ResizeWidth from the text box's
        ' previous value; the loaded size is put back.
        Dim LoadedResizeWidth As Double = _QRMark.ResizeWidth
        If _QRMark.ResizeFormat = ResizeType.Percentage Then
            cmbResizeWidthType.SelectedIndex = 1
        Else
            cmbResizeWidthType.SelectedIndex = 0
        End If
        _QRMark.ResizeWidth = LoadedResizeWidth

        ' A transparent ShadowColor selects the second background item. Any other colour selects
        ' the first, which the combo handler treats as white.
        If _QRMark.ShadowColor = Colors.Transparent Then
            cmbQRBackground.SelectedIndex = 1
        Else
            cmbQRBackground.SelectedIndex = 0
        End If

        ' Percentage sizes are stored as fractions and shown as whole percentages, so 0.25 shows
        ' as 25.
        If _QRMark.ResizeFormat = ResizeType.Percentage Then
            txtWidth.Text = (_QRMark.ResizeWidth * 100)
        Else
            txtWidth.Text = _QRMark.Width
        End If

        ' When loaded, this assignment fires txtWatermark_TextChanged, which copies the text back
        ' and updates the owner.
        txtWatermark.Text = _QRMark.Text

        ' Has no effect before the window is loaded; the Loaded handler calls it again then.
        EnableDisablePositionControls()

    End Sub
#End Region

#Region "Subs & Functions"

    ''' <summary>
    ''' Replaces the XAML captions with phrases looked up by numeric-string keys for any language
    ''' other than "en". It is called only from the Initialized handler, so it runs once for the
    ''' single instance.
    ''' </summary>
    Private Sub SetLanguage()
    
        If General.Lang <> "en" Then
            gbPosition.Header = General.Phrases("91")
            rbPresetPosition.Content = General.Phrases("92")
            rbCustomPosition.Content = General.Phrases("93")
            lblLeft.Content = General.Phrases("94")
            lblTop.Content = General.Phrases("95")
            lblQRBackground.Content = General.Phrases("239")

            grpQRSize.Header = General.Phrases("272")
            grpQRText.Header = General.Phrases("271")
            Me.Title = General.Phrases("270")
            lblQRSize.Content = General.Phrases("273")
            cmbQRWhite.Content = General.Phrases("274")
            cmbQRTransparent.Content = General.Phrases("275")

            btnOK.Content = General.Phrases("99")

            gbMoreText.Header = General.Phrases("56")
            lbiImageNameWOExt.Content = General.Phrases("58")
            lbiImageNameWExt.Content = General.Phrases("59")
            lbiFolderName.Content = General.Phrases("60")
            lbiFullPath.Content = General.Phrases("61")
            lbiCreateDate.Content = General.Phrases("62")
            lbiModDate.Content = General.Phrases("63")
            btnInsertMacro.Content = General.Phrases("64")

            lbiAuto.Content = General.Phrases("280")
            lbiImageWidth.Content = General.Phrases("281")
            lbiImageHeight.Content = General.Phrases("282")
            lbiImageDPIX.Content = General.Phrases("283")
            lbiImageDPIY.Content = General.Phrases("284")


        End If
    End Sub

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Runs only when the window is loaded and has an owner, which is cast to MainWindow. A
    ''' watermark with a LabelName is treated as already shown and is refreshed; one without is
    ''' added.
    ''' </summary>
    Private Sub ReflectWaterMark()
        If Me.IsLoaded = True AndAlso Me.Owner IsNot Nothing Then
            Dim Stamper As MainWindow = Me.Owner
            If _QRMark.LabelName IsNot Nothing Then
                Stamper.RefreshWaterMark(_QRMark)
            Else
                Stamper.AddWaterMarkItem(_QRMark, True)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Copies the text on every change, so the preview follows each keystroke.
    ''' </summary>
    Private Sub txtWatermark_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtWatermark.TextChanged
        If Me.IsLoaded = True Then
            _QRMark.Text = txtWatermark.Text
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' Cancels every close and hides the window instead. A closed WPF window cannot be shown again,
    ''' and the shared Instance must stay usable.
    ''' </summary>
    Private Sub QRWindowSettings_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        e.Cancel = True
        Me.Hide()
    End Sub

    ''' <summary>
    ''' The nine preset cells are enabled only in preset mode. The left and top boxes and their
    ''' labels are enabled only in custom mode.
    ''' </summary>
    Private Sub EnableDisablePositionControls()
        If Me.IsLoaded = True Then

            rbPresetPosition.IsEnabled = True
            rbCustomPosition.IsEnabled = True

            rbPresetPositionTL.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionTC.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionTR.IsEnabled = rbPresetPosition.IsChecked

            rbPresetPositionML.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionMC.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionMR.IsEnabled = rbPresetPosition.IsChecked

            rbPresetPositionBL.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionBC.IsEnabled = rbPresetPosition.IsChecked
            rbPresetPositionBR.IsEnabled = rbPresetPosition.IsChecked

            txtLeft.IsEnabled = rbCustomPosition.IsChecked
            txtTop.IsEnabled = rbCustomPosition.IsChecked

            lblLeft.IsEnabled = rbCustomPosition.IsChecked
            lblTop.IsEnabled = rbCustomPosition.IsChecked

        End If
    End Sub

    ''' <summary>
    ''' Remembers the last preset cell, so leaving custom mode restores it. It starts at TopLeft.
    ''' </summary>
    Private PrevPosition As WatermarkPosition = WatermarkPosition.TopLeft
    Private Sub rbPresetPosition_Checked(sender As Object, e As RoutedEventArgs) Handles rbPresetPosition.Checked
        If Me.IsLoaded Then
            _QRMark.Position = PrevPosition
            ReflectWaterMark()
            EnableDisablePositionControls()
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other handlers, this one runs even before the window is loaded. In "Free" mode it
    ''' checks the preset button again, which runs rbPresetPosition_Checked and restores
    ''' PrevPosition, and then shows the limitation message.
    ''' </summary>
    Private Sub rbCustomPosition_Checked(sender As Object, e As RoutedEventArgs) Handles rbCustomPosition.Checked
        If Main.Mode <> "Free" Then
            _QRMark.Position = WatermarkPosition.Custom
            ReflectWaterMark()
            EnableDisablePositionControls()
        Else
            rbPresetPosition.IsChecked = True
            Main.ProFeatureLimitation(General.Phrases("203"))
            EnableDisablePositionControls()
        End If
    End Sub

    ''' <summary>
    ''' A single handler serves all nine cells. Position and PrevPosition change only when the
    ''' sender is checked and preset mode is on, but the owner is refreshed in every case.
    ''' </summary>
    Private Sub rbPresetPositionCell_Checked(sender As Object, e As RoutedEventArgs) Handles rbPresetPositionTL.Checked, rbPresetPositionMC.Checked, rbPresetPositionTC.Checked, rbPresetPositionTR.Checked, rbPresetPositionML.Checked, rbPresetPositionMR.Checked, rbPresetPositionBL.Checked, rbPresetPositionBC.Checked, rbPresetPositionBR.Checked
        If Me.IsLoaded Then
            Dim rb As RadioButton = sender
            If rb.IsChecked = True And rbPresetPosition.IsChecked Then
                _QRMark.Position = Convert.ToInt32(rb.Tag)
                PrevPosition = Convert.ToInt32(rb.Tag)
            End If
            ReflectWaterMark()
        End If

    End Sub

    ''' <summary>
    ''' Any non-numeric text is replaced with 0. A decimal is passed through CInt, which rounds to
    ''' the nearest integer with halves going to the even number, so 15.6 becomes 16. Each rewrite
    ''' of Text re-enters this handler with an integer string, and the outer call then stores the
    ''' same value again.
    ''' </summary>
    Private Sub txtLeft_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtLeft.TextChanged
        If Me.IsLoaded Then
            If IsNumeric(txtLeft.Text) Then
                If txtLeft.Text.Contains(".") Then
                    ' We got input like this: 15.3312677562374672765. Let's catch it and convert it to 15
                    txtLeft.Text = CInt(txtLeft.Text)
                End If
            Else
                txtLeft.Text = 0
            End If

            _QRMark.CustomPositionLeft = CInt(txtLeft.Text)
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' Follows the same rules as txtLeft_TextChanged, applied to the top offset.
    ''' </summary>
    Private Sub txtTop_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtTop.TextChanged
        If Me.IsLoaded Then
            If IsNumeric(txtTop.Text) Then
                If txtTop.Text.Contains(".") Then
                    ' We got input like this: 15.3312677562374672765. Let's catch it and convert it to 15
                    txtTop.Text = CInt(txtTop.Text)
                End If
            Else
                txtTop.Text = 0
            End If

            _QRMark.CustomPositionTop = CInt(txtTop.Text)
            ReflectWaterMark()
        End If
    End Sub

    Private Sub QRWindowSettings_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        SetLanguage()
    End Sub

    Private Sub QRWindowSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        EnableDisablePositionControls()
    End Sub

    ''' <summary>
    ''' Only hides the window; every change has already reached the watermark as it was made.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Blank or non-numeric text becomes 0, which re-enters this handler. Width always takes the
    ''' typed number. In percentage mode ResizeWidth takes it divided by 100, so 25 becomes 0.25.
    ''' </summary>
    Private Sub txtWidth_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtWidth.TextChanged
        If Me.IsLoaded Then

            If txtWidth.Text.Trim() = "" Or Not IsNumeric(txtWidth.Text) Then txtWidth.Text = 0

            _QRMark.Width = Convert.ToDouble(txtWidth.Text.Trim)

            If cmbResizeWidthType.SelectedIndex = 1 Then
                _QRMark.ResizeWidth = Convert.ToDouble(txtWidth.Text.Trim) / 100
                _QRMark.ResizeFormat = ResizeType.Percentage
            Else
                _QRMark.Width = Convert.ToDouble(txtWidth.Text.Trim)
                _QRMark.ResizeFormat = ResizeType.Absolute
            End If

            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' Switching to percentage reads the current text as a percent, so a box showing 300 gives a
    ''' ResizeWidth of 3. Switching to absolute keeps the last Width.
    ''' </summary>
    Private Sub cmbResizeWidthType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbResizeWidthType.SelectionChanged
        If Me.IsLoaded Then

            If cmbResizeWidthType.SelectedIndex = 1 Then
                _QRMark.ResizeFormat = ResizeType.Percentage
                _QRMark.ResizeWidth = Convert.ToDouble(txtWidth.Text.Trim) / 100
            Else
                _QRMark.ResizeFormat = ResizeType.Absolute
            End If

            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' Index 1 means a transparent QR background; anything else means white.
    ''' </summary>
    Private Sub cmbQRBackground_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbQRBackground.SelectionChanged
        If Me.IsLoaded Then
            If cmbQRBackground.SelectedIndex = 1 Then
                _QRMark.ShadowColor = Colors.Transparent
            Else
                _QRMark.ShadowColor = Colors.White
            End If
            ReflectWaterMark()
        End If
    End Sub

    ''' <summary>
    ''' LoadEXIFTags attaches this handler to each list item it adds.
    ''' </summary>
    Private Sub ListBoxItem_DoubleClick(sender As Object, e As MouseButtonEventArgs)
        InsertMacro()
    End Sub

    Private Sub btnInsertMacro_Click(sender As Object, e As RoutedEventArgs) Handles btnInsertMacro.Click
        InsertMacro()
    End Sub

    ''' <summary>
    ''' Inserts the selected macro at the caret in txtWatermark, and only outside "Free" mode. Item
    ''' 0 builds its macro in the AutoNumber dialog. Other items use their Tag, and date items go
    ''' through DateFormatSettings, whose Macro replaces the text.
    ''' </summary>
    Private Sub InsertMacro()
        If Main.Mode <> "Free" Then
            If lbMacros.SelectedItems.Count > 0 Then
                Dim macro As String = ""
                Dim selectionStart As Integer
                If lbMacros.SelectedIndex = 0 Then
                    Dim AutoNum As New AutoNumber
                    ' Centres a 300 by 200 box on the primary screen; on a 1920 by 1080 screen
                    ' that gives Left 810 and Top 440.
                    AutoNum.Left = (SystemParameters.PrimaryScreenWidth - 300) / 2
                    AutoNum.Top = (SystemParameters.PrimaryScreenHeight - 200) / 2
                    AutoNum.HorizontalAlignment = HorizontalAlignment.Center
                    AutoNum.VerticalAlignment = VerticalAlignment.Center
                    If AutoNum.ShowDialog AndAlso Not String.IsNullOrEmpty(AutoNum.AutoNumberMacro) Then
                        macro = AutoNum.AutoNumberMacro
                    End If
                Else
                    macro = CType(lbMacros.SelectedItem, ListBoxItem).Tag.ToString
                    Dim tagCode As Integer
                    ' For a tag such as "<<EXIF:123>>", splitting on ":" gives "123>>", and
                    ' removing ">>" leaves 123. If there is no match or the code is not numeric,
                    ' tagCode stays 0.
                    Dim regex As New Regex("<<EXIF:\w*>>")
                    If regex.Matches(macro).Count > 0 And macro.Contains(":") Then
                        Dim tagCodeStr As String = macro.Split(":")(1).Replace(">>", "")
                        If IsNumeric(tagCodeStr) Then tagCode = CInt(tagCodeStr)
                    End If
                    ' The listed tag codes and list positions 5 and 6 open the date-format dialog.
                    ' Those two positions use the same phrase keys, 62 and 63, that SetLanguage
                    ' gives lbiCreateDate and lbiModDate.
                    If tagCode = 306 Or tagCode = 33450 Or tagCode = 36867 Or tagCode = 36868 Or tagCode = 50971 Or lbMacros.SelectedIndex = 5 Or lbMacros.SelectedIndex = 6 Then
                        Dim dfs As New DateFormatSettings
                        ' Nothing compared with an Integer means 0, so this tests whether a tag
                        ' code was parsed.
                        If tagCode <> Nothing Then
                            dfs.ExifTagCode = tagCode
                        Else
                            If lbMacros.SelectedIndex = 5 Then
                                dfs.ExifTagCode = General.Phrases("62")
                            ElseIf lbMacros.SelectedIndex = 6 Then
                                dfs.ExifTagCode = General.Phrases("63")
                            End If
                        End If
                        dfs.ShowDialog()
                        macro = dfs.Macro
                    End If
                End If

                ' Moves the caret past the inserted text, so a caret at 4 plus a 12-character
                ' macro ends at 16. Setting Text already fires txtWatermark_TextChanged, which
                ' copies the text and updates the owner.
                selectionStart = txtWatermark.SelectionStart
                txtWatermark.Text = txtWatermark.Text.Insert(selectionStart, macro)
                txtWatermark.SelectionStart = selectionStart + macro.Length

                ReflectWaterMark()
            End If
        Else
            Main.ProFeatureLimitation(General.Phrases("201"))
        End If
    End Sub

    ''' <summary>
    ''' Keeps the first eleven list items and removes any added earlier. It then adds one item per
    ''' EXIF or IPTC entry read from the preview image's first frame.
    ''' </summary>
    Public Sub LoadEXIFTags()

        While lbMacros.Items.Count > 11
            lbMacros.Items.RemoveAt(11)
        End While

        If Not String.IsNullOrEmpty(General.PreviewImage) Then

            ' BitmapCacheOption.None makes the decoder read from the stream on demand, so the
            ' stream stays open until the metadata has been read and is closed further below.
            Dim fs As New FileStream(General.PreviewImage, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim decoder As BitmapDecoder = BitmapDecoder.Create(fs, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.None)
            Dim metadata As BitmapMetadata = decoder.Frames(0).Metadata
            General.AllMetadataItems.Clear()
            Dim ext = Path.GetExtension(General.PreviewImage).ToLower
            ' Metadata is read only for JPEG and TIFF files, with the extension compared in lower
            ' case.
            If Not IsNothing(metadata) And (ext = ".jpg" Or ext = ".jpeg" Or ext = ".tif" Or ext = ".tiff") Then

                ' Type 1 marks items from the APP1 IFD query and type 2 marks IPTC items; the loop
                ' below uses this to tell EXIF from IPTC. If either query throws, the list keeps
                ' whatever had been captured before the error.
                Try
                    ' Tag in APP1 block of JPEG. Information about the image.
                    General.CaptureMetadata(metadata.GetQuery("/app1/ifd"), "/app1/ifd", 1)
                    ' Tag in APP13 block of JPEG. Where IPTC information resides.
                    General.CaptureMetadata(metadata.GetQuery("/app13/{ushort=0}/{ulonglong=61857348781060}/iptc"), "/app13/{ushort=0}/{ulonglong=61857348781060}/iptc", 2)

                Catch ex As Exception
                    ex.ToString()
                End Try


                If Not IsNothing(General.AllMetadataItems) Then
                    For i As Integer = 0 To General.AllMetadataItems.Count - 1
                        Try
                            If Not IsNothing(General.AllMetadataItems(i)) AndAlso Not String.IsNullOrEmpty(General.AllMetadataItems(i).location) Then
                                ' The code is the text after the last "=", with the final
                                ' character dropped. For example, "/app1/ifd/{ushort=123}" yields
                                ' "123".
                                Dim ind = General.AllMetadataItems(i).location.LastIndexOf("=")
                                If ind > -1 Then ' APP1 and IFD0
                                    Dim tagCode As String = General.AllMetadataItems(i).location.Substring(ind + 1, General.AllMetadataItems(i).location.Length - (ind + 2))
                                    Dim tagName As String = ""
                                    Dim macro As String = ""
                                    Dim lbiHeader As String = ""
                                    ' A type 1 item is listed only if its code is numeric and
                                    ' found in General.ExifTags. Any other type needs a
                                    ' non-numeric name, which becomes an IPTC macro.
                                    If General.AllMetadataItems(i).type = 1 Then ' EXIF & IPTC values in APP1 and IFD0
                                        If IsNumeric(tagCode) Then
                                            If General.ExifTags.ContainsKey(CInt(tagCode)) Then
                                                tagName = General.ExifTags(CInt(tagCode))
                                                macro = "<<EXIF:" & tagCode & ">>"
                                                lbiHeader = General.Phrases("100") & " - " & tagName  ' EXIF
                                            End If
                                        End If
                                    Else
                                        If Not IsNumeric(tagCode) Then
                                            tagName = tagCode
                                            macro = "<<IPTC:" & tagCode & ">>"
                                            lbiHeader = General.Phrases("325") & " - " & tagName ' IPTC
                                        End If
                                    End If
                                    ' Items with no value, or whose value is a nested
                                    ' BitmapMetadata block rather than a plain value, are not
                                    ' listed.
                                    If Not IsNothing(General.AllMetadataItems(i).value) AndAlso Not General.AllMetadataItems(i).value.ToString.StartsWith("System.Windows.Media.Imaging.BitmapMetadata") Then

                                        Dim lbi As New ListBoxItem
                                        lbi.Content = lbiHeader
                                        lbi.Tag = macro
                                        AddHandler lbi.MouseDoubleClick, AddressOf ListBoxItem_DoubleClick
                                        lbMacros.Items.Add(lbi)
                                    End If
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    Next


                End If
            End If
            fs.Close()
        End If

    End Sub

#End Region

End Class
