Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' While a begin or end point is picked, shows where the cursor falls on the picked entity: the station on an alignment,
''' else the point.
''' </summary>
Public Class eventPointMonitor
    Public Sub SelectPointOnCurve_PointMonitor(sender As Object, e As PointMonitorEventArgs)
        Dim curve = formMLine.AppVars.CurveEntity
        If curve Is Nothing Then Return
        Dim pnt As Point3d = curve.GetClosestPointTo(e.Context.ComputedPoint, False)
        If formMLine.selAlignment IsNot Nothing Then
            e.AppendToolTipText("Station: " & (formMLine.selAlignment.GetDistAtPoint(pnt) + formMLine.selAlignment.StartingStation).ToString("00+##.##"))
        Else
            e.AppendToolTipText($"Point: ({pnt.X:0.##}, {pnt.Y:0.##}, {pnt.Z:0.##})")
        End If
    End Sub
End Class
