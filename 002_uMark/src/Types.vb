' Enums and delegates shared by the watermark, filter and output code. Saved settings (.ucs) store
' the enums as numbers and the settings windows carry them in Tags, so the values below must not
' change.

Public Enum WatermarkType
    Text = 0
    Image = 1
    Shape = 2
    QRCode = 3
End Enum

Public Enum WatermarkPosition
    TopLeft = 0
    TopCenter = 1
    TopRight = 2
    MiddleLeft = 3
    MiddleCenter = 4
    MiddleRight = 5
    BottomLeft = 6
    BottomCenter = 7
    BottomRight = 8
    Custom = 9
End Enum

''' <summary>
''' ShapeSettings shows the Sides box for list position 2, so Polygon is 2.
''' </summary>
Public Enum WatermarkShapeType
    Rectangle = 0
    Ellipse = 1
    Polygon = 2
End Enum

Public Enum WatermarkFill
    Vertical = 0
    Horizontal = 1
    DiagonalLeft = 2
    DiagonalRight = 3
    Radial = 4
End Enum

Public Enum ResizeType
    Percentage = 0
    Absolute = 1
End Enum

Public Enum TextEffect
    None = 0
    OuterGlow = 1
    Outline = 2
    ThreeDText = 3
    EmbossedText = 4
End Enum

''' <summary>
''' None is 0 and every filter is above it: "SelectedFilter > 0" means a filter is set.
''' </summary>
Public Enum Filter
    None = 0
    Paris = 1
    Vintage = 2
    Matrix = 3
    Lumina = 4
    Rome = 5
    Delhi = 6
    Bubblegum = 7
    Rounded = 8
    Earth = 9
    OldTV = 10
    Evening = 11
    Haze = 12
    KeyHole = 13
End Enum

''' <summary>
''' Processes list item i on the dispatcher thread while the images are saved.
''' </summary>
Public Delegate Function ProcessListBoxItem(ByVal i As Integer) As Boolean

Public Delegate Sub EnableDisableControls()
