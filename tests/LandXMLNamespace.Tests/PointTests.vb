Imports System.IO
Imports Xunit

Public Class PointTests

    Private Shared Function Written(chain As PointValue.SurveyChain) As String
        Dim ms As New MemoryStream()
        Using sw As New StreamWriter(ms)
            chain.Write(sw)
        End Using
        Return Text.Encoding.UTF8.GetString(ms.ToArray()).Replace(vbCrLf, vbLf)
    End Function

    <Fact>
    Public Sub SurveyChainWritesTheCAiCEChainBlock()
        Dim chain As New PointValue.SurveyChain("EP1") With {.Sta = "0", .Zone = "2", .Attr = "breakline", .Code = "EP",
            .Description = "Edge of pavement", .Comments = "<SOLVETRANotes><Comment>new asphalt</Comment></SOLVETRANotes>"}
        chain.Points.AddRange({"PT1-3, ", "PT7"})
        Assert.Equal("*** SURVEY CHAIN ***" & vbLf & "CN: EP1" & vbLf & "ST: 0" & vbLf & "ZN: 2" & vbLf & "JN: 0" & vbLf &
                     "AT: breakline" & vbLf & "FC: EP" & vbLf & "AN: 0" & vbLf & "CP: PT1-3,,PT7" & vbLf &
                     "DS: Edge of pavement" & vbLf & "CM: new asphalt" & vbLf, Written(chain))
    End Sub

    <Fact>
    Public Sub XTWFNDWritesIndentedXmlWithoutDeclaration()
        Dim text As New StringWriter()
        Using writer As New XTWFND(text)
            writer.WriteStartDocument()
            writer.WriteStartElement("a")
            writer.WriteElementString("b", "1")
            writer.WriteEndElement()
        End Using
        Assert.Equal("<a>" & vbLf & "  <b>1</b>" & vbLf & "</a>", text.ToString().Replace(vbCrLf, vbLf))
    End Sub

    <Fact>
    Public Sub SurveyChainLeavesOutSeeCommentDescriptionsAndKeepsPlainComments()
        Dim chain As New PointValue.SurveyChain("C") With {.Description = "See Comment", .Comments = "plain note"}
        Dim text As String = Written(chain)
        Assert.Contains("CP: " & vbLf, text)
        Assert.DoesNotContain("DS:", text)
        Assert.Contains("CM: plain note" & vbLf, text)
    End Sub

    <Fact>
    Public Sub ChainRangeGrowsOnlyWithTheNextNumberOfTheSamePrefix()
        Dim range As New PointValue.ChainRange("PT12")
        Assert.Equal("PT12", range.Range)
        Assert.False(range.Break("PT13"))
        Assert.False(range.Break("PT14"))
        Assert.True(range.Break("PT16"))
        Assert.True(range.Break("XY15"))
        Assert.Equal("PT12-14", range.Range)
        Assert.Equal("", New PointValue.ChainRange().Range)
    End Sub

    <Fact>
    Public Sub DCBucketKeepsEachDescriptionAndCommentOnce()
        Dim bucket As New PointValue.DCBucket()
        bucket.Concatenate("Fence" & vbTab & "<x/>")
        bucket.Concatenate("Fence")
        bucket.Concatenate(" Gate ")
        Assert.Equal("Fence - Gate", bucket.Descriptions)
        Assert.Equal("<x/>", bucket.Comments)
    End Sub

    <Theory>
    <InlineData("5000 10000", PointValue.PointStatus.Normal2pt)>
    <InlineData("5000 10000 100.5", PointValue.PointStatus.Normal3pt)>
    <InlineData("5000", PointValue.PointStatus.Warning)>
    <InlineData("5000  10000 100.5", PointValue.PointStatus.Error)>
    Public Sub PointStatusCountsTheSpaceSeparatedValues(text As String, status As PointValue.PointStatus)
        Assert.Equal(status, New PointValue("PT1", text).Status)
    End Sub

    <Fact>
    Public Sub PointDescriptionSplitsAtTheTabIntoDescriptionAndComment()
        Dim point As New PointValue() With {.Desc = "Manhole" & vbTab & "<n/>" & vbTab & "dropped"}
        Assert.Equal("Manhole", point.PD)
        Assert.Equal("<n/>", point.CM)
        point.Desc = "Tree"
        Assert.Equal("Tree", point.PD)
        Assert.Equal("", point.CM)
    End Sub

End Class
