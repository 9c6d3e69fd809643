Imports Autodesk.Civil.Runtime
Imports Xunit

''' <summary>The rules of FDOTSAUtilities that the subassemblies rest on.</summary>
Public Class FDOTSAUtilitiesTests

    <Fact>
    Public Sub FormatCodesTrimsAndDropsEmptyAndRepeatedCodes()
        Assert.Equal(New String() {"Top", "TopCurb", "Curb"}, FDOTSAUtilities.FormatCodes(" Top, TopCurb,,Top ,Curb", ","))
        Assert.Empty(FDOTSAUtilities.FormatCodes(",", ","))
    End Sub

    <Fact>
    Public Sub IntersectionOfTwoSlopesIsFoundOnlyWithinTheRun()
        Dim found As Boolean
        Dim p = FDOTSAUtilities.GetIntersectionOf_Point1Slope1_Point2Slope2(0, 0, 0.02, 1, 8, 0.04, 0.02, -1, 9, found)
        Assert.True(found)
        Assert.Equal(5, p.X, 9)
        Assert.Equal(0.1, p.Y, 9)
        FDOTSAUtilities.GetIntersectionOf_Point1Slope1_Point2Slope2(0, 0, 0.02, 1, 8, 0.4, 0.02, -1, 9, found)
        Assert.False(found)
    End Sub

    <Fact>
    Public Sub RecordErrorAndWarningKeepTheirLevels()
        Dim state As New CorridorState()
        FDOTSAUtilities.RecordError(state, CorridorError.ShapeError, "depth", "Lane")
        FDOTSAUtilities.RecordWarning(state, CorridorError.TransitionWarning, "width", "Lane")
        Assert.Equal({"Error ShapeError: depth (Lane)", "Warning TransitionWarning: width (Lane)"}, state.Errors.ToArray())
    End Sub

    <Fact>
    Public Sub StationValueIsWrittenInHundreds()
        Assert.Equal("12+34.50", FDOTSAUtilities.ConvertStationValueToString(1234.5, 2))
        Assert.Equal("0+05.0", FDOTSAUtilities.ConvertStationValueToString(5, 1))
    End Sub

End Class
