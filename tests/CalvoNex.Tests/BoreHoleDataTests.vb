Imports System.IO
Imports Xunit

''' <summary>The boring data of the CSV pair (.brh borings, .mtl material layers), as the command reads it.</summary>
Public Class BoreHoleDataTests
    Private Shared Function Read(errors As List(Of String)) As BoreHoleData
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Return New BoreHoleData(Path.Combine(folder, "borings.brh"), Path.Combine(folder, "borings.mtl"), errors)
    End Function

    <Fact>
    Public Sub Csv_GivesEachBoringItsStationOffsetElevationWaterAndOwnLayers()
        Dim errors As New List(Of String)
        Dim data As BoreHoleData = Read(errors)

        Assert.Empty(errors)
        Dim b1 As boreHole = data.boreHoleList(0), b2 As boreHole = data.boreHoleList(1)
        Assert.Equal({"B-1", "B-2"}, data.boreHoleList.Select(Function(b) b.boreLabel))
        Assert.Equal(100.0, b1.boreStation)
        Assert.Equal(-20.0, b2.boreOffset)
        ' the elevation column is the boring's elevation; an empty one leaves it to the surface
        Assert.Equal("98.5", b1.boreElevation)
        Assert.Equal("", b2.boreElevation)
        ' the 24-hour water level of the last column is read
        Assert.Equal("4", b1.bore24Water)
        Assert.Equal("4.5", b2.bore24Water)
        ' each material row is its own layer
        Assert.Equal({"1", "3", "7"}, b1.boreBoxes.Select(Function(s) s.boreSoilType))
        Assert.Equal({2.0, 5.0, 9.0}, b1.boreBoxes.Select(Function(s) s.boreDepth))
        Assert.Equal({"2"}, b2.boreBoxes.Select(Function(s) s.boreSoilType))
    End Sub

    <Fact>
    Public Sub Csv_AMaterialRowWithoutItsBoringIsReportedAsOrphaned()
        Dim material As String = Path.GetTempFileName()
        File.WriteAllText(material, "borehole_name,material_name,type_of_elev,doc_or_se" & vbLf & "B-9,1,depth,2" & vbLf)
        Dim errors As New List(Of String)
        Dim data As New BoreHoleData(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "borings.brh"), material, errors)
        File.Delete(material)

        Assert.Equal({"Orphaned material entry: no matching bore hole entry,B-9"}, errors)
        Assert.Empty(data.boreHoleList(0).boreBoxes)
    End Sub
End Class
