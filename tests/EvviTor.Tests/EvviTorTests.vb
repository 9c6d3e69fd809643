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

    <Fact>
    Public Sub ExistingPavementFollowsTheSurfaceBetweenEachPairOfEdges()
        ' Asphalt -24/-12 and concrete 12/24 (the second name of "PavtAsph_ep, PavtConc_ep"): tops on EG at 100.5,
        ' bottoms 2/3 below; the separator lines at -4 and 4 fill the gap between the pavements, -12 to 12.
        Dim listed As String = Section("Existing", "0", "Features")
        Assert.Contains("point n=0 offset=-24 elevation=100.5 codes=Existing Edge of Pavement", listed)
        Assert.Contains("point n=1 offset=-24 elevation=99.833333 codes=", listed)
        Assert.Contains("point n=10 offset=24 elevation=100.5 codes=Existing Edge of Pavement", listed)
        Assert.Contains("link n=4 points=8 9 codes=Existing Pavement", listed)
        Assert.Contains("point n=12 offset=-12 elevation=100.5 codes=Traffic Separator", listed)
        Assert.Contains("point n=17 offset=12 elevation=100.5 codes=Traffic Separator", listed)
        Assert.Contains("link n=7 points=14 15 codes=Existing Traffic Separator", listed)
    End Sub

    <Fact>
    Public Sub SeparatorPairBeyondThePavementIsDrawnAfterThePairBetweenThem()
        ' Separators on the curb lines too: -4/4 fill the gap -12 to 12, then the next pair, 40/42, is drawn as it is.
        Dim listed As String = Section("Separators", "0", "Features")
        Assert.Contains("offset=-12 elevation=100.5 codes=Traffic Separator", listed)
        Assert.Contains("offset=42 elevation=100.5 codes=Traffic Separator", listed)
    End Sub

    <Fact>
    Public Sub OddSeparatorCrossingWithoutPavementPairsIsLeftOutAndTheFeaturesAfterItAreDrawn()
        ' One pavement edge (the limit line) and separators at -4, 4 and 40: -4 to 4 is drawn, 40 has no partner.
        Dim listed As String = Section("Separators", "0", "Odd")
        Assert.Contains("offset=4 elevation=100.5 codes=Traffic Separator", listed)
        Assert.Contains("offset=27.625 elevation=100.5 codes=Guardrail", listed)
    End Sub

    <Fact>
    Public Sub LayerListOfNoneDrawsNothingOfThatKind()
        ' Pavement and guardrail layers "none": neither is drawn (an empty list would scan every line); the fence still is.
        Dim listed As String = Section("Separators", "0", "Off")
        Assert.DoesNotContain("Existing Edge of Pavement", listed)
        Assert.DoesNotContain("codes=Guardrail", listed)
        Assert.Contains("offset=60 elevation=100.5 codes=Existing Fence", listed)
    End Sub

    <Fact>
    Public Sub GuardrailIsDrawnAsRailAndPostWhereItsLineCrosses()
        ' GuardrailRt_ep at 28: the rail 0.75 wide and 2.25 high, the post 0.667 behind it (to the left).
        Dim listed As String = Section("Existing", "0", "Features")
        Assert.Contains("point n=19 offset=27.625 elevation=100.5 codes=Guardrail", listed)
        Assert.Contains("point n=21 offset=28.375 elevation=102.75 codes=", listed)
        Assert.Contains("point n=23 offset=26.958 elevation=102.75 codes=", listed)
        Assert.Contains("link n=20 points=27 24 codes=Existing Guardrail", listed)
    End Sub

    <Fact>
    Public Sub CurbSidewalkAndShoulderTakeTheirCodesFromTheIniFile()
        ' The curb from its back (40) to its connector (42), its bottom 0.5 under the connector; the sidewalk from 45 to
        ' 50, 1/3 thick, its edges coded as the .ini beside the DLL says; the shoulder from its line (-32) to the pavement.
        Dim listed As String = Section("Existing", "0", "Features")
        Assert.Contains("point n=32 offset=40 elevation=100.5 codes=Back of Curb", listed)
        Assert.Contains("point n=35 offset=42 elevation=100 codes=", listed)
        Assert.Contains("link n=23 points=34 35 codes=Existing Curb And Gutter", listed)
        Assert.Contains("point n=38 offset=50 elevation=100.5 codes=Back of Sidewalk", listed)
        Assert.Contains("point n=42 offset=45 elevation=100.5 codes=Front of Sidewalk", listed)
        Assert.Contains("point n=41 offset=45 elevation=100.166667 codes=", listed)
        Assert.Contains("point n=44 offset=-32 elevation=100.5 codes=Existing Shoulder", listed)
        Assert.Contains("point n=48 offset=-24 elevation=100.5 codes=Existing Shoulder", listed)
    End Sub

    <Fact>
    Public Sub ShoulderBetweenThePavementsTakesTheNearerEdge()
        ' The one shoulder line (so also the last crossing) lies at 5 in the gap -12 to 12, right of its middle (0): drawn to 12.
        Dim listed As String = Section("Median", "0", "Shoulder")
        Assert.Contains("offset=5 elevation=100.5 codes=Existing Shoulder", listed)
        Assert.Contains("offset=12 elevation=100.5 codes=Existing Shoulder", listed)
    End Sub

    <Fact>
    Public Sub FenceAndRightOfWayLinesAreMarkedWithAShortUpright()
        ' A coded point on the surface and a link 1 long centred on it, whatever the profile (101 at station 50).
        Dim listed As String = Section("Existing", "50", "Features")
        Assert.Contains("point n=29 offset=60 elevation=100.5 codes=Existing Fence", listed)
        Assert.Contains("link n=21 points=30 31 codes=Existing Fence", listed)
        Assert.Contains("point n=31 offset=60 elevation=101 codes=", listed)
        Assert.Contains("point n=50 offset=-70 elevation=100.5 codes=Existing ROW", listed)
        Assert.Contains("point n=53 offset=70 elevation=100.5 codes=Existing ROW", listed)
        Assert.Contains("point n=56 offset=0 elevation=100.5 codes=Centerline", listed)
    End Sub

    <Fact>
    Public Sub SearchLimitCutsTheScanShortOfThePavementBeyondIt()
        ' The limit line at -20 leaves three pavement edges (-12, 12, 24): an odd number, so no pavement; the unpaired
        ' edge is passed over when the guardrail at 28 is tested against the pavement, and the features after it are drawn.
        Assert.Contains("Odd number of pavement lines detected (3)", Errors("Limited", "0"))
        Dim listed As String = Section("Limited", "0", "Features")
        Assert.DoesNotContain("Existing Edge of Pavement", listed)
        Assert.Contains("offset=27.625 elevation=100.5 codes=Guardrail", listed)
        Assert.Contains("offset=0 elevation=100.5 codes=Centerline", listed)
    End Sub

    <Fact>
    Public Sub PavementOffTheSurfaceIsReportedAndTheFeaturesAfterItAreStillDrawn()
        ' EGRight ends 10 left: the asphalt (-24/-12) samples nothing; the concrete, guardrail and centerline follow it.
        Dim listed As String = Section("OffSurface", "0", "Features")
        Assert.Contains(": TargetSurface (PELTELINExistingFeatures)", Errors("OffSurface", "0"))
        Assert.Contains("offset=24 elevation=100.5 codes=Existing Edge of Pavement", listed)
        Assert.Contains("codes=Guardrail", listed)
        Assert.Contains("offset=0 elevation=100.5 codes=Centerline", listed)
    End Sub

    <Fact>
    Public Sub ExistingFeaturesDrawOnlyAPlaceholderInLayoutMode()
        Dim listed As String = Section("Preview", "0", "Features")
        Assert.Contains("point n=0 offset=5 elevation=100 codes=", listed)
        Assert.Contains("link n=0 points=0 1 codes=", listed)
        Assert.DoesNotContain("point n=2", listed)
    End Sub

End Class
