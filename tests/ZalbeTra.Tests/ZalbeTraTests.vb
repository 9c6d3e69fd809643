Imports Xunit

''' <summary>036's barrier on wall run by the host's corridor on road.xml (REBUILDCORRIDOR, then LIST).</summary>
Public Class ZalbeTraTests

    <Fact>
    Public Sub BarrierOnAStemAndSlabFooting()
        ' The 8 ft wall; the base closes at 16.75 in (1.395833), the ledge at 2 ft 8 in; the footing steps back to -2.6,
        ' runs 7 to 4.4 and comes back 3 to 1.4, its slab bottom the datum. The user's point code comes before the default.
        Dim listed As String = Section("Barriers", "0", "Stem")
        Assert.Contains("point n=4 offset=0.604167 elevation=108 codes=Edge,Barrier", listed)
        Assert.Contains("point n=8 offset=1.3125 elevation=102.666667 codes=Edge,Barrier", listed)
        Assert.Contains("point n=12 offset=1.395833 elevation=100 codes=Edge,Barrier", listed)
        Assert.Contains("point n=15 offset=-2.6 elevation=99 codes=Footing", listed)
        Assert.Contains("point n=17 offset=4.4 elevation=98 codes=Footing", listed)
        Assert.Contains("point n=19 offset=1.4 elevation=99 codes=Footing", listed)
        Assert.Contains("link n=16 points=16 17 codes=Footing,Datum", listed)
        Assert.Contains("shape n=1 links=13 14 15 16 17 18 19 20 codes=Footing", listed)
    End Sub

    <Fact>
    Public Sub LippedFootingDropsFourAndRunsSevenForward()
        Dim listed As String = Section("Barriers", "0", "Lip")
        Assert.Contains("point n=15 offset=7 elevation=96 codes=Footing", listed)
        Assert.Contains("point n=17 offset=1.4 elevation=97 codes=Footing", listed)
        Assert.Contains("link n=14 points=14 15 codes=Footing,Datum", listed)
    End Sub

    <Fact>
    Public Sub FootingFromTheFarCornerOnTheLeftHasTheDatumOnItsUnderside()
        ' Mirrored: the toe CalcWidth left of the insertion; the footing ends at -1.65, then -1.4; the 7.25 underside is
        ' the datum.
        Dim listed As String = Section("Barriers", "0", "BackLeft")
        Assert.Contains("point n=1 offset=-1.395833 elevation=100 codes=Barrier", listed)
        Assert.Contains("point n=17 offset=-1.65 elevation=96 codes=Footing", listed)
        Assert.Contains("point n=19 offset=-1.4 elevation=97 codes=Footing", listed)
        Assert.Contains("link n=16 points=16 17 codes=Footing,Datum", listed)
    End Sub

    <Fact>
    Public Sub FarCornerOutlineMirrorsTheOther()
        ' As in Stem, mirrored about the base: the upper chamfer 1.5 by 1.5 in (107 - 0.125), the ledge 2.25 in, so the
        ' lower chamfer comes back 1.25 in (0.104167) by 1.25 in to the corner.
        Dim listed As String = Section("Barriers", "0", "BackLeft")
        Assert.Contains("point n=8 offset=-0.083333 elevation=106.875 codes=Barrier", listed)
        Assert.Contains("point n=10 offset=0.104167 elevation=102.666667 codes=Barrier", listed)
        Assert.Contains("point n=12 offset=0 elevation=101.5625 codes=Barrier", listed)
    End Sub

    <Fact>
    Public Sub TallWallGetsTheDeeperBlockAtTheInsertionOffset()
        ' 14 ft wall: an 8.5 ft block (else 6.5) under the barrier, moved 2 right.
        Dim listed As String = Section("Barriers", "0", "Tall")
        Assert.Contains("point n=4 offset=2.604167 elevation=114 codes=Barrier", listed)
        Assert.Contains("point n=15 offset=3.395833 elevation=91.5 codes=Footing", listed)
        Assert.Contains("shape n=1 links=13 14 15 16 codes=Footing", listed)
    End Sub

End Class
