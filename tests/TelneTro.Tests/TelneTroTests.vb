Imports Xunit

''' <summary>050's crowned pavement run by the host's corridor on road.xml (REBUILDCORRIDOR, then LIST).</summary>
Public Class TelneTroTests

    <Fact>
    Public Sub CrownIsWhereTheTwoSlopesFromTheEdgesMeet()
        ' Marked point 8 right, 0.04 up: 0.02 up from the origin meets 0.02 up from the edge at (5, 0.1); the crown moves
        ' there (one Crown point) and the first layer's bottom lies 0.33 under it.
        Dim listed As String = Section("Separator", "0", "Crowned")
        Assert.Contains("point n=1 offset=5 elevation=100.1 codes=Crown", listed)
        Assert.Contains("point n=4 offset=5 elevation=99.77 codes=", listed)
        Assert.Single(Text.RegularExpressions.Regex.Matches(listed, "codes=Crown"))
        Assert.Contains("point n=2 offset=8 elevation=100.04 codes=", listed)
        Assert.Contains("codes=SubBase,Datum" & vbLf, listed)
        Assert.Contains("shape n=3 links=18 19 20 21 22 23 codes=SubBase", listed)
    End Sub

    <Fact>
    Public Sub ASkippedLayerLetsTheNextHangFromTheLayerAbove()
        ' Pave2Depth 0: the third layer hangs from the first layer's bottom (99.67) down 0.33, the fourth 1 under it.
        Dim listed As String = Section("Separator", "0", "NoSecond")
        Assert.Contains("point n=6 offset=0 elevation=99.34 codes=", listed)
        Assert.Contains("point n=9 offset=0 elevation=98.34 codes=", listed)
        Assert.Contains("shape n=2 links=12 13 14 15 16 17 codes=SubBase", listed)
    End Sub

    <Fact>
    Public Sub LeftSideMirrorsTheRight()
        ' Side 1, marked point 9 left, 0.04 up: the slopes meet 25 * 0.04 + 4.5 = 5.5 left, 0.11 up; the edge at -9.
        Dim listed As String = Section("Separator", "0", "Left")
        Assert.Contains("point n=1 offset=-5.5 elevation=100.11 codes=Crown", listed)
        Assert.Contains("point n=2 offset=-9 elevation=100.04 codes=", listed)
        Assert.Contains("point n=4 offset=-5.5 elevation=99.78 codes=", listed)
    End Sub

    <Fact>
    Public Sub SlopesThatDoNotMeetLeaveTheCrownAtMidWidth()
        ' Marked point 8 right, 0.4 up: the slopes don't meet within the width, so 4 * 0.02 + 0.2 = 0.28 at offset 4.
        Dim listed As String = Section("Separator", "0", "Raised")
        Assert.Contains("point n=1 offset=4 elevation=100.28 codes=Crown", listed)
        Assert.DoesNotContain("point n=6 offset=5", listed)
    End Sub

    <Fact>
    Public Sub LayoutModeDrawsTheFixedPreview()
        ' Crown at 3, 3 * 0.02 = 0.06 up; the outer edge at 6 held at 0; bottoms 0.33, 0.66, 0.99 and 1.99 down.
        Dim listed As String = Section("Preview", "0", "Crowned")
        Assert.Contains("point n=1 offset=3 elevation=100.06 codes=Crown", listed)
        Assert.Contains("point n=2 offset=6 elevation=100 codes=", listed)
        Assert.Contains("point n=14 offset=6 elevation=98.01 codes=", listed)
    End Sub

    <Fact>
    Public Sub MissingMarkedPointKeepsTheLayoutWidth()
        ' No marked point named "Empty": the width stays 6 and the crown at mid-width, where Slope1 now comes from the
        ' alignment's superelevation (type 7, the right outside lane, -0.02): 3 * -0.02 = -0.06.
        Assert.Contains("point n=1 offset=3 elevation=99.94 codes=Crown", Section("Checks", "0", "NoMark"))
    End Sub

End Class
