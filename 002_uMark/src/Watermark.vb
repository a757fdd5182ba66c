Imports System.Windows.Media
Imports System.Windows

''' <summary>
''' Settings for one watermark, held in public fields. Besides text and image, the type can be Shape
''' or QRCode, and New sets different defaults for each.
''' </summary>
Public Class Watermark

    ' General stuff
    Public Type As WatermarkType                            ' Watermark's type (text or image)
    Public ImagePath As String                              ' Watermark's image full path
    Public TransparentColor As Color
    Public Text As String                                   ' Watermark's text
    Public FontFamily As String                             ' Watermark's font family
    Public FontSize As Integer                              ' Watermark's font size
    Public FontBold As Boolean                              ' Is watermark's font bold?
    Public FontItalic As Boolean                            ' Is watermark's font italic?
    Public FontUnderline As Boolean                         ' Is watermark's font underlined?
    Public FontStrikethrough As Boolean                     ' Is watermark's font strike-through?
    Public Shadow As Boolean                                ' Add shadow to watermark text?
    Public TextColor As Color                               ' What color is watermark's text?
    Public ShadowColor As Color                             ' What color is watermark's shadow?
    Public Transparency As Integer                          ' Watermark's transparency
    Public Rotation As Integer                              ' Watermark's rotation
    Public Position As WatermarkPosition                    ' Watermark's default position
    Public CustomPositionLeft As Integer                    ' Watermark's custom position (left)
    Public CustomPositionTop As Integer                     ' Watermark's custom position (top)
    Public PositionIsRelative As Boolean                    ' Is the watermark's position relative to image's size?
    Public PositionOriginalWidth As Integer                 ' Width of the image when position was set
    Public PositionOriginalHeight As Integer                ' Height of the image when position was set
    Public DragX As Integer                                 ' Watermark's drag position (left)
    Public DragY As Integer                                 ' Watermark's drag position (top)
    Public HorizontalTiling As Boolean
    Public HorizontalSpacing As Integer
    Public VerticalTiling As Boolean
    Public VerticalSpacing As Integer
    Public PaddingLeft As Integer
    Public PaddingTop As Integer
    Public PaddingRight As Integer
    Public PaddingBottom As Integer
    Public LabelName As String                              ' Watermark's label name in case of a selected group
    Public SettingName As String                            ' Watermark's setting name if it's saved
    Public TextAlign As TextAlignment

    'Shape properties
    Public ShapeType As WatermarkShapeType
    Public Width As Double
    Public Height As Double
    Public Sides As Integer
    Public IsGradient As Boolean
    Public FirstColor As Color                              ' Shape's first gradient color
    Public SecondColor As Color                             ' Shape's second gradient color
    Public SolidColor As Color
    Public GradientType As WatermarkFill

    'Image properties
    Public StretchTop As Boolean
    Public StretchLeft As Boolean
    Public StretchDown As Boolean
    Public StretchRight As Boolean
    Public ResizeFormat As ResizeType
    Public ResizeHeight As Double
    Public ResizeWidth As Double
    Public AspectRatio As Boolean
    Public DontEnlargeSmallImage As Boolean
    Public ResizeImage As Boolean
    Public IsTransparent As Boolean
    Public IsRelative As Boolean
    Public ResizeByWidth As Boolean
    Public ResizeWidthByPercent As Boolean
    Public ResizeHeightByPercent As Boolean
    Public IsEnabled As Boolean

    'Picture effects
    Public CreateBW As Boolean
    Public EmbossWatermark As Boolean
    ' Text effects
    Public TextEffect As TextEffect = TextEffect.None
    ''' <summary>
    ''' These initializers run before the constructor body, so they apply to every type and New does
    ''' not override them.
    ''' </summary>
    Public OutlineThickness As Integer = 4
    Public OutlineColor As Color = Colors.Black
    Public UseTransParentColor As Boolean = False
    Public ShadowDirection As Integer = 315
    Public LongerSide As Integer
    Public ProportionalResize As Integer = 2

    ''' <summary>
    ''' Shared defaults are set first; the type branches below run afterwards and may override them,
    ''' as QRCode does with ShadowColor.
    ''' </summary>
    Public Sub New(ByVal t As WatermarkType)
        Type = t
        FontFamily = "Arial"
        FontSize = 7
        IsRelative = True
        FontBold = True
        Shadow = True
        TextColor = Colors.White
        ShadowColor = Colors.Black
        Transparency = 50
        Position = WatermarkPosition.TopLeft
        PositionIsRelative = False
        TextAlign = TextAlignment.Left

        ShapeType = WatermarkShapeType.Rectangle
        IsGradient = False
        SolidColor = Colors.White
        FirstColor = Colors.White
        SecondColor = Colors.Black
        GradientType = WatermarkFill.Vertical
        Sides = 3
        IsEnabled = True

        ' Only Shape, Image and QRCode get extra defaults; any other type keeps the shared values,
        ' with Width and Height left at zero.
        If t = WatermarkType.Shape Then
            Width = 200
            Height = 200
        ElseIf t = WatermarkType.Image Then
            Width = 0
            Height = 0
            ResizeByWidth = True
            TransparentColor = Colors.White
            AspectRatio = True
        ElseIf t = WatermarkType.QRCode Then
            ResizeWidth = 0.2
            ResizeByWidth = True
            ResizeFormat = ResizeType.Percentage
            ' QRCode starts with an empty Text, while the other types leave Text as Nothing.
            Text = ""
            ' Overrides the black ShadowColor set above; moving this before the shared defaults
            ' would lose it.
            ShadowColor = Colors.White
        End If
    End Sub

    ''' <summary>
    ''' Shallow copy through MemberwiseClone. Color is a structure and String is immutable, so
    ''' assigning those fields on the copy leaves the original unchanged.
    ''' </summary>
    Public Function Clone() As Watermark
        Return MemberwiseClone()
    End Function

End Class
