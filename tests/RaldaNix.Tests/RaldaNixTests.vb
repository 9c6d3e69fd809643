Imports Xunit

''' <summary>015's wall drainage ditch run by the host's corridor on road.xml (REBUILDCORRIDOR, then LIST).</summary>
Public Class RaldaNixTests

    <Fact>
    Public Sub DefaultDitchHasItsLiningBelowTheFlowSurface()
        ' Vertical wall, back slope 1: vertices 0 (0, 0), 1 (0.33, 0), 2 (0.33, -0.5), 3 (1.83, -0.5), 4 (2.33, 0),
        ' 7 (0, -0.83); 5 is vertex 4 moved 0.33 square off the back slope, 6 where that meets the lining bottom.
        Dim listed As String = Section("Ditches", "0", "Default")
        Assert.Contains("point n=3 offset=0 elevation=99.17 codes=Ditch", listed)
        Assert.Contains("point n=4 offset=1.83 elevation=99.5 codes=FlowlineDitch,Ditch", listed)
        Assert.Contains("point n=5 offset=2.33 elevation=100 codes=DitchOut,Ditch", listed)
        Assert.Contains("point n=6 offset=2.563345 elevation=99.766655 codes=Ditch", listed)
        Assert.Contains("point n=7 offset=1.96669 elevation=99.17 codes=Ditch", listed)
        Assert.Contains("link n=5 points=6 7 codes=DitchBottom,Datum", listed)
        Assert.Contains("shape n=0 links=0 1 2 3 4 5 6 7 codes=Ditch", listed)
    End Sub

    <Fact>
    Public Sub SlopedWallOnTheLeftKeepsTheLiningOutsideAndCapsItVertically()
        ' Wall slope 0.5: vertex 7 at (-1.66, -0.83); the inner wall face 0.33 square to it meets the top at -0.737902.
        ' The vertical cap drops from vertex 4 (-3.737902, 0) to the moved back slope.
        Dim listed As String = Section("Ditches", "0", "SlopedWall")
        Assert.Contains("point n=1 offset=-1.66 elevation=99.17 codes=Ditch", listed)
        Assert.Contains("point n=2 offset=-0.737902 elevation=100 codes=Ditch", listed)
        Assert.Contains("point n=6 offset=-3.737902 elevation=99.53331 codes=Ditch", listed)
        Assert.Contains("point n=7 offset=-3.374593 elevation=99.17 codes=Ditch", listed)
    End Sub

    <Fact>
    Public Sub InsertionAtTheDitchOutPointBuildsTowardTheWall()
        ' Back index 3: 1/3, so the 0.5 deep flowline lies 1.5 out; the wall at slope 1 gets its outer top corner 0.33
        ' square to it, at 3.5 + 0.33 x 1.414.
        Dim listed As String = Section("Ditches", "0", "FromOut")
        Assert.Contains("point n=1 offset=1.5 elevation=99.5 codes=FlowlineDitch,Ditch", listed)
        Assert.Contains("point n=4 offset=3.96669 elevation=100 codes=Ditch,DitchIn", listed)
        Assert.Contains("point n=6 offset=1.446448 elevation=99.17 codes=Ditch", listed)
        Assert.Contains("point n=7 offset=-0.104355 elevation=99.686935 codes=Ditch", listed)
    End Sub

    <Fact>
    Public Sub WallSlopeIndexThreeIsOneInThreeAndTheBackSlopeTakesTheSlopeCodes()
        ' Wall slope 1/3, as back index 3: vertex 7 at (0.83 x 3, -0.83); the 0.5 deep wall face spans 1.5. The back
        ' slope link carries LinkCodeSlope beside the top codes.
        Dim listed As String = Section("Ditches", "0", "ThirdWall")
        Assert.Contains("point n=1 offset=2.49 elevation=99.17 codes=Ditch", listed)
        Assert.Contains("point n=3 offset=2.543552 elevation=99.5 codes=FlowlineDitch,Ditch", listed)
        Assert.Contains("link n=3 points=4 5 codes=Top,DitchTop,Ditch,BackSlope", listed)
    End Sub

    <Fact>
    Public Sub VerticalBackEndsInACapAsWideAsTheLining()
        Dim listed As String = Section("Ditches", "0", "VerticalBack")
        Assert.Contains("point n=6 offset=2.16 elevation=100 codes=DitchOut,Ditch", listed)
        Assert.Contains("point n=7 offset=2.16 elevation=99.17 codes=Ditch", listed)
        Assert.Contains("link n=5 points=6 7 codes=Ditch", listed)
    End Sub

End Class
