''' <summary>
''' Checks that UFraction.ToString reduces 6/4 to "3/2" and writes whole results, zero numerators
''' and zero denominators as single numbers.
''' </summary>
Public Class UFractionTests
    <Fact>
    Public Sub ToStringReducesAndHandlesZeros()
        Assert.Equal("3/2", New UFraction(6, 4).ToString())
        Assert.Equal("2", New UFraction(4, 2).ToString())
        Assert.Equal("0", New UFraction(0, 7).ToString())
        Assert.Equal("5", New UFraction(5, 0).ToString())
    End Sub
End Class
