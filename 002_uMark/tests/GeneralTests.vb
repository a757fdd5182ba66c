Imports System.Globalization

Public Class GeneralTests
    <Fact>
    Public Sub GetExifValueFromCodeDecodesCodedTagsAndPassesOthersThrough()
        ' The tag tables are filled before any lookup.
        General.InitializeExifTags()
        ' 0x9209 is the Exif Flash tag: a known code becomes its text and an unknown one
        ' "reserved"; 0x010F, Make, passes through, and blank input gives an empty string.
        Assert.Equal("Flash fired", General.GetExifValueFromCode(&H9209, "1"))
        Assert.Equal("reserved", General.GetExifValueFromCode(&H9209, "2"))
        Assert.Equal("Canon", General.GetExifValueFromCode(&H10F, "Canon"))
        Assert.Equal("", General.GetExifValueFromCode(&H9209, "  "))
        ' ApertureValue is an APEX value, shown as its f-number: 2^(5/2) is about 5.66.
        Assert.Equal((5.7).ToString("0.0"), General.GetExifValueFromCode(&H9202, "5"))
    End Sub

    <Fact>
    Public Sub FormatTagRationalKeepsTheSignOfASignedRational()
        ' -2/3, as an exposure compensation is stored: numerator then denominator, 4 bytes each.
        Dim minusTwoThirds() As Byte = BitConverter.GetBytes(-2).Concat(BitConverter.GetBytes(3)).ToArray
        ' The expected strings are formatted in the current culture, so the test holds whatever
        ' the decimal separator is.
        Assert.Equal((-0.66667).ToString("0.0####"), General.FormatTagRational(minusTwoThirds, General.FormatInstr.NO_OP, True))
        Assert.Equal("-2/3", General.FormatTagRational(minusTwoThirds, General.FormatInstr.FRACTION, True))
    End Sub

    <Fact>
    Public Sub GetLangCultureFromLangMapsSpToSpanishAndUnknownToEmpty()
        ' Lang is shared state read by GetLangCultureFromLang; an unknown code gives an empty
        ' string.
        General.Lang = "sp"
        Assert.Equal("es-ES", General.GetLangCultureFromLang())
        General.Lang = "xx"
        Assert.Equal("", General.GetLangCultureFromLang())
    End Sub

    <Fact>
    Public Sub GetDateFormatFromMacroTurnsTokensIntoFormatAndKeepsOtherText()
        Dim d As New Date(2024, 3, 5, 14, 7, 9)
        ' The date is 5 March 2024, 14:07:09, formatted with invariant month and day names.
        Assert.Equal("05.03.2024 14:07", d.ToString(General.GetDateFormatFromMacro("DD.MM.YYYY hh:mm"), CultureInfo.InvariantCulture))
        Assert.Equal("Tuesday 5 March 24", d.ToString(General.GetDateFormatFromMacro("DDDD D MMMM YY"), CultureInfo.InvariantCulture))
        ' A lone D must give the day alone, not the short-date pattern that a bare "d" format
        ' string selects.
        Assert.Equal("5", d.ToString(General.GetDateFormatFromMacro("D"), CultureInfo.InvariantCulture))
        Assert.Equal("", General.GetDateFormatFromMacro("no date"))
    End Sub
End Class
