Imports Xunit

''' <summary>023's curb run by the host's corridor on road.xml (REBUILDCORRIDOR, then LIST).</summary>
Public Class MileDorTests

    <Fact>
    Public Sub LipInsertionDrawsTheCurbAndTheBaseBelowIt()
        ' Defaults, right side: p0 (0, 0), p1 (0, -0.583), p2 (1.5, -0.583), p3 (1.5, 0.167), flowline (0.8333, -0.083);
        ' the base hangs from the curb bottom: (0, -1.25) to (1.833, -1.25). The user's flowline code is kept.
        Dim listed As String = Section("Curbs", "0", "Lip")
        Assert.Contains("point n=3 offset=1.5 elevation=100.167 codes=BackCurb", listed)
        Assert.Contains("point n=4 offset=0.8333 elevation=99.917 codes=Gutter", listed)
        Assert.Contains("point n=7 offset=1.833 elevation=98.75 codes=Base_Outside", listed)
        Assert.Contains("link n=6 points=6 7 codes=Datum,Base", listed)
        Assert.Contains("shape n=0 links=0 1 2 3 4 codes=Curb", listed)
        Assert.Contains("shape n=1 links=5 6 7 8 codes=Base", listed)
    End Sub

    <Fact>
    Public Sub BackInsertionOnTheLeftWithoutBasePutsTheDatumOnTheCurbBottom()
        ' Back insertion: p3 (-1.5, -0.167), flowline 0.8333 back from the lip at (-0.6667, -0.25).
        Dim listed As String = Section("Curbs", "0", "Back")
        Assert.Contains("point n=3 offset=-1.5 elevation=99.833 codes=Flange", listed)
        Assert.Contains("point n=4 offset=-0.6667 elevation=99.75 codes=Flowline_Gutter", listed)
        Assert.Contains("link n=1 points=1 2 codes=BottomCurb,Datum", listed)
        Assert.DoesNotContain("shape n=1", listed)
    End Sub

    <Fact>
    Public Sub EveryDimensionNotAboveZeroIsReportedAndNothingIsDrawn()
        Assert.DoesNotContain("point n=", Section("Curbs", "0", "Flat"))
        Assert.Contains("Warning BadCalculation:  :Width of curb should be > 0 (Flat)", Errors("Curbs"))
        Assert.Contains("Warning BadCalculation:  :Flowline height should be > 0 (Flat)", Errors("Curbs"))
    End Sub

End Class
