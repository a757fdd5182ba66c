''' <summary>
''' What OutputOptionsWindow's OK hands to MainWindow for one batch: where and how each image is
''' saved. Plain fields with no checks.
''' </summary>
Public Class OutputOptions

    Public Enum ResizeType
        Percentage = 0
        Absolute = 1
        LongestSide = 2
    End Enum

    Public OutputPath As String
    Public OutputFormat As String                   ' "same", "jpg", "png" or "pdf"
    Public KeepDirectoryStructure As Boolean
    Public CombineToSinglePDF As Boolean
    Public Rename As Boolean
    Public RenameFormat As String
    Public ExifDataToInclude As Integer             ' 0 all, 1 copyright, 2 no geotags, 3 none
    Public ResizeImage As Boolean
    Public ResizeFormat As ResizeType
    Public ResizeWidth As Double                    ' pixels, or percent of the image
    Public ResizeHeight As Double
    Public LongestSideSize As Integer
    Public AspectRatio As Boolean
    Public DontEnlargeSmallImage As Boolean
    Public jpegQuality As Integer = 90
    Public OpenOutputDirectory As Boolean

End Class
