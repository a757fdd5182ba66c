Imports System.Drawing

Public Class FilterModuleTests
    ''' <summary>
    ''' Each filter on a flat (200, 100, 50) image: the centre pixel against the colour its case gives
    ''' (within 2; -1 is not checked) and the checks its case implies.
    ''' </summary>
    <Theory>
    <InlineData(Filter.None, 200, 100, 50, "same")>
    <InlineData(Filter.Paris, -1, -1, -1, "gray")>
    <InlineData(Filter.Vintage, -1, -1, -1, "sepia")>
    <InlineData(Filter.Matrix, -1, -1, -1, "green")>
    <InlineData(Filter.Lumina, 255, 133, 67, "")>
    <InlineData(Filter.Rome, 213, 95, 36, "whiter corner")>
    <InlineData(Filter.Delhi, 255, 103, -1, "")>
    <InlineData(Filter.Bubblegum, 255, 100, 89, "")>
    <InlineData(Filter.Rounded, 200, 100, 50, "transparent corner")>
    <InlineData(Filter.Earth, -1, -1, -1, "gray darker corner")>
    <InlineData(Filter.OldTV, -1, -1, -1, "gray darker corner")>
    <InlineData(Filter.Evening, 222, 138, 96, "")>
    <InlineData(Filter.Haze, 200, 100, 50, "whiter corner")>
    <InlineData(Filter.KeyHole, 200, 100, 50, "darker corner")>
    Public Sub ApplyFilterChangesPixelsAsItsCaseSays(f As Filter, r As Integer, g As Integer, b As Integer, check As String)
        ' A flat fill means any difference between the centre and corner pixels comes from the
        ' filter's own position-dependent work, such as a darker, whiter or transparent corner.
        Dim source As New Bitmap(100, 100)
        Using gr As Graphics = Graphics.FromImage(source)
            gr.Clear(Color.FromArgb(200, 100, 50))
        End Using
        ' The filter is chosen through the shared Main.SelectedFilter rather than an argument, so
        ' each case sets it before calling ApplyFilter.
        Main.SelectedFilter = f
        Dim result As Bitmap = FilterModule.ApplyFilter(source)
        Dim centre As Color = result.GetPixel(50, 50)
        Dim corner As Color = result.GetPixel(0, 0)

        Dim expected() As Integer = {r, g, b}
        Dim actual() As Integer = {centre.R, centre.G, centre.B}
        For i As Integer = 0 To 2
            ' A negative expected value skips that channel; otherwise the channel may be off by 2
            ' either way, so Lumina's red of 255 passes from 253 up.
            If expected(i) >= 0 Then Assert.InRange(actual(i), expected(i) - 2, expected(i) + 2)
        Next
        ' For None, ApplyFilter must hand back the very same Bitmap object, not a copy.
        If check = "same" Then Assert.Same(source, result)
        ' Contains lets the "gray darker corner" cases run the gray check as well as the corner
        ' check.
        If check.Contains("gray") Then Assert.True(centre.R = centre.G AndAlso centre.G = centre.B, centre.ToString)
        If check = "sepia" Then Assert.True(centre.R > centre.G AndAlso centre.G > centre.B AndAlso centre.B > 90, centre.ToString)
        If check = "green" Then Assert.True(centre.G > centre.R + 30 AndAlso centre.G > centre.B + 30, centre.ToString)
        ' The corner's blue must beat the centre's by over 100: for Rome, a centre blue of 36
        ' means the corner needs more than 136.
        If check.Contains("whiter corner") Then Assert.True(corner.B > centre.B + 100, corner.ToString)
        ' For KeyHole, a centre red of 200 means the corner red must be under 150.
        If check.Contains("darker corner") Then Assert.True(corner.R < centre.R - 50, corner.ToString)
        If check = "transparent corner" Then Assert.Equal(0, corner.A)
    End Sub
End Class
