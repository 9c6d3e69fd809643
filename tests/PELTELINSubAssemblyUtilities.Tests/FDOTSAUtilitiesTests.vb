Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices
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

    Private Shared ReadOnly Session As New Lazy(Of Host.Session)(
        Function()
            Dim s As New Host.Session()
            s.Open(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "road.xml"))
            Return s
        End Function)

    Private Shared Function Id(handle As Long) As ObjectId
        Return Session.Value.Document.Database.GetObjectId(False, New Handle(handle), 0)
    End Function

    <Fact>
    Public Sub ScanFindsTheLinesCrossingTheSectionFromLeftToRight()
        ' road.xml: lines 24 left and 20 right of CL (east from 0,0); the section at 50 runs from 30 left to 30 right.
        Dim points As New Point3dCollection(), ids As New ObjectIdCollection()
        Using tr As Transaction = Session.Value.Document.Database.TransactionManager.StartTransaction()
            FDOTSAUtilities.Scan(tr.GetObject(Id(&H1A), OpenMode.ForRead), 50, 30, 30, {"0"}, {"LINE"}, New String() {}, points, ids, False)
        End Using
        Assert.Equal(2, points.Count)
        Assert.True(points(0).IsEqualTo(New Point3d(50, 24, 0)) AndAlso points(1).IsEqualTo(New Point3d(50, -20, 0)))
        Assert.Equal(New Handle(&H2B), ids(0).Handle)
    End Sub

    <Fact>
    Public Sub ElevationOnSurfaceIsTheTinsAtTheStationAndOffsetAndStaysOffIt()
        ' Surface EG rises 6 over x from -50 to 250: at station 50, 10 right of CL (50,-10) it is 90 + 100 / 50 = 92.
        Dim elevation As Double = -1
        Using tr As Transaction = Session.Value.Document.Database.TransactionManager.StartTransaction()
            FDOTSAUtilities.CalcElevationOnSurface(Id(&H4A), Id(&H1A), 50, 10, elevation)
            Assert.Equal(92, elevation, 9)
            FDOTSAUtilities.CalcElevationOnSurface(Id(&H4A), Id(&H1A), 50, 80, elevation)
            Assert.Equal(92, elevation, 9)
        End Using
    End Sub

End Class
