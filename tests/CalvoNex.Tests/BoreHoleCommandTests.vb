Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' PELTELINBoreHole in the host on bores.xml with borings.brh and borings.mtl, the dialog filled in by the script: bore
''' symbols in plan, soil columns and water markers in the section views, labels.
''' </summary>
Public Class BoreHoleCommandTests
    Implements IDisposable

    Private ReadOnly session As New Host.Session()
    Private ReadOnly folder As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly listed As String

    Public Sub New()
        Dim blocks As String = Path.Combine(Host.Session.RepositoryRoot, "047_CalvoNex", "src", "Data", "Blocks")
        CalvoNex.My.MySettings.Default.BoreHoleBlockLibrary = Path.Combine(blocks, "BoreHoleBlocks.dwg")
        CalvoNex.My.MySettings.Default.GeotechBlockLibrary = Path.Combine(blocks, "GeotechBlocks.dwg")
        session.Load(GetType(CalvoNex.PELTELINBoreHoles).Assembly)
        session.Open(Path.Combine(folder, "bores.xml"))
        listed = session.Run("PELTELINBoreHole", "UITYPE", "txtFilename", Path.Combine(folder, "borings.brh"),
                             "UITYPE", "txtMaterialFilename", Path.Combine(folder, "borings.mtl"), "UICLICK", "btnRun", "LIST", "ALL", "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each form As Form In Application.OpenForms.Cast(Of Form)().ToList()
            form.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub PlacesPlanSymbols_SectionColumnsWithLayerThicknesses_WaterMarkers_AndLabels()
        Assert.Contains("[CalvoNex] Processing Complete", listed)
        ' plan: station 100 offset 10 right, on the surface (101); B-2 at 250, 20 left
        Assert.Contains("layer=C-GEOT-BORE block=BorePlan position=100,-10,101", listed)
        Assert.Contains("tag=BORING layer=0 text=B-2", listed)
        ' section at 100: offset 10, elevation 98.5 from the file, view corner -50/90, exaggeration 10; depths 2, 5, 9
        Assert.Contains("block=BoreSection position=1060,85,0 dynamic=stratum_1=20 stratum_2=30 stratum_3=40 stratum_4=0", listed)
        Assert.Contains("overall_width=1.5", listed)
        Assert.Contains("tag=SOIL3 layer=0 text=7", listed)
        ' water 3 and 4 down: 30 and 40 below the top, 2 beyond half the width
        Assert.Contains("block=Water0h position=1062.75,55,0", listed)
        Assert.Contains("block=Water24h position=1062.75,45,0", listed)
        ' section at 250: B-2's elevation from the surface (102.5), one layer 4 deep
        Assert.Contains("block=BoreSection position=1030,325,0 dynamic=stratum_1=40 stratum_2=0", listed)
        Assert.Contains("B-2" & vbLf & "2+50.00 -20", listed.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub WorkbookBorings_AreDrawnInSectionWithTheirStationLabels()
        ' B-1 of borings.brh/.mtl as a workbook sheet: the same column, and its label with the station as written.
        Dim workbook As String = Path.Combine(Path.GetTempPath(), "borings-" & Guid.NewGuid().ToString("N") & ".xlsm")
        BoreHoleDataTests.WriteWorkbook(workbook, New Dictionary(Of String, Dictionary(Of String, String)) From {
            {"B-1", New Dictionary(Of String, String) From {{"B1", "yes"}, {"D3", "B-1"}, {"D4", "1+00"}, {"D6", "10"}, {"D7", "98.5"},
                                                            {"D13", "3"}, {"I4", "2"}, {"K4", "1"}, {"I5", "5"}, {"K5", "3"}, {"I6", "9"}, {"K6", "7"}}}})
        session.Open(Path.Combine(folder, "bores.xml"))
        Dim printed As String = session.Run("PELTELINBoreHole", "UICLICK", "rbExcel", "UITYPE", "txtFilename", workbook, "UICLICK", "btnRun", "LIST", "ALL", "")
        File.Delete(workbook)

        Assert.Contains("block=BoreSection position=1060,85,0 dynamic=stratum_1=20 stratum_2=30 stratum_3=40 stratum_4=0", printed)
        Assert.Contains("B-1" & vbLf & "1+00 10", printed.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub StationsAheadOfAStationEquation_BecomeRawStations()
        Dim drawing As String = Path.Combine(Path.GetTempPath(), "equation-" & Guid.NewGuid().ToString("N") & ".xml")
        File.WriteAllText(drawing, "<Drawing><BlockTable><BlockTableRecord name=""*Model_Space"">" &
            "<Alignment handle=""1A"" name=""EQ"" start=""0,0"" direction=""0"" startStation=""0""><tangent length=""2000"" />" &
            "<stationEquation rawStationBack=""1050"" stationBack=""1050"" stationAhead=""1100"" /></Alignment>" &
            "</BlockTableRecord></BlockTable></Drawing>")
        Dim borings As String = Path.Combine(Path.GetTempPath(), "equation-" & Guid.NewGuid().ToString("N") & ".brh")
        File.WriteAllText(borings, "borehole_name,station,offset" & vbLf & "B-1,5+00,0" & vbLf & "B-2,11+20,0" & vbLf)
        session.Open(drawing)
        Dim data As New CalvoNex.BoreHoleData(borings, "", New List(Of String))
        File.Delete(drawing)
        File.Delete(borings)

        Using tr = session.Document.Database.TransactionManager.StartTransaction()
            Dim alignment = CType(tr.GetObject(Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.GetAlignmentIds()(0), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.Civil.DatabaseServices.Alignment)
            Call New CalvoNex.PELTELINBoreHoles().ConvertStationsToRawStations(alignment, data)
        End Using

        ' back of the equation: unchanged; ahead: raw back 1050 plus 20 past the ahead station 1100
        Assert.Equal({500.0, 1070.0}, data.boreHoleList.Select(Function(b) b.boreStation))
    End Sub

    ''' <summary>Once the errors dialog opens, copies its rows ("text | bore") into rows and clicks the button chosen.</summary>
    Private Shared Function AnswerErrors(rows As List(Of String), choose As Func(Of CalvoNex.frmErrors, Button)) As Timer
        Dim answer As New Timer With {.Interval = 100}
        AddHandler answer.Tick,
            Sub()
                Dim errors As CalvoNex.frmErrors = Application.OpenForms.OfType(Of CalvoNex.frmErrors)().FirstOrDefault()
                If errors Is Nothing Then Return
                answer.Stop()
                For Each row As DataGridViewRow In errors.dataGridErrors.Rows
                    rows.Add(row.Cells(0).Value & " | " & row.Cells(1).Value)
                Next
                choose(errors).PerformClick()
            End Sub
        answer.Start()
        Return answer
    End Function

    <Fact>
    Public Sub DataErrorsAreListed_AndNoPlacesNothing()
        Dim material As String = Path.Combine(Path.GetTempPath(), "orphan-" & Guid.NewGuid().ToString("N") & ".mtl")
        File.WriteAllText(material, File.ReadAllText(Path.Combine(folder, "borings.mtl")) & "B-9,1,depth,2" & vbLf)
        Dim rows As New List(Of String)
        Dim answer As Timer = AnswerErrors(rows, Function(errors) errors.btnNo)
        session.Open(Path.Combine(folder, "bores.xml"))
        Dim printed As String = session.Run("PELTELINBoreHole", "UITYPE", "txtFilename", Path.Combine(folder, "borings.brh"),
                                            "UITYPE", "txtMaterialFilename", material, "UICLICK", "btnRun", "LIST", "ALL", "")
        File.Delete(material)

        Assert.Equal({"Orphaned material entry: no matching bore hole entry | B-9"}, rows)
        Assert.DoesNotContain("BlockReference", printed)
    End Sub

    <Fact>
    Public Sub ABoringOffTheSurfaceIsListed_AndYesPlacesTheOthers()
        ' B-3 at 2+00, 100 right, lies off the surface EG and has no elevation of its own
        Dim borings As String = Path.Combine(Path.GetTempPath(), "offsurface-" & Guid.NewGuid().ToString("N") & ".brh")
        File.WriteAllText(borings, File.ReadAllText(Path.Combine(folder, "borings.brh")) & "B-3,2+00.00,100,,," & vbLf)
        Dim rows As New List(Of String)
        Dim answer As Timer = AnswerErrors(rows, Function(errors) errors.btnYes)
        session.Open(Path.Combine(folder, "bores.xml"))
        Dim printed As String = session.Run("PELTELINBoreHole", "UITYPE", "txtFilename", borings,
                                            "UITYPE", "txtMaterialFilename", Path.Combine(folder, "borings.mtl"), "UICLICK", "btnRun", "LIST", "ALL", "")
        answer.Dispose()
        File.Delete(borings)

        Assert.Contains("Bore Surface Elevation Calculation from Surface Error | B-3", rows)
        Assert.DoesNotContain("text=B-3", printed)
        Assert.Contains("block=BoreSection position=1030,325,0", printed)
        Assert.Contains("[CalvoNex] Processing Complete", printed)
    End Sub

    <Fact>
    Public Sub ByDistanceChosenInTheScript_ProjectsOnlyBoringsWithinTheDistance()
        session.Open(Path.Combine(folder, "bores.xml"))
        Dim printed As String = session.Run("PELTELINBoreHole", "UITYPE", "txtFilename", Path.Combine(folder, "borings.brh"),
                                            "UITYPE", "txtMaterialFilename", Path.Combine(folder, "borings.mtl"), "UICLICK", "rbDistance",
                                            "UITYPE", "txtDistanceBefore", "100", "UITYPE", "txtDistanceAfter", "100", "UICLICK", "btnRun", "LIST", "ALL", "")

        ' the borings lie 150 apart: within 100 % of the gap, but not within 100 ft, of the other section
        Assert.Contains("block=BoreSection position=1060,85,0", printed)
        Assert.DoesNotContain("block=BoreSection position=1030,125,0", printed)
    End Sub
End Class
