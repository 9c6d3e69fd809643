Imports PayitemNormalize
Imports Xunit

Public Class NormalizePayItemTests

    <Fact>
    Public Sub Normalize_PadsThreeGroupsToTenCharacters()
        Assert.Equal("0001 23  4", NormalizePayItem.Normalize("1-23-4"))
    End Sub

    <Theory>
    <InlineData("12", "0012")>
    <InlineData("12345", "1234  5")>
    <InlineData("12345678", "1234567  8")>
    <InlineData("A12-3", "A0012  3")>
    <InlineData("1234-56789", "1234 56789")>
    <InlineData("1  -  23", "0001 23")>
    Public Sub Normalize_PadsEachGroupToItsSlot(payItemId As String, expected As String)
        Assert.Equal(expected, NormalizePayItem.Normalize(payItemId))
    End Sub

    <Theory>
    <InlineData(Nothing)>
    <InlineData(" - ")>
    <InlineData("A")>
    <InlineData("1-2-3-4")>
    <InlineData("12345678901")>
    <InlineData("12345-4567")>
    <InlineData("12345678-1")>
    Public Sub Normalize_ReturnsTheInputWhenItCanNotBeNormalized(payItemId As String)
        Assert.Equal(payItemId, NormalizePayItem.Normalize(payItemId))
    End Sub

End Class
