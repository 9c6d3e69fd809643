Imports System.IO
Imports System.Linq
Imports Xunit

''' <summary>
''' Runs try.scr on cover.xml in the host once (032's regrading through the network's CoverAndSlopeRule, then LIST)
''' and checks the pipes and structures listed.
''' </summary>
Public Class CoverAndSlopeTests
    Private Shared ReadOnly Printed As New Lazy(Of String)(
        Function()
            Dim session As New Host.Session()
            session.Open(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cover.xml"))
            Return session.Run(File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "try.scr")))
        End Function)

    ''' <summary>The line LIST printed for the object of that name.</summary>
    Private Shared Function Listed(name As String) As String
        Return Printed.Value.Split(ChrW(10)).Single(Function(l) l.Contains(" name=" & name & " "))
    End Function

    <Fact>
    Public Sub OnTheSurface_SetsCoverThenSlopeAndChainsTheNextPipe()
        Assert.Contains(" start=0,0,98.2 end=50,0,97.2 ", Listed("A"))
        Assert.Contains(" start=50,0,97.2 end=100,0,96.2 ", Listed("B"))
        Assert.Contains(" sump=97.9", Listed("S1"))
        Assert.Contains(" sump=96.4", Listed("S2"))
    End Sub

    <Fact>
    Public Sub WhereTheGroundFalls_SteepensUntilTheCoverIsMet()
        Dim endZ As Double = Double.Parse(System.Text.RegularExpressions.Regex.Match(Listed("C"), " end=50,50,([-0-9.]+) ").Groups(1).Value,
                                          Globalization.CultureInfo.InvariantCulture)
        Assert.Contains(" start=0,50,98.2 ", Listed("C"))
        Assert.InRange(endZ, 96.19, 96.2001)
    End Sub

    <Fact>
    Public Sub WithoutASurface_TakesTheGroundAsZero()
        Assert.Contains(" start=0,-50,-1.8 end=50,-50,-2.8 ", Listed("D"))
    End Sub

    <Fact>
    Public Sub CoverOnly_LevelsTheUpstreamEndWithTheDownstreamEnd()
        Assert.Contains(" start=0,-80,98.2 end=50,-80,98.2 ", Listed("E"))
    End Sub

    <Fact>
    Public Sub AnotherFlowDirection_IsRefusedAndThePipeKept()
        Assert.Contains(vbLf & "F: PipeNetworkRule.CoverAndSlopeRule error: NotImplementedException: This Flow Direction is not supported now", Printed.Value)
        Assert.Contains(" start=0,-20,90 end=50,-20,90 ", Listed("F"))
    End Sub

    <Fact>
    Public Sub FuzzyComparisons_TreatValuesWithinTheToleranceAsEqual()
        Assert.True(Utilities.FuzzyEqualTo(4, 4.00005))
        Assert.False(Utilities.FuzzyEqualTo(4, 4.0002))
        Assert.False(Utilities.FuzzyLessThan(3.99995, 4))
        Assert.True(Utilities.FuzzyGreaterThan(4, 3.9))
    End Sub
End Class
