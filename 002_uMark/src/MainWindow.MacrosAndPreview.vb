' Expands text macros against an image file, opens the settings dialog that matches a watermark,
' switches the preview between actual size, fit-to-window and 10% zoom steps, accepts dropped
' image files, and turns a rendered grid into a resized bitmap and an encoder for saving.
' ParseMacros reads the file's name, dates, pixel size, DPI, EXIF and IPTC data, and uses
' CurrentImage and lstImages to number images in a batch. The zoom and fit methods share the
' Viewbox1 and ScrollViewer1 settings, and FullSize and FitScreen do nothing while
' WaterMarkInProgress is set. getImageFromControl captures a grid at its on-screen size and calls
' CreateResizedImage when the requested size differs, while GetImageEncoder picks the output
' format from the file extension.
Imports System.Globalization
Imports System.IO
Imports System.IO.Packaging
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports uMark.Main

Partial Public Class MainWindow
    Inherits System.Windows.Window


#Region "Macro"

    ''' <summary>
    ''' Expands the macros in Text for the image at ImgPath and returns the result. Fixed macros are
    ''' swapped first, then the bracketed date forms, then EXIF, IPTC and finally auto-numbers. Each
    ''' pass uses String.Replace, so every copy of a matched macro is replaced at once, and later
    ''' matches of the same text find nothing left to change.
    ''' </summary>
    Private Function ParseMacros(ByVal Text As String, ByVal ImgPath As String) As String
        Dim MacroRegex As New Regex("<<(.+?)>>")
        ' Text with no <<...>> pair returns untouched, so the file is never opened or decoded for
        ' plain text.
        If MacroRegex.Matches(Text).Count = 0 Then
            Return Text
        End If
        Text = Text.Replace("<<IMGNAME>>", IO.Path.GetFileNameWithoutExtension(ImgPath))
        Text = Text.Replace("<<IMGNAMEEXT>>", IO.Path.GetFileName(ImgPath))

        ' Only the last part of the image's directory is used, so C:\a\b\pic.jpg gives b.
        Text = Text.Replace("<<FOLDER>>", New IO.DirectoryInfo(IO.Path.GetDirectoryName(ImgPath)).Name)
        Text = Text.Replace("<<IMGNAME>>", IO.Path.GetFileNameWithoutExtension(ImgPath))
        Text = Text.Replace("<<FULLPATH>>", ImgPath)

        Dim fInfo As New FileInfo(ImgPath)

        ' Plain date macros use the short date format of the current thread's culture, while the
        ' bracketed forms below can choose their own format.
        Text = Text.Replace("<<CREATEDATE>>", fInfo.CreationTime.ToShortDateString)
        Text = Text.Replace("<<MODDATE>>", fInfo.LastWriteTime.ToShortDateString)

        ' The image is decoded only to read its pixel size and DPI. OnLoad caching reads the whole
        ' file during EndInit, and IgnoreColorProfile skips colour profile handling, which does
        ' not change these values.
        Dim bmp As New BitmapImage
        bmp.BeginInit()
        Dim uri As New Uri(ImgPath)
        bmp.UriSource = uri
        bmp.CreateOptions = BitmapCreateOptions.IgnoreColorProfile
        bmp.CacheOption = BitmapCacheOption.OnLoad
        bmp.EndInit()
        ' The Integer and Double values are converted to strings implicitly in the Replace call.
        Text = Text.Replace("<<IMGWIDTH>>", bmp.PixelWidth)
        Text = Text.Replace("<<IMGHEIGHT>>", bmp.PixelHeight)
        Text = Text.Replace("<<IMGDPIX>>", bmp.DpiX)
        Text = Text.Replace("<<IMGDPIY>>", bmp.DpiY)
        bmp = Nothing

        ' Handles forms such as <<CREATEDATE[dd MMM yyyy]>>. The text between the brackets is
        ' trimmed and passed to GetDateFormatFromMacro. A non-empty result is used as the format
        ' string with the date settings of General.LangCulture, and an empty result falls back to
        ' the short date.
        Dim rCreateDateAuto As New Regex("<<CREATEDATE\[(.*?)\]>>")
        Dim CreateDateMatchCollection = rCreateDateAuto.Matches(Text)
        If CreateDateMatchCollection.Count > 0 Then
            For Each m As Match In CreateDateMatchCollection
                Dim custDateFormat As String = m.Value.Replace("<<CREATEDATE[", "").Replace("]>>", "")

                custDateFormat = GetDateFormatFromMacro(custDateFormat.Trim)
                If Not String.IsNullOrEmpty(custDateFormat) Then
                    Text = Text.Replace(m.Value, fInfo.CreationTime.ToString(custDateFormat, CultureInfo.GetCultureInfo(General.LangCulture).DateTimeFormat))
                Else
                    Text = Text.Replace(m.Value, fInfo.CreationTime.ToShortDateString)
                End If
            Next
        End If
        CreateDateMatchCollection = Nothing


        ' Uses the same scheme as the creation date, applied to the file's last write time.
        Dim rModDateCustom As New Regex("<<MODDATE\[(.*?)\]>>")
        Dim ModDateMatchCollection = rModDateCustom.Matches(Text)
        If ModDateMatchCollection.Count > 0 Then
            For Each m As Match In ModDateMatchCollection
                Dim custDateFormat As String = m.Value.Replace("<<MODDATE[", "").Replace("]>>", "")
                custDateFormat = GetDateFormatFromMacro(custDateFormat.Trim)
                If Not String.IsNullOrEmpty(custDateFormat) Then
                    Text = Text.Replace(m.Value, fInfo.LastWriteTime.ToString(custDateFormat, CultureInfo.GetCultureInfo(General.LangCulture).DateTimeFormat))
                Else
                    Text = Text.Replace(m.Value, fInfo.LastWriteTime.ToShortDateString)
                End If
            Next
        End If
        ModDateMatchCollection = Nothing


        ' Uses the same scheme again, applied to the current date and time at the moment of
        ' expansion.
        Dim rTodayDateCustom As New Regex("<<TODAYDATE\[(.*?)\]>>")
        Dim TodayDateMatchCollection = rTodayDateCustom.Matches(Text)
        If TodayDateMatchCollection.Count > 0 Then
            For Each m As Match In TodayDateMatchCollection
                Dim custDateFormat As String = m.Value.Replace("<<TODAYDATE[", "").Replace("]>>", "")
                custDateFormat = GetDateFormatFromMacro(custDateFormat.Trim)
                If Not String.IsNullOrEmpty(custDateFormat) Then
                    Text = Text.Replace(m.Value, Date.Now.ToString(custDateFormat, CultureInfo.GetCultureInfo(General.LangCulture).DateTimeFormat))
                Else
                    Text = Text.Replace(m.Value, Date.Now.ToShortDateString)
                End If
            Next
        End If
        TodayDateMatchCollection = Nothing
        fInfo = Nothing

        ' An EXIF macro has the form <<EXIF:tag>> or <<EXIF:tag[element]>>, where tag is a number
        ' or a name.
        Dim rEXIF As New Regex("<<EXIF:(.*?)>>")
        Dim EXIFMatchCollection = rEXIF.Matches(Text)
        If EXIFMatchCollection.Count > 0 Then
            For Each m As Match In EXIFMatchCollection
                Dim EXIFText As String = m.Value.Replace("<<EXIF:", "").Replace(">>", "")

                ' Regex.Split keeps the captured group, so "Name[x]" splits into "Name", "x" and
                ' an empty string. el(0) is the tag part, and the first match, stripped of its
                ' brackets, gives element "x". Without brackets, el(0) is the whole text and
                ' element stays empty.
                Dim rElement As New Regex("\[(.*?)\]")
                Dim el As String() = rElement.Split(EXIFText)
                Dim mElement As MatchCollection = rElement.Matches(EXIFText)
                If el.Count > 0 Then
                    EXIFText = el(0)
                End If

                Dim element As String = ""
                If mElement.Count > 0 Then
                    element = mElement(0).Value.Replace("[", "").Replace("]", "")
                End If

                Dim exifcode As Integer
                ' A numeric tag is used as the code directly. A name is looked up among the values
                ' of General.ExifTags, and the key of the first matching entry becomes the code. A
                ' tag that is neither is removed from the text.
                If IsNumeric(EXIFText) Then
                    exifcode = CInt(EXIFText)
                ElseIf General.ExifTags.ContainsValue(EXIFText) Then
                    Dim exdict As KeyValuePair(Of Integer, String) = General.ExifTags.Where(Function(kvp) kvp.Value = EXIFText).ElementAtOrDefault(0)
                    exifcode = exdict.Key

                Else
                    'EXIF SYNTAX ERROR,CLEAR MACRO CODE
                    Text = Text.Replace(m.Value, "")
                    Continue For
                End If
                ' The value read for the code and element is passed through GetExifValueFromCode
                ' before it replaces the macro.
                Text = Text.Replace(m.Value, General.GetExifValueFromCode(exifcode, General.GetEXIFValue(exifcode, ImgPath, element)))
            Next
        End If
        EXIFMatchCollection = Nothing

        ' IPTC macros use the same tag[element] syntax, but the tag text goes to
        ' General.GetIPTCValue without any lookup or check.
        Dim rIPTC As New Regex("<<IPTC:(.*?)>>")
        Dim IPTCMatchCollection = rIPTC.Matches(Text)
        If IPTCMatchCollection.Count > 0 Then
            For Each m As Match In IPTCMatchCollection
                Dim IPTCText As String = m.Value.Replace("<<IPTC:", "").Replace(">>", "")
                Dim rElement As New Regex("\[(.*?)\]")
                Dim el As String() = rElement.Split(IPTCText)
                Dim mElement As MatchCollection = rElement.Matches(IPTCText)
                If el.Count > 0 Then
                    IPTCText = el(0)
                End If
                Dim element As String = ""
                If mElement.Count > 0 Then
                    element = mElement(0).Value.Replace("[", "").Replace("]", "")
                End If
                mElement = Nothing
                el = Nothing
                Text = Text.Replace(m.Value, General.GetIPTCValue(IPTCText, ImgPath, element))
            Next
        End If
        IPTCMatchCollection = Nothing

        ' Matches <<AUTO:start>> or <<AUTO:start+step>>, where start may begin with # characters,
        ' as in <<AUTO:##5+2>>.
        Dim rAutoNumber As New Regex("<<AUTO:\#*\d+(\+\d+)?>>")
        Dim AutoNumberMatchCollection = rAutoNumber.Matches(Text)
        For Each m As Match In AutoNumberMatchCollection
            ' For <<AUTO:##5+2>>, the text after the colon is "##5+2>>". Dropping >> and turning
            ' each # into 0 gives "005+2", which splits into start "005" and step "2".
            Dim autonumberText = m.Value.Split(":")(1).Replace(">>", "").Replace("#", "0").Split("+")
            Dim autonumberStart As String = autonumberText(0)
            Dim autonumberIncrement As Integer = 1
            ' Without a numeric step, each image advances the number by 1.
            If autonumberText.Length = 2 AndAlso IsNumeric(autonumberText(1)) Then
                autonumberIncrement = CInt(autonumberText(1))
            End If
            ' The number depends on the image's position in the list. With start 005, step 2 and
            ' CurrentImage 3, it is 5 + 3 * 2 = 11, and AdjustLength receives 11 with the length 3
            ' of the start text.
            Dim AutoNumberCalc As Integer = CInt(autonumberStart) + (CurrentImage * autonumberIncrement)
            Text = Text.Replace(m.Value, AdjustLength(AutoNumberCalc, autonumberStart.Length))
            ' The final computed number is stored as LastAutoNumber under the current user's
            ' registry key only while a watermark run is in progress and the last list item is
            ' being processed.
            If CurrentImage = lstImages.Items.Count - 1 AndAlso WaterMarkInProgress Then
                Main.SetRegValue(Microsoft.Win32.Registry.CurrentUser, "Software\Landaren\uMark", "LastAutoNumber", AutoNumberCalc)
            End If
        Next
        AutoNumberMatchCollection = Nothing
        Return Text
    End Function

#End Region

#Region "Watermarks"

    ''' <summary>
    ''' Delete removes the selected watermark. Enter opens it for editing unless the selected item's
    ''' Tag holds a Filter, and Filter items are never opened here.
    ''' </summary>
    Private Sub lvWatermarks_KeyDown(sender As Object, e As KeyEventArgs) Handles lvWatermarks.KeyDown
        If e.Key = System.Windows.Input.Key.Delete Then
            RemoveSelectedWatermark()
        ElseIf e.Key = System.Windows.Input.Key.Enter Then
            'edit watermark
            If lvWatermarks.SelectedItem IsNot Nothing AndAlso lvWatermarks.SelectedItem.Tag IsNot Nothing Then
                If Not lvWatermarks.SelectedItem.Tag.GetType Is GetType(Filter) Then
                    EditWatermark()
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Double-click applies the same rule as Enter.
    ''' </summary>
    Private Sub lvWatermarks_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvWatermarks.MouseDoubleClick
        If lvWatermarks.SelectedItem IsNot Nothing AndAlso lvWatermarks.SelectedItem.Tag IsNot Nothing Then
            If Not lvWatermarks.SelectedItem.Tag.GetType Is GetType(Filter) Then
                EditWatermark()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Edits wmrk, or the selected list item's Tag when none is passed. Nothing happens unless
    ''' imgPreview.Tag is set, because its text becomes General.PreviewImage. Shapes and QR codes
    ''' get their own dialogs, and every other type goes to the general settings window, which also
    ''' receives the preview canvas size.
    ''' </summary>
    Private Sub EditWatermark(Optional wmrk As Watermark = Nothing)
        If wmrk Is Nothing AndAlso lvWatermarks.SelectedIndex > -1 Then
            wmrk = CType(lvWatermarks.SelectedItem, ListViewItem).Tag
        End If
        If wmrk IsNot Nothing And imgPreview.Tag IsNot Nothing Then
            General.PreviewImage = imgPreview.Tag.ToString


            If wmrk.Type = WatermarkType.Shape Then
                ShapeSettings.Instance.WShape = wmrk
                ShapeSettings.Instance.Owner = Me
                ShapeSettings.Instance.ShowDialog()
            ElseIf wmrk.Type = WatermarkType.QRCode Then
                QRWindowSettings.Instance.WQRMark = wmrk
                ' EXIF tags are loaded before the QR dialog opens, and for the general window only
                ' when the watermark is text.
                QRWindowSettings.Instance.LoadEXIFTags()
                QRWindowSettings.Instance.Owner = Me
                QRWindowSettings.Instance.ShowDialog()
            Else
                WatermarkSettingsWindow.Instance.PreviewImageWidth = CanvasPreview.ActualWidth
                WatermarkSettingsWindow.Instance.PreviewImageHeight = CanvasPreview.ActualHeight
                WatermarkSettingsWindow.Instance.WMark = wmrk

                If wmrk.Type = WatermarkType.Text Then
                    WatermarkSettingsWindow.Instance.LoadEXIFTags()
                End If
                WatermarkSettingsWindow.Instance.Owner = (Me)
                WatermarkSettingsWindow.Instance.ShowDialog()
            End If

            ' ShowDialog blocks until the dialog closes, so this runs on wmrk only after editing
            ' is finished.
            RemoveEmptyWaterMarks(wmrk)
        End If
    End Sub


#End Region

#Region "Preview"

    ''' <summary>
    ''' Shows the image at its actual size. NaN width and height let the Viewbox size to its
    ''' content, Stretch None keeps the content unscaled, and automatic scroll bars let the user
    ''' pan.
    ''' </summary>
    Private Sub FullSize()
        If Not WaterMarkInProgress Then
            FitScreenMode = False
            Viewbox1.Width = Double.NaN
            Viewbox1.Height = Double.NaN
            Viewbox1.Stretch = Stretch.None
            ScrollViewer1.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
            ScrollViewer1.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        End If
    End Sub

    Private Sub btnFullSize_Click(sender As Object, e As RoutedEventArgs) Handles btnFullSize.Click, mniActualSize.Click
        FullSize()
    End Sub

    ''' <summary>
    ''' Fits the image to the visible area. With scroll bars disabled, the ScrollViewer gives the
    ''' Viewbox only the space it can show, and Uniform stretch scales the content into it while
    ''' keeping the aspect ratio.
    ''' </summary>
    Private Sub FitScreen()
        If Not WaterMarkInProgress Then
            FitScreenMode = True
            Viewbox1.Width = Double.NaN
            Viewbox1.Height = Double.NaN
            Viewbox1.Stretch = Stretch.Uniform
            ScrollViewer1.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
            ScrollViewer1.VerticalScrollBarVisibility = ScrollBarVisibility.Disabled
        End If
    End Sub


    Private Sub btnFitScreen_Click(sender As Object, e As RoutedEventArgs) Handles btnFitScreen.Click, mniFitScreen.Click
        FitScreen()
    End Sub

    ''' <summary>
    ''' Zooms in by 10% of the current rendered width, so 500 becomes 500 + 50 = 550. An explicit
    ''' width with Uniform stretch makes the height follow the aspect ratio, and the scroll bars
    ''' appear once the content outgrows the view.
    ''' </summary>
    Private Sub btnZoomIn_Click(sender As Object, e As RoutedEventArgs) Handles btnZoomIn.Click, mniZoomIn.Click
        Dim curWidth As Integer = Viewbox1.ActualWidth
        ' The sum is a Double and is rounded back to an Integer on assignment.
        curWidth += (curWidth * 10 / 100)
        Viewbox1.Stretch = Stretch.Uniform
        Viewbox1.Width = curWidth
        ScrollViewer1.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
        ScrollViewer1.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
    End Sub

    ''' <summary>
    ''' Zooms out by 10% of the current width, so 500 becomes 450. Steps shrink by a tenth of the
    ''' current size, so 550 goes to 495 rather than back to 500.
    ''' </summary>
    Private Sub btnZoomOut_Click(sender As Object, e As RoutedEventArgs) Handles btnZoomOut.Click, mniZoomout.Click
        Dim curWidth As Integer = Viewbox1.ActualWidth
        curWidth -= (curWidth * 10 / 100)
        Viewbox1.Stretch = Stretch.Uniform
        Viewbox1.Width = curWidth
        ScrollViewer1.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
        ScrollViewer1.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
    End Sub

#End Region

#Region "imageList"

    ''' <summary>
    ''' Adds each dropped file that passes IsValidImage. It then selects the first item if the list
    ''' has items but no selection. Any exception is logged and the rest of the drop is skipped.
    ''' </summary>
    Private Sub Window_Drop(sender As Object, e As DragEventArgs) Handles Me.Drop
        Try
            If e.Data.GetDataPresent(DataFormats.FileDrop, True) Then
                ImageAmountMsg = False
                Dim filenames As String() = e.Data.GetData(DataFormats.FileDrop, True)
                For Each filename As String In filenames
                    If IsValidImage(filename) Then
                        AddImageToList(filename)
                    End If
                Next
                If lstImages.HasItems = True And lstImages.SelectedIndex = -1 Then
                    lstImages.SelectedIndex = 0
                End If
            End If
        Catch ex As Exception
            Main.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Accepts an existing file whose extension, without the dot and in upper case, is one of the
    ''' listed types, so photo.Jpg passes. With no extension, Remove throws, and the exception is
    ''' logged and False returned, as for any other failure.
    ''' </summary>
    Private Function IsValidImage(ByVal FileName As String) As Boolean
        Try
            If IO.File.Exists(FileName) Then
                Dim ValidExtensions As New List(Of String)
                ValidExtensions.Add("JPG")
                ValidExtensions.Add("JPEG")
                ValidExtensions.Add("PNG")
                ValidExtensions.Add("BMP")
                ValidExtensions.Add("GIF")
                ValidExtensions.Add("TIF")
                ValidExtensions.Add("TIFF")
                Dim FileExt As String = IO.Path.GetExtension(FileName).Remove(0, 1).ToUpper
                If ValidExtensions.Contains(FileExt) Then
                    Return True
                End If
            End If
        Catch ex As Exception
            Main.LogError(ex)
        End Try
        Return False
    End Function
#End Region

#Region "Bitmaps"


    ''' <summary>
    ''' Renders a grid into a 96 DPI Pbgra32 bitmap at the grid's current on-screen size, then
    ''' scales it when that size differs from Width by Height. Errors are logged and Nothing is
    ''' returned, so callers must check the result.
    ''' </summary>
    Private Function getImageFromControl(ByVal controlToConvert As Grid, ByVal Extension As String, ByVal Quality As Integer, ByVal OriginalFile As String, Width As Integer, Height As Integer) As RenderTargetBitmap
        Try

            Dim size As New Size(controlToConvert.ActualWidth, controlToConvert.ActualHeight)
            ' Measure and Arrange at the current size lay the grid out before it is drawn.
            controlToConvert.Measure(size)
            controlToConvert.Arrange(New Rect(size))
            Dim renderBitmap As New RenderTargetBitmap(size.Width, size.Height, 96, 96, PixelFormats.Pbgra32)

            Dim visual As New DrawingVisual

            Using dc = visual.RenderOpen

                ' Drawing through a VisualBrush into a separate DrawingVisual places the grid at
                ' the bitmap's origin, wherever it sits in the window.
                Dim gridBrush As New VisualBrush(controlToConvert)
                dc.DrawRectangle(gridBrush, Nothing, New Rect(New Point(), size))
            End Using
            renderBitmap.Render(visual)
            visual = Nothing

            ' A difference in either dimension triggers the resize, so a 640 by 480 preview
            ' requested at 1600 by 1200 is scaled up here.
            If controlToConvert.ActualWidth <> Width Or controlToConvert.ActualHeight <> Height Then
                renderBitmap = CreateResizedImage(renderBitmap, Width, Height)
            End If

            Return (renderBitmap)

        Catch ex As Exception
            Main.LogError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-frame encoder for the extension, compared case-insensitively. JPEG takes
    ''' Quality as its quality level, GIF uses the transparent web palette, and an unrecognised
    ''' extension falls back to BMP.
    ''' </summary>
    Private Function GetImageEncoder(ByVal Extension As String, ByVal Quality As Double, ByVal renderBitmap As BitmapSource) As BitmapEncoder
        Dim imageEncoder As BitmapEncoder = Nothing
        Select Case Extension.ToLower
            Case ".jpeg", ".jpg"
                imageEncoder = New JpegBitmapEncoder With {.QualityLevel = Quality}
                imageEncoder.Frames.Add(BitmapFrame.Create(renderBitmap))
            Case ".png"
                imageEncoder = New PngBitmapEncoder
                imageEncoder.Frames.Add(BitmapFrame.Create(renderBitmap))
            Case ".gif"
                imageEncoder = New GifBitmapEncoder
                imageEncoder.Palette = BitmapPalettes.WebPaletteTransparent
                imageEncoder.Frames.Add(BitmapFrame.Create(renderBitmap))
            Case ".bmp"
                imageEncoder = New BmpBitmapEncoder
                imageEncoder.Frames.Add(BitmapFrame.Create(renderBitmap))
            Case ".tif"
                imageEncoder = New TiffBitmapEncoder
                imageEncoder.Frames.Add(BitmapFrame.Create(renderBitmap))
            Case ".tiff"
                imageEncoder = New TiffBitmapEncoder
                imageEncoder.Frames.Add(BitmapFrame.Create(renderBitmap))
            Case Else
                imageEncoder = New BmpBitmapEncoder
                imageEncoder.Frames.Add(BitmapFrame.Create(renderBitmap))
        End Select
        Return imageEncoder
    End Function


    ''' <summary>
    ''' Draws source stretched into a width by height rectangle with high-quality scaling and
    ''' renders it to a new 96 DPI bitmap. The aspect ratio is not kept, so callers must pass
    ''' matching proportions to avoid distortion. Errors are logged and Nothing is returned.
    ''' </summary>
    Private Function CreateResizedImage(ByVal source As ImageSource, ByVal width As Integer, ByVal height As Integer) As ImageSource
        Try
        Dim rect As New Rect(0, 0, width, height)

        Dim group As New DrawingGroup()
        RenderOptions.SetBitmapScalingMode(group, BitmapScalingMode.HighQuality)
        group.Children.Add(New ImageDrawing(source, New Rect(0, 0, width, height)))

        Dim drawingVisual As New DrawingVisual()
        Using drawingContext = drawingVisual.RenderOpen()
            drawingContext.DrawDrawing(group)
        End Using

        Dim resizedImage As New RenderTargetBitmap(
            CInt(rect.Width), CInt(rect.Height),
            96, 96, PixelFormats.[Default])
        resizedImage.Render(drawingVisual)
        group = Nothing
        drawingVisual = Nothing
        Return resizedImage
        Catch ex As Exception
            Main.LogError(ex)
            Return Nothing
        End Try
    End Function
#End Region

End Class
