Imports Xunit

''' <summary>025's sidewalk run by the host's corridor on road.xml (REBUILDCORRIDOR, then LIST).</summary>
Public Class MileVioTests

    <Fact>
    Public Sub FourTargetsSetTheSidewalkEdgesAndSlope()
        ' Front line 5 right on a profile 0.3 up, back line 11 right on a profile 0.42 up; the outside strip goes on at
        ' 0.02 for 2.
        Dim listed As String = Section("Walks", "0", "Targets")
        Assert.Contains("point n=2 offset=5 elevation=100.3 codes=SidewalkIn", listed)
        Assert.Contains("point n=3 offset=11 elevation=100.42 codes=SidewalkOut", listed)
        Assert.Contains("point n=4 offset=13 elevation=100.46 codes=", listed)
        Assert.Contains("point n=6 offset=11 elevation=100.09 codes=", listed)
        Assert.Contains("link n=1 points=2 3 codes=Top,Sidewalk", listed)
        Assert.Contains("shape n=0 links=1 4 5 3 codes=Sidewalk", listed)
    End Sub

    <Fact>
    Public Sub FourTargetsOnTheLeftSetTheRailPostOnTheSidewalkTop()
        ' Front 3 left at 0.3 up, back 9 left at 0.42 up: 0.02 rising outward; the post 0.375 in from the back, 0.0075
        ' below it, and the notch 0.75 in from the back 0.015 below the footing bottom.
        Dim listed As String = Section("Walks", "0", "RailLeft")
        Assert.Contains("point n=10 offset=-8.625 elevation=100.4125 codes=Rail", listed)
        Assert.Contains("point n=8 offset=-8.25 elevation=99.405 codes=", listed)
    End Sub

    <Fact>
    Public Sub WithoutTargetsTheWidthsAndSlopesAreTheTypedOnes()
        ' Inside 3 at 0.02, sidewalk 5 at 0.02 (5 x 0.02 = 0.1), 0.33 deep.
        Dim listed As String = Section("Walks", "0", "Plain")
        Assert.Contains("point n=2 offset=3 elevation=100.06 codes=SidewalkIn", listed)
        Assert.Contains("point n=3 offset=8 elevation=100.16 codes=SidewalkOut", listed)
        Assert.Contains("point n=5 offset=3 elevation=99.73 codes=", listed)
    End Sub

    <Fact>
    Public Sub DitchPutsTheSidewalkBeyondItAndTheRailNotchesTheFooting()
        ' Ditch: 1 + 1 + 1 + 1 = 4 out, -0.03 at its end. Notch 1 - 0.33 + 0.75 = 1.42 in from the back bottom, the
        ' footing 1.0 below the back top; the post 0.375 in from the back, 3.5 high.
        Dim listed As String = Section("Walks", "0", "Ditched")
        Assert.Contains("point n=4 offset=4 elevation=99.97 codes=", listed)
        Assert.Contains("point n=12 offset=12 elevation=99.16 codes=BSWK_Bottom", listed)
        Assert.Contains("point n=14 offset=10.58 elevation=99.8016 codes=", listed)
        Assert.Contains("point n=15 offset=11.625 elevation=100.1525 codes=Rail", listed)
        Assert.Contains("point n=18 offset=11.526042 elevation=103.650521 codes=", listed)
        Assert.Contains("shape n=0 links=5 8 11 10 9 7 codes=Sidewalk", listed)
        Assert.Contains("shape n=1 links=12 13 14 15 codes=Rail", listed)
    End Sub

    <Fact>
    Public Sub BackTargetAloneOnTheLeftCarriesTheInsideSlopeToTheFront()
        ' Back line 9 left: the front 5 in from it at -4, 4 x 0.02 = 0.08 up.
        Dim listed As String = Section("Walks", "0", "BackLeft")
        Assert.Contains("point n=2 offset=-4 elevation=100.08 codes=SidewalkIn", listed)
        Assert.Contains("point n=3 offset=-9 elevation=100.18 codes=SidewalkOut", listed)
    End Sub

    <Fact>
    Public Sub TargetsThatCannotBeReachedWarnAndAFailedProfileDrawsNothing()
        Assert.DoesNotContain("point n=", Section("Walks", "0", "Lost"))
        Dim recorded As String = Errors("Walks")
        Assert.Contains("Warning TargetNotFound: Target object not found (FSWKOffsetTarget).", recorded)
        Assert.Contains("Error LogicalNameNotFound: Unable to Compute Elevation Target (FSWKProfileTarget).", recorded)
    End Sub

End Class
