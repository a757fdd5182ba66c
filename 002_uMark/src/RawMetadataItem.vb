''' <summary>
''' Plain holder pairing a location string with an untyped value and an integer type.
''' </summary>
Public Class RawMetadataItem
    Public location As String
    Public value As Object
    Public type As Integer

End Class
