Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports PayItemDataBase
Imports TalvoVio

''' <summary>
''' Example commands: each asks for what one of the library's drawing jobs needs and runs it.
''' </summary>
Public Class MarkingCommands

    Private Shared Function Ask(ByVal message As String) As String
        Dim options As New PromptStringOptions(vbCrLf & message) With {.AllowSpaces = True}
        Return Active.Editor.GetString(options).StringResult
    End Function

    Private Shared Function AskPoint(ByVal message As String) As Point3d
        Return Active.Editor.GetPoint(vbCrLf & message).Value
    End Function

    Private Shared Function AskNumber(ByVal message As String) As Double
        Return Active.Editor.GetDouble(vbCrLf & message).Value
    End Function

    Private Shared Function AskCurve(ByVal message As String) As Curve
        Dim result As PromptEntityResult = Active.Editor.GetEntity(vbCrLf & message)
        Using tr As Transaction = Active.Database.TransactionManager.StartTransaction()
            Return TryCast(tr.GetObject(result.ObjectId, OpenMode.ForRead), Curve)
        End Using
    End Function

    Private Shared Function AskPayItem(ByVal which As String) As PavementMarking
        Dim item As New Payitem
        item.Attributes.Id = Ask(which & " pay item number:")
        item.Attributes.Description = Ask(which & " pay item description:")
        item.Attributes.Layer = Ask(which & " pay item layer:")
        Return New PavementMarking(item)
    End Function

    <CommandMethod("TVCHEVRONS")>
    Public Shared Sub Chevrons()
        Dim job As New DrawPavementMarkingChevrons
        job.Side1 = AskCurve("Select side 1:")
        job.Side2 = AskCurve("Select side 2:")
        job.DivergeMergePoint = AskPoint("Diverge or merge point:")
        job.BreakingLinePoint = AskPoint("Breaking line point:")
        job.DistanceBetweenChevrons = AskNumber("Distance between chevrons:")
        job.Tolerance = AskNumber("Shortest chevron to draw:")
        job.Type = If(Active.Editor.GetKeywords(vbCrLf & "Type", "Diverge", "Merge").StringResult = "Merge",
                      DrawPavementMarkingChevrons.ChevronType.Merge, DrawPavementMarkingChevrons.ChevronType.Diverge)
        job.PavementMarking = AskPayItem("Chevron")
        job.XData = job.PavementMarking.PavementPayItem.ResultBuffer()
        job.DrawChevrons()
    End Sub

    <CommandMethod("TVSEPARATORS")>
    Public Shared Sub Separators()
        Dim job As New DrawPavementMarkingSeparation
        job.Side1 = AskCurve("Select side 1:")
        job.Side2 = AskCurve("Select side 2:")
        job.BeginPoint = AskPoint("Begin point:")
        job.ReferencePoint = AskPoint("Reference point:")
        job.EndPoint = AskPoint("End point:")
        job.SlashAngle = AskNumber("Slash angle in degrees:") * Math.PI / 180
        job.DistanceBetweenPavementMarkings = AskNumber("Distance between stripes:")
        job.SlashType = If(Active.Editor.GetKeywords(vbCrLf & "Spacing", "Fixed", "Variable").StringResult = "Fixed",
                           DrawPavementMarkingSeparation.Type.Fixed, DrawPavementMarkingSeparation.Type.Variable)
        job.PavementMarking = AskPayItem("Separator")
        job.XData = job.PavementMarking.PavementPayItem.ResultBuffer()
        job.DrawSeparatorStripes()
    End Sub

    <CommandMethod("TVSTRIPING")>
    Public Shared Sub Striping()
        Dim job As New DrawPavmentMarkings
        job.CurveEntity = AskCurve("Select the edge:")
        job.ActualStartingPoint = job.CurveEntity.GetClosestPointTo(AskPoint("Start point:"), False)
        job.ActualEndingPoint = job.CurveEntity.GetClosestPointTo(AskPoint("End point:"), False)
        job.Offset = AskNumber("Offset:")
        job.DistanceBetweenStripes = AskNumber("Distance between stripes:")
        job.Justification = CInt(AskNumber("Justification (0 inside, 1 center, 2 outside):"))
        job.InsidePavementMarking = AskPayItem("Inside")
        If Active.Editor.GetKeywords(vbCrLf & "Outside stripe too", "Yes", "No").StringResult = "Yes" Then
            job.OutsidePavementMarking = AskPayItem("Outside")
        End If
        job.PlaceStriping()
    End Sub

    <CommandMethod("TVSHAPE")>
    Public Shared Sub Shape()
        Dim marking As PavementMarking = AskPayItem("Shape")
        Dim islands As Boolean = Active.Editor.GetKeywords(vbCrLf & "Detect islands", "Yes", "No").StringResult = "Yes"
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Call New XData().AddRegAppTableRecord(tr, doc)
            tr.Commit()
        End Using
        Call New DrawShape(marking.PavementPayItem.Attributes.Layer, marking.PavementPayItem.ResultBuffer(), islands).CreateShape()
    End Sub

    <CommandMethod("TVJIG")>
    Public Shared Sub PolylineJig()
        JigPavementMarkingChevrons.Jig()
    End Sub

    <CommandMethod("TVPICK")>
    Public Shared Sub Pick()
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim picked As SelectedEntity = PromptForEntityEndingEventHandler.GetEntity(doc, tr, "Select an object:")
            If picked IsNot Nothing Then
                Active.InfoMessage(vbCrLf & picked.Message & ", " & picked.SelectedObject.GetType().Name & " " &
                                   picked.SelectedObject.Handle.ToString() & If(picked.Remove, ", copied into the drawing", ""))
            End If
            tr.Commit()
        End Using
    End Sub

    <CommandMethod("TVPOINTONCURVE")>
    Public Shared Sub PointOnCurve()
        Dim curve As Curve = AskCurve("Select a curve:")
        Dim point As Point3d = New PointMonitorEventHandlers().GetPointOnCurve(curve)
        Active.InfoMessage(vbCrLf & "Point on curve: " & point.ToString())
    End Sub
End Class
