Imports Xunit

''' <summary>045's guardrail run by the host's corridor on road.xml (REBUILDCORRIDOR, then LIST).</summary>
Public Class AlbeNorTests

    <Fact>
    Public Sub TimberPostCarriesABlockAndASingleBeam()
        ' 8 in post from 2.0833 above to 3.8333 below the origin, the 14 in block beside its top on the outside face, the
        ' beam from 0.875 in below the block top down 12.25 in; the post and the block are shapes, the beam is not.
        Dim guardrail As String = Section("Guardrails", "0", "Single")
        Assert.Contains("point n=2 offset=0.666667 elevation=102.0833 codes=Guardrail", guardrail)
        Assert.Contains("point n=4 offset=0.666667 elevation=96.1667 codes=Guardrail", guardrail)
        Assert.Contains("point n=8 offset=1.333333 elevation=100.916633 codes=Guardrail", guardrail)
        Assert.Contains("point n=10 offset=1.333333 elevation=102.010383 codes=Guardrail", guardrail)
        Assert.Contains("point n=11 offset=1.604167 elevation=101.817675 codes=Guardrail,GuardRail_FeatureLine", guardrail)
        Assert.Contains("point n=15 offset=1.333333 elevation=100.98955 codes=Guardrail", guardrail)
        Assert.Contains("shape n=1 links=6 7 8 9 codes=Guardrail", guardrail)
        Assert.DoesNotContain("shape n=2", guardrail)
    End Sub

    <Fact>
    Public Sub InsideFaceOnTheLeftTurnsTheBlockAndTheDoubleBeamBack()
        ' Left, inside face, W6x9 post (9 in): the post runs left, the 22 in block right from its top corner, the nine-point
        ' beam 20 in deep from 0.875 in below the block top.
        Dim guardrail As String = Section("Guardrails", "0", "Thrie")
        Assert.Contains("point n=2 offset=-0.75 elevation=102.0833 codes=Guardrail", guardrail)
        Assert.Contains("point n=8 offset=0.666667 elevation=100.249967 codes=Guardrail", guardrail)
        Assert.Contains("point n=10 offset=0.666667 elevation=102.010383 codes=Guardrail", guardrail)
        Assert.Contains("point n=18 offset=0.666667 elevation=100.343717 codes=Guardrail", guardrail)
    End Sub

End Class
