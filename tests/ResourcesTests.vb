Imports FnetResources
Imports SizingCorrelation
Imports Xunit

Public Class ResourcesTests

    <Fact>
    Public Sub GetString_KnownKey_GivesTheTypedText()
        ' The second assertion expects the English text, so it depends on the culture the tests
        ' run under.
        Assert.Equal(Resources.Column_name, ResourceHelper.GetString("Column_name"))
        Assert.Equal("Name", ResourceHelper.GetString("Column_name"))
        Assert.Equal(ResourcesMessage.Message_NoPrinter, ResourceHelper.GetString("Message_NoPrinter"))
    End Sub

    <Fact>
    Public Sub GetString_MissingKey_GivesTheKey()
        ' An unknown key comes back unchanged.
        Assert.Equal("Column_FlareTip1", ResourceHelper.GetString("Column_FlareTip1"))
    End Sub

    <Theory>
    <InlineData("D", 0.11)>
    <InlineData("J", 1.287)>
    <InlineData("T", 26.0)>
    <InlineData(" j ", 1.287)>
    Public Sub OrificeAreaFromCode_StandardLetter_GivesAreaInSquareMetres(code As String, squareInches As Double)
        ' 1 in² = 0.00064516 m², for example J: 1.287 × 0.00064516 ≈ 0.00083032 m². Padding is
        ' trimmed and case ignored, so " j " gives J.
        Assert.Equal(squareInches * 0.00064516, Correlation.OrificeAreaFromCode(code), 12)
    End Sub

    <Theory>
    <InlineData("I")>
    <InlineData("")>
    Public Sub OrificeAreaFromCode_UnknownCode_GivesZero(code As String)
        ' An unknown letter or an empty code gives 0 rather than throwing.
        Assert.Equal(0.0, Correlation.OrificeAreaFromCode(code))
    End Sub

End Class
