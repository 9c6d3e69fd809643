Imports Xunit

''' <summary>043's lanes run by the host's corridor on road.xml (REBUILDCORRIDOR, then LIST).</summary>
Public Class LaneTests

    <Fact>
    Public Sub LaneFollowsItsWidthTargetFromItsOriginAndItsProfileTarget()
        ' Inner: 8 at -0.02 from 100. Outer hangs from Inner's edge (8, 99.84): target line 20 right gives 20 - 8 = 12, and
        ' the edge profile 0.24 below over 12 gives -0.02, so its edge is at (20, 99.6).
        Assert.Contains("point n=1 offset=8 elevation=99.84 codes=Lane", Section("Lanes", "0", "Inner"))
        Dim outer As String = Section("Lanes", "0", "Outer")
        Assert.Contains("subassembly name=Outer offset=8 elevation=99.84", outer)
        Assert.Contains("point n=1 offset=20 elevation=99.6 codes=Lane", outer)
        Assert.Contains("link n=0 points=0 1 codes=Top,SlopeLabel", outer)
        Assert.Contains("output name=Slope value=-0.02", outer)
        ' The outside safety edge runs (0.125 + 0.5) / tan 30° ≈ 1.083 past the pavement at the lane slope, its shape
        ' coded with CodeSafetyEdge.
        Assert.Contains("offset=21.082532 elevation=98.953349 codes=EPS", outer)
        Assert.Contains("shape n=2 links=8 9 10 codes=Pave3", outer)
    End Sub

    <Fact>
    Public Sub LaneWithCurbFollowsItsTargetOnTheLeftWithTheAlignmentsSuperelevation()
        ' Hangs from InnerLeft's edge at -10; target 24 left gives 24 - 10 = 14; the left outside lane slope -0.02 puts the
        ' edge 0.28 lower, and the curb lip a quarter inch below it.
        Dim curb As String = Section("Lanes", "100", "Curb")
        Assert.Contains("point n=1 offset=-24 elevation=101.52 codes=Lane", curb)
        Assert.Contains("point n=2 offset=-24 elevation=101.499167 codes=Flange", curb)
        Assert.Contains("codes=Flowline_Gutter", curb)
        Assert.Contains("links=5 6 7 8 9 10 codes=Curb" & vbLf, curb & vbLf)
        Assert.Contains("codes=Top,TopCurb", curb)
    End Sub

    <Fact>
    Public Sub SuperelevationOfTheCurveSetsTheLaneSlopeByStation()
        Assert.Contains("point n=1 offset=12 elevation=49.76 codes=Lane", Section("Curve", "0", "Lane"))
        ' Halfway between -0.02 at 0 and 0.06 at 150: 0.02, so the edge is 0.24 higher.
        Assert.Contains("point n=1 offset=12 elevation=50.24 codes=Lane", Section("Curve", "75", "Lane"))
        Assert.Contains("point n=1 offset=12 elevation=50.72 codes=Lane", Section("Curve", "150", "Lane"))
    End Sub

    <Fact>
    Public Sub LayoutModeKeepsTheTypedWidthAndSlope()
        Assert.Contains("point n=1 offset=12 elevation=99.76 codes=Lane", Section("Preview", "0", "Lane"))
    End Sub

    <Fact>
    Public Sub PavementDepthOfZeroRecordsAnErrorAndDrawsNothing()
        Assert.DoesNotContain("point n=", Section("Checks", "0", "NoPavement"))
        Assert.Contains("Error ShapeError: Pavement depth must be greater then zero! (NoPavement)", Errors("Checks"))
    End Sub

    <Fact>
    Public Sub PavementAsDeepAsTheCurbFrontStillGetsItsBase()
        ' Pavement 1 at the front curb height: 0.625 below an edge that falls to the curb (its front a quarter inch lower),
        ' 0.5 below one that rises to it (the curb bottom). The base starts under pavement 2 (0.5 deep) at the origin.
        Assert.Contains("offset=0 elevation=98.875 codes=ETWBase", Section("Checks", "0", "Deep"))
        Assert.Contains("offset=0 elevation=99 codes=ETWBase", Section("Checks", "0", "DeepRising"))
        Assert.DoesNotContain("(Deep", Errors("Checks"))
    End Sub

End Class
