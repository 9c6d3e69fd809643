Imports Xunit

''' <summary>017's barrier wall run by the host's corridor on road.xml (REBUILDCORRIDOR, then LIST).</summary>
Public Class SybeRelTests

    <Fact>
    Public Sub CappedWallWithSheetPileUnderAHigherProfileKeepsItsHeight()
        ' Profile 6 above: the 5 ft wall stays; the back top rises 5 - 8/3 above the 2.333 front. The top spans
        ' 31/48 + 0.5 + 0.5 = 1.646, the pile reaches 0.25 - 8 = -7.75 with the datum on its bottom.
        Dim listed As String = Section("Walls", "100", "Capped")
        Assert.Contains("point n=4 offset=0.604167 elevation=104.666667 codes=Barrier", listed)
        Assert.Contains("point n=5 offset=2.25 elevation=104.666667 codes=Barrier", listed)
        Assert.Contains("point n=15 offset=1.25 elevation=92.25 codes=Wall", listed)
        Assert.Contains("link n=15 points=15 16 codes=Datum", listed)
        Assert.Contains("shape n=0 links=0 1 2 3 4 5 6 7 8 9 10 11 12 codes=Barrier", listed)
        Assert.Contains("shape n=1 links=13 14 15 16 codes=Wall", listed)
    End Sub

    <Fact>
    Public Sub ProfileLowersTheWallButNotBelowTheBarrier()
        ' Profile 4 above: wall 4, so the back top is 4 - 8/3 above the front; 2 above: held at 8/3 + 0.0001.
        Assert.Contains("point n=4 offset=0.604167 elevation=103.666667 codes=Barrier", Section("Walls", "0", "Capped"))
        Assert.Contains("point n=4 offset=0.604167 elevation=102.333433 codes=Barrier", Section("Walls", "50", "Capped"))
    End Sub

    <Fact>
    Public Sub UncappedWallOnTheLeftUnderALowerProfileIsWarnedAndKept()
        ' The top is 31/48 wide; the profile below the insertion only records a warning.
        Dim listed As String = Section("Walls", "0", "Plain")
        Assert.Contains("point n=5 offset=-1.25 elevation=104.666667 codes=Barrier", listed)
        Assert.Contains("shape n=0 links=0 1 2 3 4 5 6 7 codes=Barrier", listed)
        Assert.Contains("Top of Wall profile is below insertion profile (Plain)", Errors("Walls"))
    End Sub

End Class
