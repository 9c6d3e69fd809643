Imports Xunit

''' <summary>037's retaining wall run by the host's corridor on road.xml (REBUILDCORRIDOR, then LIST).</summary>
Public Class MineLorTests

    <Fact>
    Public Sub WallTopFollowsTheProfileAboveTheConnector()
        ' Built upward on the left: the profile 105 over the origin 100 gives a height of 5, the footing top 2 (the cover)
        ' below the origin, the hinge 0.033 back and 0.33 down at slope 0.1, the footing 3.5 wide from -0.5 to 3 (mirrored).
        Dim wall As String = Section("Walls", "0", "ToProfile")
        Assert.Contains("point n=1 offset=0 elevation=105 codes=RWTop", wall)
        Assert.Contains("point n=3 offset=-0.533 elevation=104.67 codes=RWHinge", wall)
        Assert.Contains("point n=4 offset=-1.2 elevation=98 codes=", wall)
        Assert.Contains("point n=5 offset=-3 elevation=98 codes=", wall)
        Assert.Contains("point n=11 offset=0.5 elevation=97.33 codes=", wall)
        Assert.Contains("shape n=0 links=0 1 2 3 4 5 6 7 8 9 10 11 12 13 codes=RWall", wall)
        Assert.Contains("output name=WallBackSlope value=0.1", wall)
    End Sub

    <Fact>
    Public Sub WithoutProfileTheWallHangsFromItsHingeByItsHeight()
        ' Insertion 1: the connector is the hinge; the wall top 0.33 above it, the face 6 below the top (height 8 less
        ' cover 2), the footing top at -8, the back face reaching 7.67 x 0.1 back at the footing.
        Dim wall As String = Section("Walls", "0", "Down")
        Assert.Contains("point n=2 offset=0.533 elevation=100.33 codes=RWTop", wall)
        Assert.Contains("point n=3 offset=0.533 elevation=94 codes=RWFront", wall)
        Assert.Contains("point n=5 offset=1.033 elevation=92 codes=", wall)
        Assert.Contains("point n=11 offset=-2.467 elevation=91.33 codes=", wall)
        Assert.Contains("point n=13 offset=-0.767 elevation=92 codes=", wall)
        Assert.Contains("link n=3 points=3 4 codes=Wall", wall)
    End Sub

    <Fact>
    Public Sub DefaultBackSlopeKeepsTheBackFaceBehindTheHeel()
        ' Every parameter at its default: the back face runs 7.67 x 0.06 back to the footing top, the heel 2.48 back.
        Dim wall As String = Section("Walls", "0", "Default")
        Assert.Contains("point n=11 offset=-2.4802 elevation=91.33 codes=", wall)
        Assert.Contains("point n=13 offset=-0.4602 elevation=92 codes=", wall)
    End Sub

    <Fact>
    Public Sub ProfileOnTheWrongSideOfTheConnectorWarnsAndDrawsNothing()
        ' Built downward, but the profile is 5 above the connector.
        Assert.DoesNotContain("point n=", Section("Walls", "0", "Below"))
        Assert.Contains("Top of wall is lower than face of wall connector  (Below)", Errors("Walls"))
    End Sub

End Class
