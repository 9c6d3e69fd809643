Imports Xunit

''' <summary>
''' 027's traffic separators run by the host's corridor on road.xml (REBUILDCORRIDOR, then LIST): corridor Crowned has the
''' marked point Edge 6 right and 0.04 up, where the 0.02 slopes from the two top corners meet; Straight has High, 0.12
''' up, where they don't and the top is one straight link.
''' </summary>
Public Class SelmeTixTests

    <Fact>
    Public Sub Type1Option1ReachesTheMarkedPointWithACrown()
        Dim crowned As String = Section("Crowned", "0", "Type1Option1")
        Assert.Contains("point n=6 offset=6 elevation=100.04 codes=" & vbLf, crowned)
        Assert.Contains("point n=12 offset=4 elevation=100.481667 codes=TopC", crowned)
        Assert.Contains("shape n=0 links=0 1 2 3 4 5 6 7 8 9 10 11 12 codes=Barrier", crowned)
        Assert.Contains("shape n=1 links=8 9 10 13 codes=Subgrade", crowned)
        ' Straight top: twelve links close the ring.
        Dim straight As String = Section("Straight", "0", "Type1Option1")
        Assert.Contains("link n=2 points=2 8 codes=Top", straight)
        Assert.Contains("shape n=0 links=0 1 2 3 4 5 6 7 8 9 10 11 codes=Barrier", straight)
    End Sub

    <Fact>
    Public Sub Type1Option2LaysPavementAndBaseUnderTheSeparator()
        ' Friction course 0.0625, pavement 0.3333 and base 0.5 under each face; the datum on the base bottom.
        Dim crowned As String = Section("Crowned", "0", "Type1Option2")
        Assert.Contains("point n=8 offset=4 elevation=100.481667 codes=TopC", crowned)
        Assert.Contains("point n=12 offset=6 elevation=99.1442 codes=", crowned)
        Assert.Contains("link n=13 points=12 11 codes=Datum", crowned)
        Assert.Contains("shape n=1 links=7 9 10 11 codes=Base", crowned)
        Assert.Contains("shape n=2 links=10 12 13 14 codes=Base", crowned)
        Dim straight As String = Section("Straight", "0", "Type1Option2")
        Assert.Contains("shape n=0 links=0 1 2 3 4 5 6 7 codes=Barrier", straight)
        Assert.Contains("shape n=1 links=6 8 9 10 codes=Base", straight)
    End Sub

    <Fact>
    Public Sub Type2CentresItsDatumUnderTheCrown()
        ' Half width 3: 2.25 (27 in) at 0.02 from the top-left corner, 6 in down.
        Dim crowned As String = Section("Crowned", "0", "Type2")
        Assert.Contains("point n=9 offset=3 elevation=99.961667 codes=" & vbLf, crowned)
        Assert.Contains("shape n=0 links=0 1 2 3 4 5 6 7 8 9 codes=Barrier", crowned)
        Dim straight As String = Section("Straight", "0", "Type2")
        Assert.Contains("point n=9 offset=3 elevation=100.476667 codes=TopC", straight)
        Assert.Contains("shape n=0 links=0 1 2 3 4 5 6 7 8 codes=Barrier", straight)
        ' No marked point of that name: the 8.5 ft size, level.
        Assert.Contains("point n=4 offset=8.5 elevation=100 codes=", Section("Crowned", "0", "NoMark"))
    End Sub

    <Fact>
    Public Sub Type4Option1HangsItsNosesFromTheFaces()
        Dim crowned As String = Section("Crowned", "0", "Type4Option1")
        Assert.Contains("point n=2 offset=0.666667 elevation=100.083333 codes=", crowned)
        Assert.Contains("point n=10 offset=4 elevation=100.576667 codes=TopC", crowned)
        Assert.Contains("shape n=1 links=6 7 8 11 codes=Subgrade", crowned)
        Dim straight As String = Section("Straight", "0", "Type4Option1")
        Assert.Contains("shape n=0 links=0 1 2 3 4 5 6 7 8 9 codes=Barrier", straight)
        Assert.Contains("shape n=1 links=5 6 7 10 codes=Subgrade", straight)
    End Sub

    <Fact>
    Public Sub Type4Option2CarriesThePavementIntoTheLeg()
        ' Width 6 rising 0.12: the leg from 2.5, 0.05 above the friction-course bottom, 1 in deep.
        Dim straight As String = Section("Straight", "0", "Type4Option2")
        Assert.Contains("point n=6 offset=2.5 elevation=99.9875 codes=", straight)
        Assert.Contains("point n=8 offset=3.5 elevation=99.924167 codes=", straight)
        Assert.Contains("shape n=0 links=0 1 2 3 4 5 6 7 8 9 codes=Barrier", straight)
        Assert.Contains("shape n=1 links=4 5 6 7 8 10 11 12 codes=Base", straight)
        Assert.Contains("shape n=2 links=11 13 14 15 codes=Base", straight)
        Assert.Contains("shape n=1 links=5 6 7 8 9 11 12 13 codes=Base", Section("Crowned", "0", "Type4Option2"))
    End Sub

    <Fact>
    Public Sub Type5ClosesItsOutlineWithOrWithoutACrown()
        Assert.Contains("shape n=0 links=0 1 2 3 4 5 6 7 codes=Barrier", Section("Crowned", "0", "Type5"))
        ' Straight top: the datum centre 6 in under the line at the marked point's slope (0.12 / 6).
        Dim straight As String = Section("Straight", "0", "Type5")
        Assert.Contains("point n=6 offset=3 elevation=100.056667 codes=" & vbLf, straight)
        Assert.Contains("link n=1 points=1 4 codes=Top", straight)
        Assert.Contains("shape n=0 links=0 1 2 3 4 5 6 codes=Barrier", straight)
    End Sub

    <Fact>
    Public Sub LayoutDrawsTheSizeTableLevel()
        ' Size 1: 6 ft, the crown half an inch above the top corners, 5.5 in above the base at 3.
        Assert.Contains("point n=12 offset=3 elevation=100.458333 codes=TopC", Section("Preview", "0", "Type1Option1"))
        Assert.Contains("point n=8 offset=3 elevation=100.458333 codes=TopC", Section("Preview", "0", "Type1Option2"))
        Dim type4 As String = Section("Preview", "0", "Type4Option2")
        Assert.Contains("point n=3 offset=6 elevation=100 codes=FaceR", type4)
        Assert.Contains("point n=6 offset=2.5 elevation=99.9375 codes=", type4)
    End Sub

End Class
