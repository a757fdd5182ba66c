''' <summary>
''' Copyright and creator metadata that CopyrightMetadata edits and MainWindow writes into each
''' output image and into Copyright.xml.
''' </summary>
Public Class CopyRight
    Public Property CopyrightText As String
    Public Property CopyrightTextStatus As String
    Public Property CopyrightURL As String
    Public Property RightsUsageTerms As String
    Public Property Creator As String
    Public Property CreatorAddress As String
    Public Property CreatorCity As String
    Public Property CreatorState As String
    Public Property CreatorPostalCode As String
    Public Property CreatorCountry As String
    Public Property CreatorPhone As String
    Public Property CreatorEmail As String
    Public Property CreatorWebsite As String
    Public Property CreatorJobTitle As String
    Public Property Enabled As Boolean
End Class
