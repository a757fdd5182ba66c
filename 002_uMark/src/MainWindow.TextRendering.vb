' Builds a styled WPF TextBlock from a watermark's settings and renders a Label holding such a
' TextBlock into a bitmap in which one color becomes transparent. CalculateFontSize turns a
' percentage into a size against the preview image's actual height, width or larger side, and
' GetTextBlock uses it for relative watermarks. Both getImageFromControl overloads set the label's
' text to gray at full opacity, lay the label out and render it at 96 DPI in Pbgra32. One zeroes
' the raw bytes matching a given color into a WriteableBitmap; the other remaps gray through GDI+
' into a System.Drawing.Bitmap. The shared window state they read is ImageActualHeight,
' ImageActualWidth and imgPreview.Tag.
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO.Path
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports System.Windows.Automation.Peers
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports System.Windows.Markup
Imports System.Drawing.Imaging

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' ProportionalResize picks the reference side: 1 is width, 2 is height, 3 is the larger side
    ''' (width on a tie). For example, with height 800 and width 600, mode 3 uses 800. Any other
    ''' value leaves FontSize at its default of 0.
    ''' </summary>
    Public Function CalculateFontSize(ByVal FontPercent As Integer, ProportionalResize As Integer) As Integer
        Dim FontSize As Integer
        If ProportionalResize = 2 Then

            FontSize = CalculateFontFromPixel(ImageActualHeight, FontPercent)

        ElseIf ProportionalResize = 1 Then

            FontSize = CalculateFontFromPixel(ImageActualWidth, FontPercent)
        ElseIf ProportionalResize = 3 Then
            If (ImageActualHeight > ImageActualWidth) Then
                FontSize = CalculateFontFromPixel(ImageActualHeight, FontPercent)
            Else
                FontSize = CalculateFontFromPixel(ImageActualWidth, FontPercent)
            End If
        End If

        Return FontSize
    End Function

    Public Function GetTextBlock(w As Watermark) As System.Windows.Controls.TextBlock
        Dim x As New System.Windows.Controls.TextBlock

        ' Non-relative watermarks use FontSize as an absolute size, while relative ones treat it
        ' as a percentage passed to CalculateFontSize.
        Dim FontSize As Integer = w.FontSize
        If w.IsRelative = True Then
            FontSize = CalculateFontSize(w.FontSize, w.ProportionalResize)
        End If

        ' imgPreview.Tag must hold a value, because calling ToString on Nothing throws; it goes to
        ' ParseMacros together with the watermark text.
        x.Text = ParseMacros(w.Text, imgPreview.Tag.ToString)
        x.FontFamily = New FontFamily(w.FontFamily)
        x.Foreground = New SolidColorBrush(w.TextColor)
        ' A computed size of zero or below falls back to 7 percent of the same reference side.
        If FontSize > 0 Then
            x.FontSize = FontSize
        Else
            x.FontSize = CalculateFontSize(7, w.ProportionalResize)
        End If

        x.TextAlignment = w.TextAlign

        If w.FontBold = True Then
            x.FontWeight = FontWeights.Bold
        End If
        If w.FontItalic = True Then
            x.FontStyle = FontStyles.Italic
        End If
        If w.FontUnderline = True Then
            ' Underline and strikethrough are added independently, so a watermark can show both at
            ' once.
            Dim decoration As New TextDecoration
            decoration.Location = TextDecorationLocation.Underline
            x.TextDecorations.Add(decoration)
        End If
        If w.FontStrikethrough = True Then
            Dim decoration As New TextDecoration
            decoration.Location = TextDecorationLocation.Strikethrough
            x.TextDecorations.Add(decoration)
        End If
        ' The shadow uses a fixed 2-pixel blur and depth, and only its color comes from the
        ' watermark.
        If w.Shadow = True Then
            Dim dropShadow As New DropShadowEffect
            dropShadow.BlurRadius = 2.0
            dropShadow.ShadowDepth = 2.0
            dropShadow.Color = w.ShadowColor

            x.Effect = dropShadow
        End If
        ' Measuring against unbounded space fills DesiredSize with the text's natural width and
        ' height, so callers can position the block before it is arranged.
        x.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))

        Return x
    End Function

    ''' <summary>
    ''' Arranges the label at its current ActualWidth and ActualHeight, so the label must already
    ''' have been laid out for the capture to have a size.
    ''' </summary>
    Private Function getImageFromControl(ByVal controlToConvert As System.Windows.Controls.Label, ByVal RemoveColor As Color) As System.Windows.Media.Imaging.WriteableBitmap

        ' ------------------------------------------------------
        ' let control finalize its layout then capture the image
        ' ------------------------------------------------------
        CType(controlToConvert.Content, System.Windows.Controls.TextBlock).Foreground = New SolidColorBrush(Colors.Gray)
        controlToConvert.Opacity = 1

        ' Parent geometry  
        Dim controlSize = New Size(controlToConvert.ActualWidth, controlToConvert.ActualHeight)
        ' Measure and arrange the parent
        controlToConvert.Measure(controlSize)
        controlToConvert.Arrange(New Rect(controlSize))
        ' ------------------------------------------------------
        ' render it to bitmap based on its actual size
        ' ------------------------------------------------------
        Dim Bitmap As RenderTargetBitmap
        Bitmap = New RenderTargetBitmap(
              CInt(controlSize.Width),
              CInt(controlSize.Height),
              96,
              96,
              PixelFormats.Pbgra32)

        Bitmap.Render(controlToConvert)

        ' -----------------------------------------------------
        ' copy its pixels into a byte array
        ' -----------------------------------------------------
        ' stride = (width) x (bytes per pixel)
        ' ------------------------------------------
        Dim stride As Double = Bitmap.PixelWidth * (Bitmap.Format.BitsPerPixel / 8)
        ' Pbgra32 has 32 bits per pixel, so stride is width times 4. For example, 200 by 50 pixels
        ' gives a stride of 800 and an arraySize of 40000.
        Dim arraySize As Double = Bitmap.PixelHeight * stride

        ' A VB array bound is the upper index, so the array holds arraySize plus one bytes;
        ' CopyPixels fills only the first arraySize.
        Dim pixels() As Byte = New Byte(CType(arraySize, Integer)) {}

        Bitmap.CopyPixels(New Int32Rect(0, 0, Bitmap.PixelWidth, Bitmap.PixelHeight),
              pixels, CType(stride, Integer), 0)
        For i As Integer = 0 To CInt(arraySize - 1) Step 4
            ' Pbgra32 stores each pixel as B, G, R, A, so i is blue, i+1 green and i+2 red. Alpha
            ' is not compared, and since the color values are premultiplied, partly transparent
            ' edge pixels usually carry scaled values that do not match.
            If ((pixels(i + 2) = RemoveColor.R) And (RemoveColor.G = pixels(i + 1)) And (RemoveColor.B = pixels(i))) Then
                ' Setting all four bytes to zero gives fully transparent black, which is valid
                ' premultiplied data.
                pixels(i) = 0
                pixels(i + 1) = 0
                pixels(i + 2) = 0
                pixels(i + 3) = 0
            End If
        Next



        ' The new bitmap copies the render's size, DPI and format, so the stride computed above
        ' still fits the edited bytes.
        Dim WBitmap As New WriteableBitmap(Bitmap.PixelWidth, Bitmap.PixelHeight, Bitmap.DpiX, Bitmap.DpiY, Bitmap.Format, Nothing)
        WBitmap.WritePixels(New Int32Rect(0, 0, Bitmap.PixelWidth, Bitmap.PixelHeight), pixels, CType(stride, Integer), 0)

        Bitmap.Clear()
        Bitmap = Nothing

        Return WBitmap
    End Function


    ''' <summary>
    ''' Renders 10 pixels beyond the label's Width and Height, so these must be explicit numbers;
    ''' any failure inside the Try, including converting an unset size, returns Nothing.
    ''' </summary>
    Private Function getImageFromControl(ByVal controlToConvert As System.Windows.Controls.Label) As System.Drawing.Bitmap
        Dim NewBitmap As System.Drawing.Bitmap

        'http://gallery.technet.microsoft.com/How-to-implement-3e4eb194

        'http://stackoverflow.com/questions/2598716/changing-background-color-of-uielement 

        Try


            CType(controlToConvert.Content, System.Windows.Controls.TextBlock).Foreground = New SolidColorBrush(Colors.Gray)
            controlToConvert.Opacity = 1
            controlToConvert.Visibility = Windows.Visibility.Visible
            Dim renderSize = New Size(controlToConvert.Width + 10, controlToConvert.Height + 10)
            ' --let control finalize its layout then capture ----------------
            controlToConvert.Measure(renderSize)
            controlToConvert.Arrange(New Rect(renderSize))

            ' ---render it to bitmap based on its actual size--------
            Dim Bitmap As New RenderTargetBitmap(
                 CType(renderSize.Width, Integer),
                 CType(renderSize.Height, Integer),
                 96,
                 96,
                 PixelFormats.Pbgra32)
            Bitmap.Render(controlToConvert)

            ' ----convert to bitmapsource to bitmap-------------------
            Dim newFrame = BitmapFrame.Create(Bitmap)
            ' Encoding to PNG in memory lets GDI+ load the WPF render through a stream.
            Dim newEncoder = New PngBitmapEncoder()
            newEncoder.Frames.Add(newFrame)
            Using ms As New System.IO.MemoryStream
                newEncoder.Save(ms)
                Bitmap = Nothing
                NewBitmap = New System.Drawing.Bitmap(ms)

                ' A blank bitmap of the same size is the target, so drawing through the remap
                ' leaves only the recolored result.
                Using TransparentBitmap = New System.Drawing.Bitmap(NewBitmap.Width, NewBitmap.Height)

                    Using G As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(TransparentBitmap)
                        Using ImageAttributes As New ImageAttributes()

                            'make any color transparent
                            Dim remapEntry As New ColorMap()
                            ' GDI+ Gray and WPF Colors.Gray are both RGB 128,128,128, so fully
                            ' covered text pixels become transparent while antialiased edges keep
                            ' their blended colors.
                            remapEntry.OldColor = System.Drawing.Color.Gray
                            remapEntry.NewColor = System.Drawing.Color.FromArgb(0, 0, 0, 0)
                            Dim remapTable() As ColorMap = {remapEntry}

                            ImageAttributes.SetRemapTable(remapTable)

                            Dim rect As System.Drawing.Rectangle = New System.Drawing.Rectangle(0, 0, TransparentBitmap.Width, TransparentBitmap.Height)

                            G.DrawImage(NewBitmap, rect, 0, 0, NewBitmap.Width, NewBitmap.Height, System.Drawing.GraphicsUnit.Pixel, ImageAttributes)
                            ' The clone is made while the stream and TransparentBitmap are still
                            ' open, so the returned bitmap stays usable after the Using blocks
                            ' dispose them.
                            NewBitmap.Dispose()

                            ' ---clone the bitmap as the end result---
                            ' ---so that it could be placed on top of the image without hiding it---
                            'https://groups.google.com/forum/#!topic/microsoft.public.windows.winforms.graphics.gdiplus/tPf8GTqEKas
                            NewBitmap = CType(TransparentBitmap.Clone, System.Drawing.Bitmap)


                            remapEntry = Nothing
                            remapTable = Nothing
                            ' ---clear all-------------------------------------------
                            Bitmap = Nothing
                            renderSize = Nothing
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Errors are swallowed, so callers must check for Nothing rather than expect an
            ' exception.
            NewBitmap = Nothing
        End Try
        Return NewBitmap
    End Function


End Class
