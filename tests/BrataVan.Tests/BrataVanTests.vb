Imports Xunit

''' <summary>029's driveway slabs run by the host's corridor on road.xml (REBUILDCORRIDOR, then LIST).</summary>
Public Class BrataVanTests

    <Fact>
    Public Sub Slab1TakesItsTypeOrReachesItsTarget()
        ' Type 5: 7 wide, rising 1, 0.5 thick; closed by four links into one shape.
        Dim typed As String = Section("Driveways", "0", "Typed")
        Assert.Contains("point n=1 offset=7 elevation=101 codes=Top", typed)
        Assert.Contains("point n=3 offset=0 elevation=99.5 codes=Datum", typed)
        Assert.Contains("shape n=0 links=0 1 2 3 codes=Driveway", typed)
        ' Hanging from its edge at 7: the line 17.6 right gives 10.6, and the slab ends on the line.
        Assert.Contains("point n=1 offset=17.6 elevation=102 codes=Top", Section("Driveways", "0", "ToLine"))
    End Sub

    <Fact>
    Public Sub Slab1OnTheLeftIsDrawnToTheLeft()
        ' Type 5 with Side 1 and no target: 7 wide to the left, rising 1, as its layout preview.
        Dim typed As String = Section("Driveways", "0", "TypedLeft")
        Assert.Contains("point n=1 offset=-7 elevation=101 codes=Top", typed)
        Assert.Contains("point n=2 offset=-7 elevation=100.5 codes=Datum", typed)
    End Sub

    <Fact>
    Public Sub Slab2RunsAtItsSlopeToItsTarget()
        Assert.Contains("point n=1 offset=5 elevation=100.1 codes=Top", Section("Driveways", "0", "Pad"))
        ' 17.6 wide at 0.02: 0.352 up, 0.5 thick.
        Dim toLine As String = Section("Driveways", "0", "PadToLine")
        Assert.Contains("point n=1 offset=17.6 elevation=100.352 codes=Top", toLine)
        Assert.Contains("point n=2 offset=17.6 elevation=99.852 codes=Datum", toLine)
        Assert.Contains("shape n=0 links=0 1 2 3 codes=Driveway", toLine)
    End Sub

    <Fact>
    Public Sub Slab2OnTheLeftRunsItsOffsetToTheLeft()
        ' DrivewayPad2Offset 8 with Side 1 and no target: 8 to the left, 0.16 up at 0.02, as toward a target on the left.
        Assert.Contains("point n=1 offset=-8 elevation=100.16 codes=Top", Section("Driveways", "0", "PadLeft"))
    End Sub

    <Fact>
    Public Sub Slab3TiesToTheSurfaceWhereItsTriggerIs()
        ' At -0.04 from 100 the slab meets the surface at 99.5 12.5 right.
        Dim tied As String = Section("Driveways", "0", "Tied")
        Assert.Contains("point n=1 offset=12.5 elevation=99.5 codes=Top", tied)
        Assert.Contains("point n=2 offset=12.5 elevation=99 codes=Datum", tied)
        Assert.Contains("shape n=0 links=0 1 2 3 codes=Driveway", tied)
        ' The trigger line ends at station 50: nothing at 100.
        Assert.DoesNotContain("point n=", Section("Driveways", "100", "Tied"))
        ' A surface the slab can't reach either way.
        Assert.DoesNotContain("point n=", Section("Driveways", "0", "Untied"))
        Assert.Contains("Error UnsupportedOptions: Unable to find tie point for Driveway Slab 3 (DrivewaySlab3)", Errors("Driveways"))
    End Sub

    <Fact>
    Public Sub LayoutDrawsTheTablePreviews()
        ' Slab 1 on the left mirrored to -7; slab 2 always 6 wide rising 0.12.
        Assert.Contains("point n=1 offset=-7 elevation=101 codes=Top", Section("Preview", "0", "Typed"))
        Assert.Contains("point n=1 offset=6 elevation=100.12 codes=Top", Section("Preview", "0", "Pad"))
    End Sub

End Class
