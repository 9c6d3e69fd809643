Imports Xunit

''' <summary>020's curbs run by the host's corridor on road.xml (REBUILDCORRIDOR, then LIST).</summary>
Public Class DallaVikTests

    <Fact>
    Public Sub CurbType0AtTheFlowLineDrawsTheCurbAndTheBase()
        ' Flow (0, 0), bottom (0, -1.083) to (0.75, -1.083), back (0.75, 0.417), face (0, 0.167); the base reaches 0.333
        ' past the back and 0.667 down, the datum on its bottom.
        Dim listed As String = Section("Curbs", "0", "Type0")
        Assert.Contains("point n=3 offset=0.75 elevation=100.416667 codes=BackCurb", listed)
        Assert.Contains("point n=4 offset=0 elevation=100.166667 codes=Face_Curb", listed)
        Assert.Contains("point n=6 offset=1.083 elevation=98.249667 codes=Base_Outside", listed)
        Assert.Contains("link n=7 points=6 7 codes=Datum", listed)
        Assert.Contains("shape n=1 links=5 6 7 8 codes=Base", listed)
    End Sub

    <Fact>
    Public Sub CurbType1AtTheBackOnTheLeftWithoutBaseHasTheDatumOnTheCurbBottom()
        ' The face is measured from the back: 0.5 left, level with it; the flow line 1.5 - 1 = 0.5 below.
        Dim listed As String = Section("Curbs", "0", "Type1Back")
        Assert.Contains("point n=3 offset=-0.666667 elevation=99.5 codes=Flowline_Gutter", listed)
        Assert.Contains("point n=4 offset=-0.5 elevation=100 codes=Face_Curb", listed)
        Assert.Contains("link n=1 points=1 2 codes=Datum", listed)
        Assert.DoesNotContain("shape n=1", listed)
    End Sub

    <Fact>
    Public Sub TypeRAOnAFlatLaneDrawsTheCurbAtTheLip()
        ' Lip (0, 0), bottoms (-0.001, -0.75) and (2.249, -0.75), back (2.248, 0.25), face (1.498, 0.1667), flowline (1.497, 0).
        Dim listed As String = Section("Curbs", "0", "Flat")
        Assert.Contains("point n=2 offset=2.249 elevation=99.25 codes=BottomCurb", listed)
        Assert.Contains("point n=4 offset=1.498 elevation=100.1667 codes=Face_Curb", listed)
        Assert.Contains("point n=5 offset=1.497 elevation=100 codes=Flowline_Gutter", listed)
        Assert.Contains("shape n=1 links=6 7 8 9 10 codes=Base", listed)
    End Sub

    <Fact>
    Public Sub TypeRAFollowsTheSuperelevationAndPublishesTheSlope()
        ' The right outside lane slope -0.02 tilts the 2.25 bottom: 2.2496 across, 0.045 down.
        Dim listed As String = Section("Curbs", "0", "Super")
        Assert.Contains("point n=2 offset=2.24855 elevation=99.205009 codes=BottomCurb", listed)
        Assert.Contains("output name=AdjLaneSlope value=-0.02", listed)
    End Sub

    <Fact>
    Public Sub TypeRAAtTheBackOnTheLeftFollowsTheTypedSlope()
        ' Slope 0.02 on the left: the bottom runs 2.2496 left and 0.045 up; the lip sits 0.75 above it.
        Dim listed As String = Section("Curbs", "0", "BackLeft")
        Assert.Contains("point n=0 offset=0 elevation=100 codes=BackCurb", listed)
        Assert.Contains("point n=2 offset=-2.24855 elevation=99.044991 codes=BottomCurb", listed)
        Assert.Contains("point n=3 offset=-2.24755 elevation=99.794991 codes=Flange", listed)
        Assert.DoesNotContain("shape n=1", listed)
        Assert.DoesNotContain("ParameterNotFound", Errors("Curbs"))
    End Sub

    <Fact>
    Public Sub TypeRAAtTheBackCodesItsTopAndBottomAsAtTheLip()
        ' From the lip over the flowline and the face to the back: curb top; the bottom: datum; the upright ends: none.
        Dim listed As String = Section("Curbs", "0", "BackLeft")
        Assert.Contains("link n=0 points=0 1 codes=" & vbLf, listed)
        Assert.Contains("link n=1 points=1 2 codes=Datum", listed)
        Assert.Contains("link n=3 points=3 4 codes=TopCurb", listed)
        Assert.Contains("link n=5 points=5 0 codes=TopCurb", listed)
    End Sub

End Class
