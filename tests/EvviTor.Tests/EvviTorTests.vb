Imports Xunit

''' <summary>042's subassemblies run by the host's corridor on road.xml (REBUILDCORRIDOR, then LIST).</summary>
Public Class EvviTorTests

    <Fact>
    Public Sub LinkRunsTheEnteredOffsetAtTheEnteredSlope()
        ' Offset 10 at slope -0.02: -0.2 below the profile's 100; the outputs give both ends.
        Dim listed As String = Section("Links", "0", "Plain")
        Assert.Contains("point n=1 offset=10 elevation=99.8 codes=P2", listed)
        Assert.Contains("link n=0 points=0 1 codes=Top,Datum", listed)
        Assert.Contains("output name=End Offset value=10", listed)
        Assert.Contains("output name=End Elevation value=99.8", listed)
    End Sub

    <Fact>
    Public Sub LinkHungFromAnotherMeasuresFromItsOriginAndCanOmitTheLink()
        ' From Plain's end (10, 99.8): 4 further out at 0.25 rises 1; OmitLink keeps the points and drops the link.
        Dim listed As String = Section("Links", "0", "Hung")
        Assert.Contains("point n=1 offset=14 elevation=100.8 codes=Edge,Hinge", listed)
        Assert.DoesNotContain("link n=0", listed)
    End Sub

    <Fact>
    Public Sub LinkOnTheLeftTakesTheLeftSuperelevation()
        ' UseSuperelevationSlope 2: the left outside shoulder's -0.05 over 10.
        Assert.Contains("point n=1 offset=-10 elevation=99.5 codes=P2", Section("Links", "0", "Shoulder"))
    End Sub

    <Fact>
    Public Sub LinkFollowsItsOffsetAndElevationTargets()
        ' The line 20 right and the profile 0.4 below.
        Assert.Contains("point n=1 offset=20 elevation=99.6 codes=P2", Section("Links", "0", "Targets"))
    End Sub

    <Fact>
    Public Sub LayoutModeKeepsTheEnteredOffsetAndSlope()
        ' Targets and superelevation are left out in layout mode: offset 10, slope 0.
        Assert.Contains("point n=1 offset=10 elevation=100 codes=P2", Section("Preview", "0", "Link"))
    End Sub

    <Fact>
    Public Sub StopProcessingEndsTheSection()
        Assert.Contains("Information StopProcessing:", Errors("Stop", "0"))
        Assert.DoesNotContain("subassembly name=After offset", Section("Stop", "0", "Stop"))
    End Sub

    <Fact>
    Public Sub StopProcessingDrawsACrossInLayoutMode()
        ' Width 12, grade 1: the marker ends at (12, 12), the cross's arms 2.4 / 5 = 0.48 each way.
        Dim listed As String = Section("Preview", "0", "Stop")
        Assert.Contains("point n=1 offset=12 elevation=112 codes=", listed)
        Assert.Contains("point n=2 offset=11.52 elevation=112.48 codes=", listed)
        Assert.Contains("link n=2 points=4 5 codes=", listed)
    End Sub

    <Fact>
    Public Sub ConditionalTargetReportsAMissingFence()
        ' Type 1: the fence crosses the sections from station 40 to 60 only.
        Assert.Contains("-2147221469:  (ConditionalHorizontalTarget)", Errors("NeedsFence", "0"))
        Assert.Equal("", Errors("NeedsFence", "50"))
        Assert.Contains("-2147221469:  (ConditionalHorizontalTarget)", Errors("NeedsFence", "100"))
    End Sub

    <Fact>
    Public Sub ConditionalTargetOfTypeZeroReportsAFenceFound()
        Assert.Equal("", Errors("NoFence", "0"))
        Assert.Contains("-2147221469:  (ConditionalHorizontalTarget)", Errors("NoFence", "50"))
    End Sub

    <Fact>
    Public Sub ConditionalTargetMarkerPointsDownForTypeZeroOnTheLeft()
        Assert.Contains("point n=1 offset=-12 elevation=88 codes=", Section("Preview", "0", "Check"))
    End Sub

End Class
