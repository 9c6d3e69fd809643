Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Host
Imports TalvoVioExample
Imports Xunit

''' <summary>
''' Each drawing job of the library, started by the example's command in the host on the example drawing.
''' </summary>
Public Class MarkingJobsTests
    Private ReadOnly session As New Session()

    Public Sub New()
        session.Load(GetType(MarkingCommands).Assembly)
        session.Open(Path.Combine(Session.RepositoryRoot, "012_TalvoVio", "example", "markings.xml"))
    End Sub

    Private Function Drawn(Of T As Entity)(ByVal layer As String) As List(Of T)
        Dim db As Database = session.Document.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim space As BlockTableRecord = tr.GetObject(db.CurrentSpaceId, OpenMode.ForRead)
            Return space.Cast(Of ObjectId)().Select(Function(id) tr.GetObject(id, OpenMode.ForRead)).OfType(Of T)().
                Where(Function(e) layer Is Nothing OrElse e.Layer = layer).ToList()
        End Using
    End Function

    Private Shared Function Points(ByVal polyline As Polyline2d) As List(Of Point3d)
        Return polyline.Cast(Of ObjectId)().Select(Function(id) CType(id.GetObject(OpenMode.ForRead), Vertex2d).Position).ToList()
    End Function

    Private Function RunChevrons(ByVal type As String) As List(Of List(Of Point3d))
        session.Run("TVCHEVRONS", "100", "101", "110,101", "300,120", "50", "5", type, "0711 11 125", "Chevron", "PM-CHEVRON")
        Dim db As Database = session.Document.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Return Drawn(Of Polyline2d)("PM-CHEVRON").Select(Function(p) Points(p)).ToList()
        End Using
    End Function

    <Fact>
    Public Sub DivergeChevronsOpenAwayFromTheNoseEveryFiftyAlongTheBreakLineAndAreGrouped()
        Dim chevrons As List(Of List(Of Point3d)) = RunChevrons("Diverge")

        Assert.Equal(3, chevrons.Count)
        For Each chevron As List(Of Point3d) In chevrons
            ' side 1 is y=100, side 2 y=100+(x-100)/5; the apex keeps the breaking point's half-way share
            Assert.Equal(100, chevron(0).Y, 6)
            Assert.Equal(100 + (chevron(2).X - 100) / 5, chevron(2).Y, 6)
            Assert.Equal(100 + (chevron(1).X - 100) / 10, chevron(1).Y, 6)
            Assert.True(chevron(0).X > chevron(1).X AndAlso chevron(2).X > chevron(1).X)
        Next
        Assert.Equal(50, chevrons(0)(1).DistanceTo(chevrons(1)(1)), 6)
        Assert.Empty(Drawn(Of Circle)(Nothing).Where(Function(c) c.Radius = 0.5))
        Assert.Empty(Drawn(Of Line)(Nothing).Where(Function(l) l.Layer <> "EDGE"))
        Using tr As Transaction = session.Document.Database.TransactionManager.StartTransaction()
            Dim groups As DBDictionary = tr.GetObject(session.Document.Database.GroupDictionaryId, OpenMode.ForRead)
            Dim group As Group = tr.GetObject(groups.GetAt("UnnamedStriping"), OpenMode.ForRead)
            Assert.Equal(3, group.NumEntities)
        End Using
    End Sub

    <Fact>
    Public Sub MergeChevronsTurnBothArmsBackTowardTheNose()
        For Each chevron As List(Of Point3d) In RunChevrons("Merge")
            Assert.True(chevron(0).X < chevron(1).X AndAlso chevron(2).X < chevron(1).X)
        Next
    End Sub

    <Theory>
    <InlineData("Variable", "120 160 200 240 280 320 360")>
    <InlineData("Fixed", "143.431 200 256.569 313.137 369.706")>
    Public Sub SeparatorStripesRunAtTheSlashAngleFromSide1ToSide2BetweenBeginAndEnd(ByVal spacing As String, ByVal starts As String)
        session.Run("TVSEPARATORS", "102", "103", "120,300", "200,300", "380,300", "45", "40", spacing, "0711 11 224", "Separator", "PM-SEPARATOR")

        Using tr As Transaction = session.Document.Database.TransactionManager.StartTransaction()
            Dim stripes As List(Of List(Of Point3d)) = Drawn(Of Polyline2d)("PM-SEPARATOR").Select(Function(p) Points(p)).OrderBy(Function(p) p(0).X).ToList()
            Assert.Equal(starts, String.Join(" ", stripes.Select(Function(p) Math.Round(p(0).X, 3))))
            For Each stripe As List(Of Point3d) In stripes
                Assert.Equal(New Point3d(stripe(0).X + 20, 320, 0), stripe(1))
            Next
        End Using
    End Sub

    <Theory>
    <InlineData("380,500", 370)>
    <InlineData("215,500", 210)>
    <InlineData("205,500", 170)>
    <InlineData("125,500", 125)>
    Public Sub DashedStripeOnThePickedSideEndsOnTheLastWholeStripeOfItsLayersPattern(ByVal endPoint As String, ByVal stripeEnd As Double)
        session.Run("TVSTRIPING", "104", "120,500", endPoint, "6", "0", "0", "0711 11 131", "Skip 10-30", "PM-DASH (10-30)", "No", "200,510")

        Dim stripe As Polyline = Assert.Single(Drawn(Of Polyline)("PM-DASH (10-30)"))
        Assert.Equal(New Point3d(120, 506, 0), stripe.StartPoint)
        Assert.Equal(New Point3d(stripeEnd, 506, 0), stripe.EndPoint)
        Assert.True(stripe.Plinegen)
        Assert.Equal("PayItem=0711 11 131", stripe.GetXDataForApplication("PELTELINEntityManager").AsArray()(1).Value)
    End Sub

    <Fact>
    Public Sub StripeWhoseLayerNamesNoPatternRunsToTheEndPoint()
        session.Run("TVSTRIPING", "104", "120,500", "380,500", "6", "0", "0", "0711 11 101", "Edge line 6""", "PM-AREA", "No", "200,510")

        Assert.Equal(New Point3d(380, 506, 0), Assert.Single(Drawn(Of Polyline)("PM-AREA")).EndPoint)
    End Sub

    <Fact>
    Public Sub CenteredPairSitsHalfTheSpacingEachSideOfTheOffsetWithTheInsideMarkingNearerTheEdge()
        session.Run("TVSTRIPING", "104", "120,500", "380,500", "6", "4", "1", "1", "Skip", "PM-DASH (10-30)", "Yes", "2", "Solid 6""", "PM-AREA", "200,510")

        Dim inside As Polyline = Assert.Single(Drawn(Of Polyline)("PM-DASH (10-30)"))
        Dim outside As Polyline = Assert.Single(Drawn(Of Polyline)("PM-AREA"))
        Assert.Equal(New Point3d(370, 504, 0), inside.EndPoint)
        Assert.Equal(New Point3d(120, 508, 0), outside.StartPoint)
        Assert.Equal(New Point3d(380, 508, 0), outside.EndPoint)
    End Sub

    <Fact>
    Public Sub ShapeHatchesTheClosedAreaAroundThePointLeavingTheIslandOut()
        session.Run("TVSHAPE", "0711 16 201", "Area marking", "PM-AREA", "Yes", "120,720")

        Dim hatch As Hatch = Assert.Single(Drawn(Of Hatch)("PM-AREA"))
        Assert.Equal("SOLID", hatch.PatternName)
        Assert.Equal(10000 - Math.PI * 100, hatch.Area, 6)
        Assert.NotNull(hatch.GetXDataForApplication("PELTELINEntityManager"))
    End Sub

    <Fact>
    Public Sub ShapeInAClosed2dPolylineCopiesItsVerticesIntoTheBoundaryAndTheHatchLoop()
        session.Open(Path.Combine(Session.RepositoryRoot, "tests", "TalvoVio.Tests", "vertex-polylines.xml"))
        session.Run("TVSHAPE", "0711 16 201", "Area marking", "PM-AREA", "No", "120,720")

        Assert.Equal(10000, Assert.Single(Drawn(Of Hatch)("PM-AREA")).Area, 6)
        Using tr As Transaction = session.Document.Database.TransactionManager.StartTransaction()
            Assert.All(Drawn(Of Polyline2d)(Nothing), Sub(p) Assert.Equal(4, Points(p).Count))
        End Using
    End Sub

    <Fact>
    Public Sub JigDrawsAPolylineThroughThePointsUntilEnter()
        Dim output As String = session.Run("TVJIG", "0,900", "50,900", "50,950", "")

        Assert.Contains("Preview: polyline (0,900,0) (50,900,0) (50,950,0)", output)
        Dim polyline As Polyline = Assert.Single(Drawn(Of Polyline)("0"))
        Assert.Equal(3, polyline.NumberOfVertices)
        Assert.Equal(New Point3d(50, 950, 0), polyline.EndPoint)
    End Sub

    <Fact>
    Public Sub PickOnAnXrefCopiesTheNestedCurveIntoTheDrawingAndSelectsTheCopy()
        ' The xref's edge (500,1000)-(600,1000), inserted at 500,300: the copy lies where the xref shows it.
        Dim output As String = session.Run("TVPICK", "1050,1300")

        Dim copy As Line = Assert.Single(Drawn(Of Line)("EDGE").Where(Function(l) l.StartPoint.Y = 1300))
        Assert.Equal(New Point3d(1000, 1300, 0), copy.StartPoint)
        Assert.Equal(New Point3d(1100, 1300, 0), copy.EndPoint)
        Assert.Contains(", Line " & copy.Handle.ToString() & ", copied into the drawing", output)
    End Sub

    <Fact>
    Public Sub PickOnAnXrefs3dPolylineFindsTheNestedPolyline()
        session.Open(Path.Combine(Session.RepositoryRoot, "tests", "TalvoVio.Tests", "vertex-polylines.xml"))

        Assert.Contains("Object Id: (30), Polyline2d", session.Run("TVPICK", "550,1000,11"))
        ' converted to a 2D polyline flattened to Z = 0
        Assert.Contains("drawn: line (600,1000,0) (600,1100,0)", session.Run("LIST", "ALL", ""))
    End Sub

    <Fact>
    Public Sub PointOnAnAlignmentPreviewsItsStationAndReturnsTheNearestPoint()
        Dim output As String = session.Run("TVPOINTONCURVE", "107", "550,520")

        Assert.Contains("Preview: text ""10+50""", output)
        Assert.Contains("Preview: line (550,520,0) (550,500,0)", output)
        Assert.Contains("Point on curve: (550,500,0)", output)
    End Sub

    <Fact>
    Public Sub PointOnCurveReadsThePickInTheCurrentUcs()
        session.Document.Editor.CurrentUserCoordinateSystem = Matrix3d.Displacement(New Vector3d(100, 0, 0))

        Assert.Contains("Point on curve: (550,500,0)", session.Run("TVPOINTONCURVE", "107", "450,520"))
    End Sub
End Class
