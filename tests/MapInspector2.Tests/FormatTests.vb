''' <summary>
''' Checks txtFormat.IsValidFormat. Restricted text allows sub and sup but not b. Full text allows
''' nested marks only if every mark is closed in reverse order of opening and none is closed without
''' being opened.
''' </summary>
Public Class FormatTests
    <Fact>
    Sub FormattedTextTakesOnlyKnownClosedNestedMarks()
        Dim Restricted As New txtFormat(ModelAttrDef.txtFormatType.RestrictedFormattedText)
        Dim Full As New txtFormat(ModelAttrDef.txtFormatType.FullFormattedText)
        Assert.True(Restricted.IsValidFormat("H<sub>2</sub>O без <sup>разметки</sup>"))
        Assert.False(Restricted.IsValidFormat("<b>K</b>"))
        Assert.True(Full.IsValidFormat("<b>K<sub>1</sub></b>"))
        Assert.False(Full.IsValidFormat("<b>K<i>1</b></i>"))
        Assert.False(Full.IsValidFormat("<u>K"))
        Assert.False(Full.IsValidFormat("K</i>"))
    End Sub
End Class
