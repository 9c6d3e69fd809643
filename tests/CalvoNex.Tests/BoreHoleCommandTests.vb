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
        listed = session.Run("PELTELINBoreHole", "UITEXT", "_txtFilename", Path.Combine(folder, "borings.brh"),
                             "UITEXT", "_txtMaterialFilename", Path.Combine(folder, "borings.mtl"), "UICLICK", "_btnRun", "LIST", "ALL", "")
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
End Class
