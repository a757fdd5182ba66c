''' <summary>
''' Holds an output directory and an image directory as two public string fields.
''' </summary>
Public Class InputImage
    Public OutputDirectory As String
    Public ImageDirectory As String

End Class
