Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Host
Imports PayItemDataBase
Imports TalvoVio
Imports TalvoVio.DataObject
Imports Xunit

' The host's session is one per process: the test classes take turns.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The library's helpers that the drawing jobs and its callers rest on.
''' </summary>
Public Class LibraryTests
    Private Shared ReadOnly Drawing As String = Path.Combine(Session.RepositoryRoot, "012_TalvoVio", "example", "markings.xml")

    <Theory>
    <InlineData("Skip 6""", """stripe""=""12"";skip=""36""", 12, 36)>
    <InlineData("Skip 6"" 10/30 white", "", 10, 30)>
    <InlineData("Skip 6"" 1000/30 white", "", 0, 0)>
    <InlineData("Solid 6"" 10/30", "stripe=12;skip=36", 0, 0)>
    Public Sub PavementMarkingTakesStripeAndSkipFromAdhocsThenTheDescriptionAndNoneWhenSolid(ByVal description As String, ByVal adhocs As String, ByVal stripe As Double, ByVal skip As Double)
        Dim item As New Payitem
        item.Attributes.Description = description
        For Each pair As String In adhocs.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            item.Attributes.Adhocs.Add(New Adhoc With {.Name = pair.Split("="c)(0), .Value = pair.Split("="c)(1)})
        Next

        Dim marking As New PavementMarking(item)

        Assert.Equal(stripe, marking.StripeLength)
        Assert.Equal(skip, marking.SkipLength)
    End Sub

    <Theory>
    <InlineData(0, Math.PI / 2, False, 0.41421356237)>
    <InlineData(3 * Math.PI / 2, Math.PI / 2, False, 1)>
    <InlineData(0, Math.PI / 2, True, -0.41421356237)>
    Public Sub BulgeIsTheTangentOfAQuarterOfTheArcsSweep(ByVal startAngle As Double, ByVal endAngle As Double, ByVal clockwise As Boolean, ByVal bulge As Double)
        Assert.Equal(bulge, Pline.BulgeFromCurve(New Arc(Point3d.Origin, 10, startAngle, endAngle), clockwise), 9)
        Assert.Equal(0, Pline.BulgeFromCurve(New Line(Point3d.Origin, New Point3d(1, 0, 0)), clockwise))
    End Sub

    <Fact>
    Public Sub AnnotationScaleIsAddedOnceAndFoundByName()
        Dim session As New Session()
        session.Open(Drawing)

        Dim index As Integer = Scales.AddAnnotationScale("1:40", 1, 40)

        Assert.Equal(index, Scales.AddAnnotationScale("1:40", 1, 40))
        Assert.Equal(0.025, Scales.Collection(index).ScaleValue)
        Assert.Equal("1:1", Scales.GetActiveAnnotationScale())
    End Sub

    <Fact>
    Public Sub XDataIsCopiedToEachObjectAndRemovedByApplication()
        Dim session As New Session()
        session.Open(Drawing)
        Dim doc As Document = session.Document
        Dim ids As ObjectId() = {doc.Database.GetObjectId(False, New Handle(&H100), 0), doc.Database.GetObjectId(False, New Handle(&H101), 0)}
        Dim item As New Payitem
        item.Attributes.Id = "0711 11 125"

        Assert.True(New XData().CopyResultBufferToXData(item.ResultBuffer(), ids, doc))
        Assert.True(New XData().RemoveXData(ids(0), doc))

        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Assert.Null(tr.GetObject(ids(0), OpenMode.ForRead).GetXDataForApplication(XData.RegAppName))
            Assert.Equal("PayItem=0711 11 125", tr.GetObject(ids(1), OpenMode.ForRead).GetXDataForApplication(XData.RegAppName).AsArray()(1).Value)
        End Using
    End Sub

    <Fact>
    Public Sub GetBlocksListsTheUserBlocksOfADrawingFileWithTheirExtents()
        Dim blocks As Blocks = New Blocks().GetBlocks(Drawing)

        Dim block As Block = Assert.Single(blocks.Cast(Of Block)())
        Assert.Equal("EDGE-XREF", block.Name)
        Assert.Equal(New Point3d(500, 1000, 0), block.BlockExtents.MinPoint)
        Assert.Equal(New Point3d(600, 1000, 0), block.BlockExtents.MaxPoint)
    End Sub
End Class
