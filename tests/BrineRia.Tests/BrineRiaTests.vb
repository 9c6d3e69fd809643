Imports Xunit

''' <summary>040's barrier walls run by the host's corridor on road.xml (REBUILDCORRIDOR, then LIST).</summary>
Public Class BrineRiaTests

    <Fact>
    Public Sub BackFaceEndsAtTheFinishGradeTargetAndTheShapeTakesItsCode()
        ' Origin 100, target 101.5: point 5 level with the target; the footing top 2 down, 3.25 wide from -1 to 2.25.
        Dim wall As String = Section("Walls", "0", "Front")
        Assert.Contains("point n=4 offset=1.25 elevation=102.666667 codes=Barrier", wall)
        Assert.Contains("point n=5 offset=1.25 elevation=101.5 codes=Barrier", wall)
        Assert.Contains("point n=9 offset=-1 elevation=97 codes=Barrier", wall)
        ' The codes typed in "BottomLinkCode" and "ShapeCode" go before the defaults.
        Assert.Contains("link n=8 points=8 9 codes=Footing,Barrier,Datum", wall)
        Assert.Contains("shape n=0 links=0 1 2 3 4 5 6 7 8 9 10 11 codes=Wall,Barrier", wall)
    End Sub

    <Fact>
    Public Sub FromTheBackOnTheLeftTheToeSitsOnTheTarget()
        ' Insertion 1, left: the footing top 2 below the target (99.5), the barrier toe at the target 1.25 left, the
        ' outline closing 1/24 short of the origin.
        Dim wall As String = Section("Walls", "0", "Back")
        Assert.Contains("point n=1 offset=0 elevation=99.5 codes=Barrier", wall)
        Assert.Contains("point n=4 offset=-2.25 elevation=98.5 codes=Barrier", wall)
        Assert.Contains("point n=7 offset=-1.25 elevation=101.5 codes=Barrier", wall)
        Assert.Contains("point n=11 offset=-0.041667 elevation=104.166667 codes=Barrier", wall)
        Assert.DoesNotContain("(Back)", Errors("Walls"))
    End Sub

    <Fact>
    Public Sub FixedWallHangs4FeetAndTheLeglessWallIs2Point25Wide()
        ' Type 1: the footing top 4 below the barrier top (32/12 - 4 = -4/3), no target read.
        Assert.Contains("point n=5 offset=1.25 elevation=98.666667 codes=Barrier", Section("Walls", "0", "Fixed"))
        ' Type 2: no front leg, the 2.25 footing ends under the origin, ten points.
        Dim noLeg As String = Section("Walls", "0", "NoLeg")
        Assert.Contains("point n=9 offset=0 elevation=97 codes=Barrier", noLeg)
        Assert.Contains("link n=9 points=9 0 codes=Barrier", noLeg)
        Assert.DoesNotContain("point n=10", noLeg)
    End Sub

    <Fact>
    Public Sub TargetBelowTheSlabIsReportedAndStillDrawn()
        ' Target 97, 3 below the origin: beyond the 32/12 the wall allows.
        Assert.Contains("Error BadCalculation: Finish Grade Elevation target either above back of wall or below top of slab (TooLow)", Errors("Walls"))
        Assert.Contains("point n=5 offset=1.25 elevation=97 codes=Barrier", Section("Walls", "0", "TooLow"))
    End Sub

End Class
