Imports Xunit

''' <summary>048's parapet and coping run by the host's corridor on road.xml (REBUILDCORRIDOR, then LIST).</summary>
Public Class ZenveTixTests

    <Fact>
    Public Sub BarrierFromItsCenterlineSitsOnTheLaneSlope()
        ' 32 in barrier: the lane edge 6.375 out at -0.02 is 0.1275 below the origin; the slab top 6 in down at the origin,
        ' the section 18 in deep there; four shapes. The barrier's back top stands e = 1.5 past its toe, as from the coping.
        Dim parapet As String = Section("Parapets", "0", "Short")
        Assert.Contains("point n=1 offset=6.375 elevation=99.8725 codes=Pave,Barrier,CIPCoping", parapet)
        Assert.Contains("point n=4 offset=0 elevation=98.5 codes=Slab", parapet)
        Assert.Contains("point n=13 offset=7.875 elevation=102.539167 codes=Barrier", parapet)
        Assert.Contains("shape n=1 links=4 5 6 7 8 9 codes=CIPCoping", parapet)
        Assert.Contains("shape n=3 links=14 15 16 17 18 19 20 21 codes=Barrier", parapet)
    End Sub

    <Fact>
    Public Sub CopingOnTheLeftMirrorsTowardTheLane()
        ' From the coping, left (LT): the clearance 0.0417 out and up, the inner edge e - 0.5 = 1.125 toward the lane for
        ' the 42 in barrier, the lane end 79 in further at 0.1317 above the coping top, the barrier 42 in high.
        Dim coping As String = Section("Parapets", "0", "Coping")
        Assert.Contains("point n=0 offset=-0.041667 elevation=100.041667 codes=CIPCoping", coping)
        Assert.Contains("point n=1 offset=1.083333 elevation=100.041667 codes=CIPCoping", coping)
        Assert.Contains("point n=7 offset=7.666667 elevation=101.423333 codes=Pave", coping)
        Assert.Contains("point n=12 offset=0.479167 elevation=104.791667 codes=Barrier", coping)
    End Sub

End Class
