Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' The watermark settings and drawing of the Windows Forms pair frmMain and frmAddFiles
''' (System.Drawing types only, so the pair runs without WPF).
''' </summary>
Partial Module Main

    Public ReadOnly MarketVersion As String = GetType(Main).Assembly.GetName().Version.ToString(2)

    Public WatermarkText As String
    Public FontName As String
    Public FontSize As Integer
    Public IsBold As Boolean
    Public IsItalic As Boolean
    Public IsUnderline As Boolean
    Public TextOpacity As Integer
    Public TextColor As Color
    Public ShadowColor As Color
    Public ShowShadow As Boolean
    Public TextAlign As ContentAlignment

    Public LogoAlign As ContentAlignment
    Public LogoOpacity As Integer
    Public IsTransparent As Boolean
    Public TransparentColor As Color
    Public LogoPath As String

    Public AddTextMark As Boolean
    Public AddLogoMark As Boolean

    ''' <summary>
    ''' Draws WatermarkText on a copy of img in the set font, colour and opacity, with a shadow
    ''' when ShowShadow, at the TextAlign placement.
    ''' </summary>
    Public Function AddText(ByVal img As Image) As Image
        Dim bmp As Bitmap = CopyImage(img)
        Dim style As FontStyle = FontStyle.Regular
        If IsBold Then style = style Or FontStyle.Bold
        If IsItalic Then style = style Or FontStyle.Italic
        If IsUnderline Then style = style Or FontStyle.Underline
        Using g As Graphics = Graphics.FromImage(bmp), fnt As New Font(FontName, FontSize, style)
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
            Dim pt As PointF = AlignedPoint(TextAlign, bmp.Size, g.MeasureString(WatermarkText, fnt))
            Dim alpha As Integer = TextOpacity * 255 \ 100
            If ShowShadow Then
                Dim offset As Single = Math.Max(1, fnt.Size / 10)
                Using sb As New SolidBrush(Color.FromArgb(alpha, ShadowColor))
                    g.DrawString(WatermarkText, fnt, sb, pt.X + offset, pt.Y + offset)
                End Using
            End If
            Using tb As New SolidBrush(Color.FromArgb(alpha, TextColor))
                g.DrawString(WatermarkText, fnt, tb, pt)
            End Using
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Draws logo on a copy of img at LogoAlign and LogoOpacity, keying out TransparentColor
    ''' when IsTransparent.
    ''' </summary>
    Public Function AddLogo(ByVal img As Image, ByVal logo As Image) As Image
        Dim bmp As Bitmap = CopyImage(img)
        Using g As Graphics = Graphics.FromImage(bmp), attr As New ImageAttributes
            Dim cm As New ColorMatrix
            cm.Matrix33 = LogoOpacity / 100.0F
            attr.SetColorMatrix(cm)
            If IsTransparent Then attr.SetColorKey(TransparentColor, TransparentColor)
            Dim pt As PointF = AlignedPoint(LogoAlign, bmp.Size, New SizeF(logo.Width, logo.Height))
            g.DrawImage(logo, New Rectangle(CInt(pt.X), CInt(pt.Y), logo.Width, logo.Height), 0, 0, logo.Width, logo.Height, GraphicsUnit.Pixel, attr)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Stamps the program's own small mark at the bottom left of a copy of img.
    ''' </summary>
    Public Function AdduMark(ByVal img As Image) As Image
        Dim bmp As Bitmap = CopyImage(img)
        Dim mark As String = "uMark Lite"
        Using g As Graphics = Graphics.FromImage(bmp), fnt As New Font(System.Drawing.FontFamily.GenericSansSerif, 8, FontStyle.Regular, GraphicsUnit.Pixel)
            Dim pt As PointF = AlignedPoint(ContentAlignment.BottomLeft, bmp.Size, g.MeasureString(mark, fnt))
            Using sb As New SolidBrush(Color.FromArgb(160, Color.Black)), tb As New SolidBrush(Color.FromArgb(160, Color.White))
                g.DrawString(mark, fnt, sb, pt.X + 1, pt.Y + 1)
                g.DrawString(mark, fnt, tb, pt)
            End Using
        End Using
        Return bmp
    End Function

    ' A 32-bit copy at the image's pixel size, so indexed images can be drawn on and the
    ' source (a preview sample or an open file) stays as it was.
    Private Function CopyImage(ByVal img As Image) As Bitmap
        Dim bmp As New Bitmap(img.Width, img.Height, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.DrawImage(img, 0, 0, img.Width, img.Height)
        End Using
        Return bmp
    End Function

    ' The top-left point that puts an item of the given size at a ContentAlignment placement
    ' inside the box, 5 pixels in from the edges.
    Private Function AlignedPoint(ByVal align As ContentAlignment, ByVal box As Size, ByVal item As SizeF) As PointF
        Const margin As Single = 5
        Dim x As Single = margin
        Dim y As Single = margin
        If (align And (ContentAlignment.TopCenter Or ContentAlignment.MiddleCenter Or ContentAlignment.BottomCenter)) <> 0 Then x = (box.Width - item.Width) / 2
        If (align And (ContentAlignment.TopRight Or ContentAlignment.MiddleRight Or ContentAlignment.BottomRight)) <> 0 Then x = box.Width - item.Width - margin
        If (align And (ContentAlignment.MiddleLeft Or ContentAlignment.MiddleCenter Or ContentAlignment.MiddleRight)) <> 0 Then y = (box.Height - item.Height) / 2
        If (align And (ContentAlignment.BottomLeft Or ContentAlignment.BottomCenter Or ContentAlignment.BottomRight)) <> 0 Then y = box.Height - item.Height - margin
        Return New PointF(x, y)
    End Function

End Module
