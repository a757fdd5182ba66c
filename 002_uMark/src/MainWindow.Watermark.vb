' Builds the live preview of one watermark by turning a Watermark's settings into the content,
' size, effects, opacity, margin and alignment of the matching Label on the preview canvas. Text
' without an effect becomes a WPF TextBlock. Outline, glow and 3D effects are drawn as GDI+
' bitmaps by FilterEffects and turned into a BitmapSource through an HBITMAP, while embossing uses
' two WPF drop shadows. Image watermarks are loaded from disk, optionally recoloured for
' transparency and grayscale, then sized from the resize settings, which writes Width, Height or
' ResizeWidth back into the Watermark. When tiling is on, the finished content becomes the Visual
' of a tiled VisualBrush that fills the preview area, and drag handlers are removed; otherwise
' they are attached unless Main.Mode is "Free".
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Does nothing when no canvas label has w.LabelName. The watermark is stored in the label's
    ''' Tag, and the label is made visible first; the IsEnabled setting near the end can hide it
    ''' again.
    ''' </summary>
    Public Sub MakeWatermark(w As Watermark)
        ' Unrotated size of the content built below; only the tiling branch reads it, to size one
        ' tile.
        Dim actualSize As System.Windows.Size
        Dim lbl As Controls.Label = FindLabel(w.LabelName)
        If lbl IsNot Nothing Then
            lbl.Tag = w
            lbl.Visibility = Visibility.Visible
            ' Zero padding keeps the label's size equal to its content, which the tile size
            ' calculation assumes.
            lbl.Padding = New Thickness(0)
            Dim rotatedHeight As Double, rotatedWidth As Double, angle As Double
            If w.Type = WatermarkType.Text Then
                Dim labelText As String = ""
                ' No effect: the text is a WPF TextBlock, rotated through LayoutTransform so
                ' layout sees the rotated bounds rather than a render-only turn.
                If w.TextEffect = TextEffect.None Then
                    Dim tb As TextBlock = GetTextBlock(w)
                    labelText = tb.Text
                    '-- Rotate text if required 
                    If w.Rotation > 0 Then
                        tb.LayoutTransform = New RotateTransform(w.Rotation)
                    End If
                    ' Read after the transform is set, so it reflects whatever measure the
                    ' TextBlock last had.
                    actualSize = tb.DesiredSize
                    ' NaN means auto, so the label takes the size of whatever content it gets.
                    lbl.Width = Double.NaN
                    lbl.Height = Double.NaN
                    lbl.Content = tb
                Else
                    Dim textSize As Integer = w.FontSize
                    ' Relative sizes are recomputed from the stored size and the proportional
                    ' resize mode before any bitmap is drawn.
                    If w.IsRelative Then textSize = CalculateFontSize(w.FontSize, w.ProportionalResize)
                    labelText = ParseMacros(w.Text, Me.imgPreview.Tag.ToString())
                    ' Text that is blank after macro expansion collapses the label and returns
                    ' before opacity, margin, position and the enabled state are applied.
                    If String.IsNullOrEmpty(labelText.Trim()) Then
                        lbl.Visibility = Visibility.Collapsed
                        Exit Sub
                    End If
                    Dim embossTextBlock As TextBlock = Nothing
                    ' Maps WPF alignment onto GDI+ StringFormat; any other value, such as Justify,
                    ' keeps the StringFormat default.
                    Dim strFormat As New StringFormat
                    If w.TextAlign = System.Windows.TextAlignment.Left Then
                        strFormat.Alignment = StringAlignment.Near
                    ElseIf w.TextAlign = System.Windows.TextAlignment.Center Then
                        strFormat.Alignment = StringAlignment.Center
                    ElseIf w.TextAlign = System.Windows.TextAlignment.Right Then
                        strFormat.Alignment = StringAlignment.Far
                    End If
                    ' textStyle starts as Regular (zero). If the family has no Regular face, Bold
                    ' or else Italic is chosen so the Font constructor gets a style it can build.
                    ' Each requested flag is then OR-ed in only when the family supports it, so a
                    ' family with only Bold ignores an Italic request.
                    Dim textStyle As System.Drawing.FontStyle
                    Using family As New System.Drawing.FontFamily(w.FontFamily)
                        Dim fs As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular
                        If Not family.IsStyleAvailable(fs) Then
                            If family.IsStyleAvailable(System.Drawing.FontStyle.Bold) Then
                                textStyle = System.Drawing.FontStyle.Bold
                            ElseIf family.IsStyleAvailable(System.Drawing.FontStyle.Italic) Then
                                textStyle = System.Drawing.FontStyle.Italic
                            End If
                        End If
                        If w.FontBold And family.IsStyleAvailable(System.Drawing.FontStyle.Bold) Then textStyle = textStyle Or System.Drawing.FontStyle.Bold
                        If w.FontItalic And family.IsStyleAvailable(System.Drawing.FontStyle.Italic) Then textStyle = textStyle Or System.Drawing.FontStyle.Italic
                        If w.FontUnderline And family.IsStyleAvailable(System.Drawing.FontStyle.Underline) Then textStyle = textStyle Or System.Drawing.FontStyle.Underline
                        If w.FontStrikethrough And family.IsStyleAvailable(System.Drawing.FontStyle.Strikeout) Then textStyle = textStyle Or System.Drawing.FontStyle.Strikeout
                    End Using
                    ' This constructor sizes the font in points. The font is disposed after the
                    ' bitmap has been made.
                    Dim textFont As New System.Drawing.Font(w.FontFamily, textSize, textStyle)
                    ' WPF colors are copied channel by channel into GDI+ colors for the
                    ' FilterEffects calls.
                    Dim newColor As System.Drawing.Color = System.Drawing.Color.FromArgb(w.TextColor.A, w.TextColor.R, w.TextColor.G, w.TextColor.B)
                    Dim outlineColor As System.Drawing.Color = System.Drawing.Color.FromArgb(w.OutlineColor.A, w.OutlineColor.R, w.OutlineColor.G, w.OutlineColor.B)
                    Dim shadowColor As System.Drawing.Color = System.Drawing.Color.FromArgb(w.ShadowColor.A, w.ShadowColor.R, w.ShadowColor.G, w.ShadowColor.B)
                    Dim effectTextBitmap As Bitmap = Nothing
                    ' Outer glow with a transparent fill draws only the outline, with a thickness
                    ' of at least 1 when OutlineThickness is zero or less. Without a transparent
                    ' fill, the outline is drawn around text filled with the text color. Both get
                    ' the preview image's height and width.
                    If w.TextEffect = TextEffect.OuterGlow Then
                        If w.UseTransParentColor Then
                            If w.OutlineThickness > 0 Then
                                effectTextBitmap = FilterEffects.Effects.GenerateOutlineText(labelText, textFont, ImageActualHeight, ImageActualWidth, w.OutlineThickness, outlineColor, strFormat)
                            Else
                                effectTextBitmap = FilterEffects.Effects.GenerateOutlineText(labelText, textFont, ImageActualHeight, ImageActualWidth, 1, outlineColor, strFormat)
                            End If
                        Else
                            effectTextBitmap = FilterEffects.Effects.GenerateColoredOutlineText(labelText, textFont, ImageActualHeight, ImageActualWidth, w.OutlineThickness, outlineColor, newColor, strFormat)
                        End If
                    ElseIf w.TextEffect = TextEffect.Outline Then
                        ' The plain outline uses the overload without image dimensions.
                        effectTextBitmap = FilterEffects.Effects.GenerateOutlineText(labelText, textFont, w.OutlineThickness, outlineColor, strFormat)
                    ElseIf w.TextEffect = TextEffect.ThreeDText Then
                        ' The shadow offset is OutlineThickness pixels along each axis. GDI+ y
                        ' grows downward, so 45° gives (t, -t), up and to the right, and 135° with
                        ' t = 3 gives (-3, -3). Any angle other than the four listed leaves the
                        ' offset at (0, 0).
                        Dim shadowDirection As New System.Drawing.Point(0, 0)
                        If w.ShadowDirection = 45 Then
                            shadowDirection = New System.Drawing.Point(w.OutlineThickness, -1 * w.OutlineThickness)
                        ElseIf w.ShadowDirection = 135 Then
                            shadowDirection = New System.Drawing.Point(-1 * w.OutlineThickness, -1 * w.OutlineThickness)
                        ElseIf w.ShadowDirection = 225 Then
                            shadowDirection = New System.Drawing.Point(-1 * w.OutlineThickness, w.OutlineThickness)
                        ElseIf w.ShadowDirection = 315 Then
                            shadowDirection = New System.Drawing.Point(w.OutlineThickness, w.OutlineThickness)
                        End If
                        effectTextBitmap = FilterEffects.Effects.Generate3DText(labelText, textFont, ImageActualHeight, ImageActualWidth, w.OutlineThickness, outlineColor, newColor, outlineColor, w.OutlineThickness, shadowDirection, strFormat)
                    ElseIf w.TextEffect = TextEffect.EmbossedText Then
                        ' Embossing is built from two hard-edged shadows: white toward 135° on the
                        ' label and black toward 315° on the text block. Rotation goes on the text
                        ' block here only when the fill is not transparent; the transparent case
                        ' rotates the rasterized image later.
                        embossTextBlock = GetTextBlock(w)
                        '-- Rotate Embossed text if required
                        If w.Rotation > 0 And Not w.UseTransParentColor Then
                            embossTextBlock.LayoutTransform = New RotateTransform(w.Rotation)
                        End If

                        ' Assigning to Integer rounds. A 40-point font gives 0.8, which rounds to
                        ' 1 and is raised to 2; a 150-point font gives 3.
                        Dim shadowDepth As Integer = 0.02 * textSize
                        If shadowDepth < 2 Then
                            shadowDepth = 2
                        End If
                        Dim whiteShadow As New System.Windows.Media.Effects.DropShadowEffect()
                        whiteShadow.BlurRadius = 0
                        whiteShadow.ShadowDepth = shadowDepth
                        whiteShadow.Color = Colors.White
                        whiteShadow.Direction = 135
                        whiteShadow.Opacity = 0.75
                        lbl.Effect = whiteShadow
                        whiteShadow = Nothing
                        Dim blackShadow As New System.Windows.Media.Effects.DropShadowEffect()
                        blackShadow.BlurRadius = 0
                        blackShadow.ShadowDepth = shadowDepth
                        blackShadow.Color = Colors.Black
                        blackShadow.Direction = 315
                        blackShadow.Opacity = 0.75
                        embossTextBlock.Effect = blackShadow
                        blackShadow = Nothing
                    End If
                    ' Opaque emboss keeps the live TextBlock as content; every other effect goes
                    ' through a bitmap.
                    If w.TextEffect = TextEffect.EmbossedText And Not w.UseTransParentColor Then
                        If embossTextBlock IsNot Nothing Then
                            lbl.Content = embossTextBlock
                            actualSize = embossTextBlock.DesiredSize
                        End If
                    Else
                        Dim bs As BitmapSource
                        Dim img As New System.Windows.Controls.Image
                        If w.TextEffect = TextEffect.EmbossedText And w.UseTransParentColor Then
                            ' Transparent emboss is rasterized: a temporary label holds the text
                            ' block plus the white shadow, with 10 extra pixels each way so the
                            ' shadow offsets fit. The real label's effect is then cleared so the
                            ' white shadow is not applied twice.
                            Dim embossLabel As New Controls.Label
                            embossLabel.Content = embossTextBlock
                            embossLabel.Width = embossTextBlock.DesiredSize.Width + 10
                            embossLabel.Height = embossTextBlock.DesiredSize.Height + 10
                            embossLabel.Effect = lbl.Effect
                            effectTextBitmap = getImageFromControl(embossLabel)
                            embossLabel = Nothing
                            lbl.Effect = Nothing
                        End If
                        If effectTextBitmap IsNot Nothing Then
                            ' GetHbitmap creates a GDI handle. The BitmapSource is built from it,
                            ' and DeleteObject releases it right away, so repeated redraws do not
                            ' pile up GDI handles.
                            Dim hBitmap As IntPtr = effectTextBitmap.GetHbitmap()
                            bs = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromWidthAndHeight(effectTextBitmap.Width, effectTextBitmap.Height))
                            DeleteObject(hBitmap)
                        Else
                            bs = Nothing
                        End If

                        lbl.Width = Double.NaN
                        lbl.Height = Double.NaN
                        If bs IsNot Nothing Then
                            img.Height = bs.Height
                            img.Width = bs.Width
                            img.Source = bs
                        End If
                        ' The soft drop shadow is skipped for 3D and embossed text, which already
                        ' draw their own shadows.
                        If w.Shadow And (w.TextEffect <> TextEffect.ThreeDText) And (w.TextEffect <> TextEffect.EmbossedText) Then
                            Dim eff As New System.Windows.Media.Effects.DropShadowEffect()
                            eff.BlurRadius = 20
                            eff.ShadowDepth = 2
                            eff.Color = w.ShadowColor
                            img.Effect = eff
                        End If
                        If w.Rotation > 0 Then
                            img.LayoutTransform = New RotateTransform(w.Rotation)
                        End If
                        lbl.Content = img
                        ' The bitmap's width and height become the content size used for tiling.
                        actualSize = New System.Windows.Size(bs.Width, bs.Height)
                        bs = Nothing
                        img = Nothing
                    End If
                    ' The GDI+ bitmap and font are released once the BitmapSource has been made
                    ' from them.
                    If effectTextBitmap Is Nothing = False Then
                        effectTextBitmap.Dispose()
                        effectTextBitmap = Nothing
                    End If
                    outlineColor = Nothing
                    textFont.Dispose()
                    textFont = Nothing
                    newColor = Nothing
                    embossTextBlock = Nothing
                End If
                ' Clears an emboss shadow left on this label by an earlier call, for any other
                ' effect.
                If w.TextEffect <> TextEffect.EmbossedText Then
                    lbl.Effect = Nothing
                End If
            Else
                ' A missing image file ends the method before opacity, margin, position and the
                ' enabled state are applied.
                If Not File.Exists(w.ImagePath) Then Exit Sub
                Dim bs As BitmapSource
                ' The GDI+ path is taken only when pixels must change; otherwise WPF decodes the
                ' file directly.
                If w.IsTransparent Or w.CreateBW Then
                    Dim bmap As Bitmap = Bitmap.FromFile(w.ImagePath)
                    If w.IsTransparent Then
                        ' The image is redrawn onto a new bitmap with a remap table that turns
                        ' pixels exactly equal to TransparentColor (all four channels) into fully
                        ' transparent ones.
                        Using bitmapTemp As New Bitmap(bmap.Width, bmap.Height)
                            Using g As Graphics = Graphics.FromImage(bitmapTemp)
                                Using imgAttr As New ImageAttributes()
                                    Dim colorEntry As New ColorMap()
                                    colorEntry.OldColor = System.Drawing.Color.FromArgb(w.TransparentColor.A, w.TransparentColor.R, w.TransparentColor.G, w.TransparentColor.B)
                                    colorEntry.NewColor = System.Drawing.Color.FromArgb(0, 0, 0, 0)
                                    Dim colorMapArray As ColorMap() = {colorEntry}
                                    imgAttr.SetRemapTable(colorMapArray)
                                    Dim rect As New Rectangle(0, 0, bitmapTemp.Width, bitmapTemp.Height)
                                    g.DrawImage(bmap, rect, 0, 0, bmap.Width, bmap.Height, GraphicsUnit.Pixel, imgAttr)
                                    bmap.Dispose()
                                    ' The clone copies the redrawn pixels out before the Using
                                    ' block disposes bitmapTemp.
                                    bmap = bitmapTemp.Clone
                                    rect = Nothing
                                    colorEntry = Nothing
                                    colorMapArray = Nothing
                                End Using
                            End Using
                        End Using
                    End If
                    ' Grayscale may return a new bitmap. The colour one is disposed only when it
                    ' is a different object, so the same bitmap is never disposed twice.
                    Dim colorBmap As Bitmap = bmap
                    If w.CreateBW Then bmap = FilterEffects.Effects.Grayscale(bmap)
                    If bmap IsNot colorBmap Then colorBmap.Dispose()

                    Dim hBitmap As IntPtr = bmap.GetHbitmap()
                    bs = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromWidthAndHeight(bmap.Width, bmap.Height))
                    DeleteObject(hBitmap)
                    '-- Dispose bitmap
                    bmap.Dispose()
                    bmap = Nothing
                Else
                    ' A plain BitmapImage is tried first. If that throws, a second load ignores
                    ' the embedded color profile and decodes fully during EndInit.
                    Try
                        bs = New BitmapImage(New Uri(w.ImagePath))
                    Catch ex As Exception
                        Dim img As New BitmapImage
                        img.BeginInit()
                        img.CacheOption = BitmapCacheOption.OnLoad
                        img.CreateOptions = BitmapCreateOptions.IgnoreColorProfile
                        img.UriSource = New Uri(w.ImagePath)
                        img.EndInit()
                        bs = img
                    End Try
                End If
                Dim imageLabel As New System.Windows.Controls.Label
                ' The source pixel size is kept in class fields, and the aspect ratio is taken
                ' from it.
                originalHeight = bs.PixelHeight
                originalWidth = bs.PixelWidth
                If w.ResizeImage Then
                    ' For percentage resizing, ResizeWidth is a fraction of the preview image.
                    ' Mode 1 fits by width, 2 by height, and 3 by the image's longer side. For
                    ' example, 0.25 with mode 1, an 800-wide image and a 400×200 source gives
                    ' Width 200 and Height 100.
                    If w.ResizeFormat = ResizeType.Percentage AndAlso w.ResizeWidth > 0 Then
                        If w.ProportionalResize = 1 Then 'Resize by width
                            w.Width = w.ResizeWidth * ImageActualWidth
                            w.Height = originalHeight / originalWidth * w.Width
                        ElseIf w.ProportionalResize = 2 Then 'Resize by height 
                            w.Height = w.ResizeWidth * ImageActualHeight
                            w.Width = originalWidth / originalHeight * w.Height
                        ElseIf w.ProportionalResize = 3 Then 'Resize by size 
                            If ImageActualHeight > ImageActualWidth Then
                                w.Height = w.ResizeWidth * ImageActualHeight
                                w.Width = originalWidth / originalHeight * w.Height
                            Else
                                w.Width = w.ResizeWidth * ImageActualWidth
                                w.Height = originalHeight / originalWidth * w.Width
                            End If
                        End If
                    End If
                    ' A zero width or height counts as unset and falls back to the source pixel
                    ' size.
                    If w.Width = 0 Then
                        imageLabel.Width = bs.PixelWidth
                        lbl.Width = bs.PixelWidth
                    Else
                        imageLabel.Width = w.Width
                        lbl.Width = w.Width
                    End If
                    If w.Height = 0 Then
                        imageLabel.Height = bs.PixelHeight
                        lbl.Height = bs.PixelHeight
                    Else
                        imageLabel.Height = w.Height
                        lbl.Height = w.Height
                    End If
                Else
                    imageLabel.Height = bs.PixelHeight
                    imageLabel.Width = bs.PixelWidth
                    lbl.Height = bs.PixelHeight
                    lbl.Width = bs.PixelWidth
                    ' Without resizing, the current size is recorded as a fraction of the image
                    ' width, for example 200 / 800 = 0.25.
                    w.ResizeWidth = bs.PixelWidth / ImageActualWidth
                End If
                '-- Rotate Image
                lbl.LayoutTransform = New RotateTransform(w.Rotation)
                ' The picture is drawn as an ImageBrush background, which by default stretches to
                ' the label's size, so a resized label scales the image.
                imageLabel.Background = New ImageBrush(bs)
                lbl.Content = imageLabel
                actualSize = New System.Windows.Size(imageLabel.Width, imageLabel.Height)
                bs = Nothing
                imageLabel = Nothing
            End If
            '-- Opacity
            lbl.Opacity = (100 - w.Transparency) / 100

            '-- Margin (padding)
            If w.PositionIsRelative And w.PositionOriginalWidth > 0 And w.PositionOriginalHeight > 0 Then
                ' Relative margins scale the stored pixels from the size they were set against to
                ' the current preview. PaddingLeft 50, set on a 1000-wide original and shown on a
                ' 500-wide preview, becomes 25.
                Dim marginLeft As Integer = imgPreview.Width * w.PaddingLeft / w.PositionOriginalWidth
                Dim marginTop As Integer = imgPreview.Height * w.PaddingTop / w.PositionOriginalHeight
                Dim marginRight As Integer = imgPreview.Width * w.PaddingRight / w.PositionOriginalWidth
                Dim marginBottom As Integer = imgPreview.Height * w.PaddingBottom / w.PositionOriginalHeight
                lbl.Margin = New Thickness(marginLeft, marginTop, marginRight, marginBottom)
            Else
                lbl.Margin = New Thickness(w.PaddingLeft, w.PaddingTop, w.PaddingRight, w.PaddingBottom)
            End If

            '-- Watermark position
            If Not w.HorizontalTiling And Not w.VerticalTiling Then
                ' The nine fixed positions map directly onto alignment. Custom aligns to the top
                ' left and carries its offset in the margin, which replaces the padding margin set
                ' just above.
                Select Case w.Position
                    Case WatermarkPosition.TopLeft
                        lbl.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                        lbl.VerticalAlignment = System.Windows.VerticalAlignment.Top
                    Case WatermarkPosition.TopCenter
                        lbl.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
                        lbl.VerticalAlignment = System.Windows.VerticalAlignment.Top
                    Case WatermarkPosition.TopRight
                        lbl.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                        lbl.VerticalAlignment = System.Windows.VerticalAlignment.Top
                    Case WatermarkPosition.MiddleLeft
                        lbl.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                        lbl.VerticalAlignment = System.Windows.VerticalAlignment.Center
                    Case WatermarkPosition.MiddleCenter
                        lbl.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
                        lbl.VerticalAlignment = System.Windows.VerticalAlignment.Center
                    Case WatermarkPosition.MiddleRight
                        lbl.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                        lbl.VerticalAlignment = System.Windows.VerticalAlignment.Center
                    Case WatermarkPosition.BottomLeft
                        lbl.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                        lbl.VerticalAlignment = System.Windows.VerticalAlignment.Bottom
                    Case WatermarkPosition.BottomCenter
                        lbl.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
                        lbl.VerticalAlignment = System.Windows.VerticalAlignment.Bottom
                    Case WatermarkPosition.BottomRight
                        lbl.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                        lbl.VerticalAlignment = System.Windows.VerticalAlignment.Bottom
                    Case WatermarkPosition.Custom
                        lbl.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                        lbl.VerticalAlignment = System.Windows.VerticalAlignment.Top
                        If w.PositionIsRelative And w.PositionOriginalWidth > 0 And w.PositionOriginalHeight > 0 Then
                            Dim positionLeft As Integer = imgPreview.Width * w.CustomPositionLeft / w.PositionOriginalWidth
                            Dim positionTop As Integer = imgPreview.Height * w.CustomPositionTop / w.PositionOriginalHeight
                            lbl.Margin = New Thickness(positionLeft, positionTop, 0, 0)
                        Else
                            lbl.Margin = New Thickness(w.CustomPositionLeft, w.CustomPositionTop, 0, 0)
                        End If
                End Select
                ' Removing before adding keeps exactly one subscription of each handler, however
                ' often the same label is rebuilt.
                If Main.Mode <> "Free" Then
                    lbl.Cursor = Cursors.SizeAll
                    RemoveHandler lbl.MouseDown, AddressOf Handle_MouseDown
                    AddHandler lbl.MouseDown, AddressOf Handle_MouseDown
                    RemoveHandler lbl.MouseUp, AddressOf Handle_MouseUp
                    AddHandler lbl.MouseUp, AddressOf Handle_MouseUp
                    RemoveHandler lbl.MouseMove, AddressOf Handle_MouseMove
                    AddHandler lbl.MouseMove, AddressOf Handle_MouseMove
                End If
            Else 'Tiling is enabled
                ' Tiled text carries its rotation on the content, not the label, so the brush
                ' repeats already-rotated copies.
                If w.Type = WatermarkType.Text Then
                    lbl.LayoutTransform = New RotateTransform(0)
                    CType(lbl.Content, FrameworkElement).LayoutTransform = New RotateTransform(w.Rotation)
                End If
                ' The rotated bounding box is W' = cos·W + sin·H and H' = cos·H + sin·W, with the
                ' angle folded into 0–90. For 100×20 at 30°, that gives 97×67. From 91 to 179 and
                ' from 270 to 359 the folded angle swaps the axes, so they are swapped back; at
                ' 270, for example, the fold gives W, and the swap makes it H.
                If w.Rotation > 90 Then
                    angle = w.Rotation Mod 90
                Else
                    angle = w.Rotation
                End If
                rotatedWidth = Math.Round(System.Math.Cos(DegToRad(angle)) * actualSize.Width + System.Math.Sin(DegToRad(angle)) * actualSize.Height)
                rotatedHeight = Math.Round(System.Math.Cos(DegToRad(angle)) * actualSize.Height + System.Math.Sin(DegToRad(angle)) * actualSize.Width)
                If (w.Rotation >= 91 And w.Rotation <= 179) Or (w.Rotation >= 270 And w.Rotation <= 359) Then
                    Dim tempH As Integer
                    tempH = rotatedWidth
                    rotatedWidth = rotatedHeight
                    rotatedHeight = tempH
                End If
                '-- Prepare the drawing rectangle
                Dim activeArea As New System.Windows.Shapes.Rectangle
                ' The tiled area is the preview image, plus its border thickness when the
                ' watermark also covers the border.
                If PhotoEffect.ApplyWatermarkOnBorder = True Then
                    activeArea.Height = imgPreview.Height + PhotoEffect.TopBorderThickness + PhotoEffect.BottomBorderThickness
                    activeArea.Width = imgPreview.Width + PhotoEffect.LeftBorderThickness + PhotoEffect.RightBorderThickness
                Else
                    activeArea.Height = imgPreview.Height
                    activeArea.Width = imgPreview.Width
                End If
                ' With absolute units, one tile measures the rotated size plus spacing along each
                ' tiled axis and the full area along an untiled one, so tiling on one axis gives a
                ' single row or column. A 97-wide tile with 20 spacing repeats every 117 pixels.
                Dim vs As New VisualBrush()
                vs.TileMode = TileMode.Tile
                vs.ViewboxUnits = BrushMappingMode.Absolute
                vs.ViewportUnits = BrushMappingMode.Absolute
                Dim vWidth As Double
                If w.HorizontalTiling = True Then
                    vWidth = rotatedWidth + w.HorizontalSpacing
                Else
                    If PhotoEffect.ApplyWatermarkOnBorder = True Then
                        vWidth = imgPreview.Width + PhotoEffect.LeftBorderThickness + PhotoEffect.RightBorderThickness
                    Else
                        vWidth = imgPreview.Width
                    End If
                End If
                Dim vHeight As Double
                If w.VerticalTiling = True Then
                    vHeight = rotatedHeight + w.VerticalSpacing
                Else
                    If PhotoEffect.ApplyWatermarkOnBorder = True Then
                        vHeight = imgPreview.Height + PhotoEffect.TopBorderThickness + PhotoEffect.BottomBorderThickness
                    Else
                        vHeight = imgPreview.Height
                    End If
                End If
                vs.Viewbox = New Rect(0, 0, vWidth, vHeight)
                vs.Viewport = New Rect(0, 0, vWidth, vHeight)
                ' The original content becomes the brush's Visual, and the label now shows only
                ' the filled rectangle.
                vs.Visual = lbl.Content
                activeArea.Fill = vs
                lbl.Content = activeArea
                lbl.Width = activeArea.Width
                lbl.Height = activeArea.Height
                lbl.Cursor = Cursors.Arrow
                ' With one axis tiled, the strip is one rotated tile thick and placed by Position.
                ' Positions not listed leave the existing alignment as it is.
                If Not (w.HorizontalTiling And w.VerticalTiling) Then
                    If w.HorizontalTiling Then
                        If w.Position = WatermarkPosition.MiddleCenter Then
                            lbl.VerticalAlignment = System.Windows.VerticalAlignment.Center
                        ElseIf w.Position = WatermarkPosition.TopCenter Then
                            lbl.VerticalAlignment = System.Windows.VerticalAlignment.Top
                        ElseIf w.Position = WatermarkPosition.BottomCenter Then
                            lbl.VerticalAlignment = System.Windows.VerticalAlignment.Bottom
                        End If
                        lbl.Height = rotatedHeight
                        activeArea.Height = rotatedHeight
                    End If
                    If w.VerticalTiling Then
                        If w.Position = WatermarkPosition.MiddleCenter Then
                            lbl.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
                        ElseIf w.Position = WatermarkPosition.MiddleLeft Then
                            lbl.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
                        ElseIf w.Position = WatermarkPosition.MiddleRight Then
                            lbl.HorizontalAlignment = System.Windows.HorizontalAlignment.Right
                        End If
                        lbl.Width = rotatedWidth
                        activeArea.Width = rotatedWidth
                    End If
                End If
                ' Tiled labels cannot be dragged. The double-click handler removed here is added
                ' back below for every label.
                RemoveHandler lbl.MouseDown, AddressOf Handle_MouseDown
                RemoveHandler lbl.MouseUp, AddressOf Handle_MouseUp
                RemoveHandler lbl.MouseMove, AddressOf Handle_MouseMove
                RemoveHandler lbl.MouseDoubleClick, AddressOf Handle_DoubleClick
            End If

            ' Disabled watermarks are Hidden rather than Collapsed, so they still take up layout
            ' space.
            If w.IsEnabled Then
                lbl.Visibility = System.Windows.Visibility.Visible
            Else
                lbl.Visibility = System.Windows.Visibility.Hidden
            End If
            ' The snapshot is taken after image sizing may have changed w's Width, Height or
            ' ResizeWidth.
            PreviousWatermark = w.Clone
            RemoveHandler lbl.MouseDoubleClick, AddressOf Handle_DoubleClick
            AddHandler lbl.MouseDoubleClick, AddressOf Handle_DoubleClick
            lbl = Nothing
        End If
    End Sub

    ' Frees the HBITMAP that GetHbitmap hands over once a BitmapSource has been made from it.
    <System.Runtime.InteropServices.DllImport("gdi32.dll")>
    Private Shared Function DeleteObject(hObject As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Converts degrees to radians for the trigonometry in the tiling branch.
    ''' </summary>
    Private Function DegToRad(degrees As Double) As Double
        Return (degrees * Math.PI) / 180
    End Function

    ''' <summary>
    ''' The search starts at index 1, so the first canvas child is never checked, and it returns the
    ''' first label with that name. A child that is not a Label makes the cast throw; the error is
    ''' logged and Nothing is returned.
    ''' </summary>
    Private Function FindLabel(lblName As String) As Controls.Label
        Try
            '-- Find the label
            For i As Integer = 1 To CanvasPreview.Children.Count - 1
                If CType(CanvasPreview.Children(i), Controls.Label).Name = lblName Then
                    Return CType(CanvasPreview.Children(i), Controls.Label)
                End If
            Next
        Catch ex As Exception
            Main.LogError(ex)
        End Try
        Return Nothing
    End Function
End Class
