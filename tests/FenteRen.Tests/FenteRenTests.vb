Imports System.IO
Imports Xunit

''' <summary>049's mill and resurface run by the host's corridor on road.xml (REBUILDCORRIDOR, then LIST), and its log.</summary>
Public Class FenteRenTests

    <Fact>
    Public Sub SurfaceWithinToleranceIsMilledAtConstantDepthAndOverlaid()
        ' EG falls 0.24 over 12 (-0.02, within -0.07 to 0.03): the mill bottom runs 0.33 under it, the overlay refills it.
        Dim listed As String = Section("Mill", "0", "Right")
        Assert.Contains("point n=1 offset=12 elevation=99.76 codes=", listed)
        Assert.Contains("point n=2 offset=12 elevation=99.43 codes=", listed)
        Assert.Contains("point n=3 offset=0 elevation=99.67 codes=", listed)
        Assert.Contains("link n=9 points=5 7 codes=Overlay,Top,SlopeLabel", listed)
        Assert.Contains("shape n=0 links=4 5 6 7 codes=Mill", listed)
        Assert.Contains("shape n=1 links=8 9 10 11 codes=Overlay", listed)
        ' Second, hung at 12 past a lane rising 0.05 on SHOULDER, samples its own width, falling 0.06: milled 0.33 under it.
        Assert.Contains("point n=2 offset=24 elevation=99.55 codes=", Section("Shoulder", "0", "Second"))
        ' Left on STEEP, its outside sample at a line 11 left, falling 0.05 outward (within tolerance): milled 0.33 under it.
        Assert.Contains("point n=2 offset=-12 elevation=99.07 codes=", Section("Overbuild", "0", "Left"))
    End Sub

    <Fact>
    Public Sub SurfaceOutOfToleranceIsMilledBetweenTheDepthsAndOverbuilt()
        ' STEEP rises 0.05: only scenario 4 fits, the bottom from 0.001 under the inside to 0.67 under the outside
        ' (100.6 - 0.67 = 99.93), an overbuild 0.04 thick outside rising at -0.02 inward, the overlay on it.
        Dim listed As String = Section("Overbuild", "0", "Right")
        Assert.Contains("point n=2 offset=12 elevation=99.93 codes=", listed)
        Assert.Contains("point n=3 offset=0 elevation=99.999 codes=", listed)
        Assert.Contains("point n=5 offset=12 elevation=99.97 codes=", listed)
        Assert.Contains("point n=6 offset=0 elevation=100.21 codes=", listed)
        Assert.Contains("shape n=1 links=8 9 10 11 codes=Overbuild", listed)
        Assert.Contains("output name=DesiredSlope value=0.04999999", listed) ' the rise over the width, sampled 1 inside each edge
    End Sub

    <Fact>
    Public Sub MillBottomCrossingTheGroundFourTimesAlternatesMillAndOverbuild()
        ' WAVY dips to 99.5 at 3 and 9: the bottom 0.33 under the level top crosses it at 1.98, 4.02, 7.98 and 10.02, also
        ' with the insertion 0.2 under the surface (LOW); mill to 1.98, overbuild to 4.02, mill to 7.98 (closed along the
        ' bottom), overbuild to 10.02, mill to the edge.
        Dim listed As String = Section("Wavy", "0", "Right")
        Assert.Contains("point n=18 offset=4.02 elevation=99.67 codes=", listed)
        Assert.Contains("point n=19 offset=7.98 elevation=99.67 codes=", listed)
        Assert.Contains("link n=16 points=19 18 codes=Mill", listed)
        Assert.Contains("shape n=2 links=16 17 18 19 codes=Mill", listed)
        Assert.Contains("point n=25 offset=10.02 elevation=99.67 codes=", listed)
        Assert.Contains("shape n=3 links=20 21 22 23 codes=Overbuild", listed)
        ' Second, inserted on Right's outside edge (offset 12, elevation 100), over WAVY's dips at 15 and 21: the same
        ' crossings and pieces 12 further out (13.98, 16.02, 19.98, 22.02).
        listed = Section("Wavy", "0", "Second")
        Assert.Contains("point n=8 offset=12.5 elevation=99.916667 codes=", listed)
        Assert.Contains("point n=14 offset=15 elevation=99.5 codes=", listed)
        Assert.Contains("point n=11 offset=16.02 elevation=99.67 codes=", listed)
        Assert.Contains("point n=21 offset=18 elevation=100 codes=", listed)
        Assert.Contains("point n=34 offset=22.02 elevation=99.67 codes=", listed)
        Assert.Contains("point n=36 offset=24 elevation=100 codes=", listed)
        Assert.Contains("shape n=4 links=27 28 29 codes=Mill", listed)
    End Sub

    <Fact>
    Public Sub MillDepthOverTheMaximumDrawsOnlyTheErrorLink()
        Assert.Contains("link n=0 points=0 1 codes=Mill and Overlay Error", Section("TooDeep", "0", "Right"))
        Assert.Contains("Mill Depth > Maximum Mill Depth (FenteRen)", Errors("TooDeep"))
    End Sub

    <Fact>
    Public Sub OverlayWithNoRoomLeftDrawsOnlyTheErrorLink()
        ' Hold 1 on STEEP: the overbuild tops the insertion point, leaving the overlay -0.329; the mill's top corners stand.
        Dim listed As String = Section("Hold", "0", "Right")
        Assert.Contains("link n=0 points=0 1 codes=Mill and Overlay Error", listed)
        Assert.Contains("point n=1 offset=12 elevation=100.6 codes=Mill and Overlay Error", listed)
        Assert.DoesNotContain("shape", listed)
    End Sub

    <Fact>
    Public Sub ShapesThatCannotBeBuiltAreFlaggedInTheLog()
        ' PastSurface is drawn at 100, past SHORT's end at 50: no ground can be sampled there, so no shape is built.
        Section("PastSurface", "100", "Right")
        Dim log As String() = IO.File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PastSurface", "FenteRen_GeometryLog-100-100.csv"))
        Assert.EndsWith(",WARNING: Shapes could not be built", log(6))
    End Sub

    <Fact>
    Public Sub LayoutModeDrawsThePlaceholderMirroredToTheLeft()
        ' Width 12 at -0.02: point 1 0.24 down at -12; the friction course 0.05 on the overlay's top.
        Dim listed As String = Section("Preview", "0", "Left")
        Assert.Contains("point n=1 offset=-12 elevation=99.76 codes=Overlay", listed)
        Assert.Contains("point n=10 offset=-12 elevation=99.81 codes=FrictionCourse", listed)
        Assert.Contains("shape n=2 links=8 9 10 11 codes=FrictionCourse", listed)
    End Sub

    <Fact>
    Public Sub RegionLogIsWrittenBesideTheDrawingInTheCorridorsFolder()
        Section("Mill", "0", "Right")
        Dim file As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Mill", "FenteRen_GeometryLog-0-100.csv")
        Assert.True(IO.File.GetLastWriteTime(file) >= Process.GetCurrentProcess().StartTime) ' not an earlier run's
        Dim log As String() = IO.File.ReadAllLines(file)
        Assert.Equal("Corridor Name: Mill", log(0))
        Assert.Equal("Assembly Name: Resurface", log(2))
        Assert.Equal(9, log.Length)
        Assert.StartsWith("Right-Right,50,0,100,+ 0,100,- 0,12,99.76,", log(7))
        ' Overbuild's Left: its outside edge at 12 left.
        log = IO.File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Overbuild", "FenteRen_GeometryLog-0-0.csv"))
        Assert.StartsWith("Left-Left,0,0,100,+ 0,100,- 1,-12,", log(7))
    End Sub

    <Fact>
    Public Sub LogNamedAsAProgramIsWrittenButNotOpened()
        ' Batch names its log .bat with ShowLogFile 1: it is written, but not started (a start fails here with a message).
        Dim session As New Host.Session()
        session.Open(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "road.xml"))
        Assert.DoesNotContain("Could not write to log file", session.Run("REBUILDCORRIDOR"))
        Assert.True(IO.File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Batch", "FenteRen_GeometryLog.bat")))
    End Sub

End Class
