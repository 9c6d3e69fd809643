''' <summary>
''' Builds a curbed traffic separator cross-section for a corridor subassembly. TrafficSeparator
''' holds default parameter values and point, link and shape codes, and Units holds inch and foot
''' lengths expressed in feet. Type1Option1 registers the parameters and draws the section.
''' DrawImplement reads its parameters from the corridor state, falling back to the TrafficSeparator
''' defaults, and sets a width and a top-center rise from the size index. It then adds thirteen
''' points, a closed outline of links and two shapes. In Layout mode the width comes from the size
''' alone; in other modes the right edge is placed from a marked point measured from the subassembly
''' origin, and the top center comes from an intersection, or a midpoint when there is none.
''' </summary>
Public Class TrafficSeparator
	''' <summary>
	''' Default size index for DrawImplement, where 0, 1 and 2 select widths of 4 ft, 6 ft and 8 ft
	''' 6 in.
	''' </summary>
	Public Shared SeparatorSize As Integer = 0
	Public Shared MarkedPointName As String = "Empty"
	Public Shared FrictionCourseDepth As Double = 0.0625
	Public Shared PavementDepth As Double = 0.3333
	Public Shared BaseDepth As Double = 0.5
	''' <summary>
	''' These codes come from the shared code table; TOPL, TOPC and TOPR go on the left top, center
	''' peak and right top points of the drawn section.
	''' </summary>
	Public Shared PointCodeTOPC As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.TopC.Code
	Public Shared PointCodeTOPR As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.TopR.Code
	Public Shared PointCodeTOPL As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.TopL.Code
	Public Shared PointCodeFACER As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.FaceR.Code
	Public Shared PointCodeFACEL As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.FaceL.Code
	''' <summary>
	''' Points and links given these empty codes carry no code.
	''' </summary>
	Public Shared PointCodeEmpty As String = String.Empty
	Public Shared LinkCodeTop As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Top.Code
	Public Shared LinkCodeDatum As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Datum.Code
	Public Shared LinkCodeEmpty As String = String.Empty
	''' <summary>
	''' DrawImplement tags the outer separator outline with ShapeCodeBarrier and the notch under it
	''' with ShapeCodeSubgrade.
	''' </summary>
	Public Shared ShapeCodeBarrier As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Barrier.Code
	Public Shared ShapeCodeSubgrade As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Subgrade.Code
	Public Shared ShapeCodePavement As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Base.Code
	Public Shared ShapeCodeBase As String = PELTELINSubAssemblyUtilities.CodesSpecific.Codes.Base.Code
End Class

''' <summary>
''' All lengths are in feet, so each inch value is a fraction of twelve; for example, Inch9 = 9/12 =
''' 0.75 ft.
''' </summary>
Public Class Units
	Public Shared QuarterInch As Double = 0.25 / 12.0
	Public Shared HalfInch As Double = 0.5 / 12.0
	Public Shared ThreeQuarterInch As Double = 0.75 / 12.0

	Public Shared Inch1 As Double = 1.0 / 12.0
	Public Shared Inch2 As Double = 2.0 / 12.0
	Public Shared Inch3 As Double = 3.0 / 12.0
	Public Shared Inch4 As Double = 4.0 / 12.0
	Public Shared Inch5 As Double = 5.0 / 12.0
	Public Shared Inch6 As Double = 6.0 / 12.0
	Public Shared Inch7 As Double = 7.0 / 12.0
	Public Shared Inch8 As Double = 8.0 / 12.0
	Public Shared Inch9 As Double = 9.0 / 12.0
	Public Shared Inch10 As Double = 10.0 / 12.0
	Public Shared Inch11 As Double = 11.0 / 12.0

	Public Shared Feet1 As Double = 1.0
	Public Shared Feet2 As Double = 2.0
	Public Shared Feet3 As Double = 3.0
	Public Shared Feet4 As Double = 4.0
	Public Shared Feet5 As Double = 5.0
	Public Shared Feet6 As Double = 6.0
	Public Shared Feet7 As Double = 7.0
	Public Shared Feet8 As Double = 8.0
	Public Shared Feet9 As Double = 9.0
	Public Shared Feet10 As Double = 10.0

End Class

Public Class Type1Option1
	Inherits SATemplate

	Protected Overrides Sub GetLogicalNamesImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
		MyBase.GetLogicalNamesImplement(corridorState)

	End Sub

	''' <summary>
	''' Registers the five user-editable parameters with the TrafficSeparator defaults. The names
	''' must match the keys that DrawImplement reads back, or it falls to its defaults.
	''' </summary>
	Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
		MyBase.GetInputParametersImplement(corridorState)
		Dim paramsLong As Autodesk.Civil.Runtime.ParamLongCollection
		Dim paramsString As Autodesk.Civil.Runtime.ParamStringCollection
		paramsLong = corridorState.ParamsLong
		paramsString = corridorState.ParamsString

		paramsLong.Add("SeparatorSize", TrafficSeparator.SeparatorSize)
		paramsString.Add("MarkedPointName", TrafficSeparator.MarkedPointName)
		paramsString.Add("LinkCodeTop", TrafficSeparator.LinkCodeTop)
		paramsString.Add("LinkCodeDatum", TrafficSeparator.LinkCodeDatum)
		' The user shape code is registered under ShapeCodeTrafficSeparator and seeded with the
		' barrier code.
		paramsString.Add("ShapeCodeTrafficSeparator", TrafficSeparator.ShapeCodeBarrier)
	End Sub

	Protected Overrides Sub GetOutputParametersImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
		MyBase.GetOutputParametersImplement(corridorState)
	End Sub

	''' <summary>
	''' Reads the parameters, builds points 0–5 for the left curb and 6–11 as their mirror at the
	''' width, plus point 12 at the top center. It links them into one closed outline shape and adds
	''' a second four-link shape for the notch between points 3, 4, 10 and 9.
	''' </summary>
	Protected Overrides Sub DrawImplement(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState)
		Dim paramsLong As Autodesk.Civil.Runtime.ParamLongCollection
		Dim paramsString As Autodesk.Civil.Runtime.ParamStringCollection
		Dim points As Autodesk.Civil.DatabaseServices.PointCollection
		Dim links As Autodesk.Civil.DatabaseServices.LinkCollection
		Dim shapes As Autodesk.Civil.DatabaseServices.ShapeCollection
		paramsLong = corridorState.ParamsLong
		paramsString = corridorState.ParamsString
		points = corridorState.Points
		links = corridorState.Links
		shapes = corridorState.Shapes

		'Get parameters
		Dim separatorSize As Integer
		Try
			' A missing SeparatorSize parameter falls back to the default size 0.
			separatorSize = paramsLong.Value("SeparatorSize")
		Catch ex As Exception
			separatorSize = TrafficSeparator.SeparatorSize
		End Try
		Dim markedPointName As String
		Try
			' The marked point name is fetched before the mode check, so if it is missing nothing
			' is drawn, even in Layout mode.
			markedPointName = paramsString.Value("MarkedPointName")
		Catch ex As Exception
			markedPointName = TrafficSeparator.MarkedPointName
			PELTELINSubAssemblyUtilities.FDOTSAUtilities.RecordError(corridorState, CType(-2147221478, Autodesk.Civil.Runtime.CorridorError), "Unable to find Marked Point", "PELTELIN Traffic Separator Subassembly")
			Return 'can't draw without a marked point
		End Try
		Dim linkCodesTop As String
		Try
			' The user code is followed by the default code, so each link gets both once
			' FormatCodes splits the comma list.
			linkCodesTop = paramsString.Value("LinkCodeTop") & "," & TrafficSeparator.LinkCodeTop
		Catch ex As Exception
			linkCodesTop = TrafficSeparator.LinkCodeTop
		End Try
		Dim linkCodesDatum As String
		Try
			linkCodesDatum = paramsString.Value("LinkCodeDatum") & "," & TrafficSeparator.LinkCodeDatum
		Catch ex As Exception
			linkCodesDatum = TrafficSeparator.LinkCodeDatum
		End Try
		Dim shapeCodesBarrier As String
		Try
			shapeCodesBarrier = paramsString.Value("ShapeCodeTrafficSeparator") & "," & TrafficSeparator.ShapeCodeBarrier
		Catch ex As Exception
			shapeCodesBarrier = TrafficSeparator.ShapeCodeBarrier
		End Try

		Dim width As Double
		Dim keyHoleDepth As Double
		' For size 0 the section is 4 ft wide and the center rises 0.25 in above the tops. Size 1
		' gives 6 ft and 0.5 in, and size 2 gives 8.5 ft and 0.75 in. Any other value leaves both
		' at zero.
		If separatorSize = 0 Then
			width = Units.Feet4
			keyHoleDepth = Units.QuarterInch
		ElseIf separatorSize = 1 Then
			width = Units.Feet6
			keyHoleDepth = Units.HalfInch
		ElseIf separatorSize = 2 Then
			width = Units.Feet8 + Units.Inch6
			keyHoleDepth = Units.ThreeQuarterInch
		End If

		' The array bounds are inclusive: 13 points (0–12), 13 outline links and 4 notch links.
		Dim pts(12) As Autodesk.Civil.DatabaseServices.Point
		Dim ls(12) As Autodesk.Civil.DatabaseServices.Link
		Dim ls2(3) As Autodesk.Civil.DatabaseServices.Link
		Dim shapeCode As String = TrafficSeparator.ShapeCodeSubgrade

		' Layout mode draws the fixed-size section with the right edge level with the left.
		If (corridorState.Mode = Autodesk.Civil.Runtime.CorridorMode.Layout) Then
			' Left side from the origin, in inches: pt1 (0, 2), pt2 (9, 5), pt3 (9, 0), pt4 (6,
			' −7) and pt5 (0, −7). This forms a 2 in face, a rise to the top, a drop to the notch
			' and a 7 in deep bottom.
			pts(0) = points.Add(0.0, 0.0, TrafficSeparator.PointCodeEmpty)
			pts(1) = points.Add(pts(0).Offset, pts(0).Elevation + Units.Inch2, TrafficSeparator.PointCodeFACEL)
			pts(2) = points.Add(pts(1).Offset + Units.Inch9, pts(1).Elevation + Units.Inch3, TrafficSeparator.PointCodeTOPL)
			pts(3) = points.Add(pts(2).Offset, pts(2).Elevation - Units.Inch5, TrafficSeparator.PointCodeEmpty)
			pts(4) = points.Add(pts(3).Offset - Units.Inch3, pts(3).Elevation - Units.Inch7, TrafficSeparator.PointCodeEmpty)
			pts(5) = points.Add(pts(4).Offset - Units.Inch6, pts(4).Elevation, TrafficSeparator.PointCodeEmpty)

			' The right side mirrors the left about the width. For width 4 ft, pt8 lies at 4 −
			' 0.75 = 3.25 ft and pt10 at 3.5 ft.
			pts(6) = points.Add(pts(0).Offset + width, pts(0).Elevation, TrafficSeparator.PointCodeEmpty)
			pts(7) = points.Add(pts(6).Offset, pts(6).Elevation + Units.Inch2, TrafficSeparator.PointCodeEmpty)
			pts(8) = points.Add(pts(7).Offset - Units.Inch9, pts(7).Elevation + Units.Inch3, TrafficSeparator.PointCodeTOPR)
			pts(9) = points.Add(pts(8).Offset, pts(8).Elevation - Units.Inch5, TrafficSeparator.PointCodeEmpty)
			pts(10) = points.Add(pts(9).Offset + Units.Inch3, pts(9).Elevation - Units.Inch7, TrafficSeparator.PointCodeEmpty)
			pts(11) = points.Add(pts(10).Offset + Units.Inch6, pts(10).Elevation, TrafficSeparator.PointCodeEmpty)

			' The peak sits at mid-width above pt2. For size 0 it is at offset 2 ft and elevation
			' (5 + 0.25)/12 ≈ 0.4375 ft.
			pts(12) = points.Add(pts(0).Offset + width / 2.0, pts(2).Elevation + keyHoleDepth, TrafficSeparator.PointCodeTOPC)

			' These six links trace the top from the left face over the peak to the right face,
			' and each carries the top codes.
			ls(0) = links.Add(pts(0), pts(1), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesTop, ","))
			ls(1) = links.Add(pts(1), pts(2), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesTop, ","))
			ls(2) = links.Add(pts(2), pts(12), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesTop, ","))
			ls(3) = links.Add(pts(12), pts(8), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesTop, ","))
			ls(4) = links.Add(pts(8), pts(7), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesTop, ","))
			ls(5) = links.Add(pts(7), pts(6), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesTop, ","))

			' The outline continues down the right side, across the bottom and through the notch
			' (11→10→9→3→4→5) back to point 0. Only the bottom runs 11–10 and 4–5 carry datum
			' codes.
			ls(6) = links.Add(pts(6), pts(11), TrafficSeparator.LinkCodeEmpty)
			ls(7) = links.Add(pts(11), pts(10), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesDatum, ","))
			ls(8) = links.Add(pts(10), pts(9), TrafficSeparator.LinkCodeEmpty)
			ls(9) = links.Add(pts(9), pts(3), TrafficSeparator.LinkCodeEmpty)
			ls(10) = links.Add(pts(3), pts(4), TrafficSeparator.LinkCodeEmpty)
			ls(11) = links.Add(pts(4), pts(5), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesDatum, ","))
			ls(12) = links.Add(pts(5), pts(0), TrafficSeparator.LinkCodeEmpty)

			' The thirteen links form one closed loop, so the outer shape excludes the notch
			' region bounded by points 3, 4, 10 and 9.
			Dim sh As Autodesk.Civil.DatabaseServices.Shape = shapes.Add(ls, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(shapeCodesBarrier, ","))

			' The notch shape reuses the three notch links of the outline and closes them with a
			' new datum link from pt4 to pt10.
			ls2(0) = ls(8)
			ls2(1) = ls(9)
			ls2(2) = ls(10)
			ls2(3) = links.Add(pts(4), pts(10), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesDatum, ","))

			Dim sh2 As Autodesk.Civil.DatabaseServices.Shape = shapes.Add(ls2, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(shapeCode, ","))
		Else
			' In non-Layout modes the width and the right-edge rise come from the marked point. If
			' any lookup in the Try block throws, the error is swallowed, the width keeps its
			' size-table value and riseOut stays 0.
			Dim pt As Autodesk.Civil.Runtime.ParamPoint
			Dim riseOut As Double = 0.0
			Try
				pt = PELTELINSubAssemblyUtilities.FDOTSAUtilities.GetMarkedPoint(markedPointName, corridorState)
				Dim db As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase
				Dim tm As Autodesk.AutoCAD.DatabaseServices.TransactionManager = db.TransactionManager
				Dim alGUID As Autodesk.AutoCAD.DatabaseServices.ObjectId
				Dim orgCogoPoint As New Autodesk.Civil.DatabaseServices.PointInMem
				PELTELINSubAssemblyUtilities.FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, alGUID, orgCogoPoint)
				Dim al As Autodesk.Civil.DatabaseServices.Alignment = tm.GetObject(alGUID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead, False, True)
				Dim staRes As Double = 0.0
				Dim offRes As Double = 0.0
				' The marked point's Station and Offset are passed to the alignment, and only the
				' returned offset is kept for the run.
				al.StationOffset(pt.Station, pt.Offset, staRes, offRes)
				' Run and rise are measured from the subassembly origin. For example, a marked
				' point 6 ft out and 0.5 ft higher gives width 6 and riseOut 0.5.
				Dim runOut As Double = offRes - orgCogoPoint.Offset
				riseOut = pt.Elevation - orgCogoPoint.Elevation
				Dim slope As Double = (riseOut / runOut)
				width = runOut
			Catch ex As Exception
			End Try

			pts(0) = points.Add(0.0, 0.0, TrafficSeparator.PointCodeEmpty)
			pts(1) = points.Add(pts(0).Offset, pts(0).Elevation + Units.Inch2, TrafficSeparator.PointCodeFACEL)
			pts(2) = points.Add(pts(1).Offset + Units.Inch9, pts(1).Elevation + Units.Inch3, TrafficSeparator.PointCodeTOPL)
			pts(3) = points.Add(pts(2).Offset, pts(2).Elevation - Units.Inch5, TrafficSeparator.PointCodeEmpty)
			pts(4) = points.Add(pts(3).Offset - Units.Inch3, pts(3).Elevation - Units.Inch7, TrafficSeparator.PointCodeEmpty)
			pts(5) = points.Add(pts(4).Offset - Units.Inch6, pts(4).Elevation, TrafficSeparator.PointCodeEmpty)

			' Only the right side is lifted by riseOut, so the top of a non-level section follows
			' the slope from the left curb to the marked point.
			pts(6) = points.Add(pts(0).Offset + width, pts(0).Elevation + riseOut, TrafficSeparator.PointCodeEmpty)
			pts(7) = points.Add(pts(6).Offset, pts(6).Elevation + Units.Inch2, TrafficSeparator.PointCodeEmpty)
			pts(8) = points.Add(pts(7).Offset - Units.Inch9, pts(7).Elevation + Units.Inch3, TrafficSeparator.PointCodeTOPR)
			pts(9) = points.Add(pts(8).Offset, pts(8).Elevation - Units.Inch5, TrafficSeparator.PointCodeEmpty)
			pts(10) = points.Add(pts(9).Offset + Units.Inch3, pts(9).Elevation - Units.Inch7, TrafficSeparator.PointCodeEmpty)
			pts(11) = points.Add(pts(10).Offset + Units.Inch6, pts(10).Elevation, TrafficSeparator.PointCodeEmpty)

			'Get Top Center Point
			Dim slopeCenter As Double = 0.02
			' The center point comes from the utility's intersection of lines through pt2 and pt8,
			' using these slope and offset arguments. didIntersect reports whether one was found.
			Dim alSlope As Double = 1.0
			Dim prSlope As Double = -1.0
			Dim alOffsetStart As Double = width + 1.0
			Dim didIntersect As Boolean = False
			Dim ptCenter As Autodesk.AutoCAD.Geometry.Point2d = PELTELINSubAssemblyUtilities.FDOTSAUtilities.GetIntersectionOf_Point1Slope1_Point2Slope2(pts(2).Offset, pts(2).Elevation, slopeCenter, alSlope, pts(8).Offset, pts(8).Elevation, slopeCenter, prSlope, alOffsetStart, didIntersect)

			' When an intersection is found, the outline has the same thirteen links as in Layout
			' mode, with the peak at the intersection.
			If didIntersect Then
				pts(12) = points.Add(ptCenter.X, ptCenter.Y, TrafficSeparator.PointCodeTOPC)

				ls(0) = links.Add(pts(0), pts(1), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesTop, ","))
				ls(1) = links.Add(pts(1), pts(2), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesTop, ","))
				ls(2) = links.Add(pts(2), pts(12), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesTop, ","))
				ls(3) = links.Add(pts(12), pts(8), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesTop, ","))
				ls(4) = links.Add(pts(8), pts(7), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesTop, ","))
				ls(5) = links.Add(pts(7), pts(6), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesTop, ","))

				ls(6) = links.Add(pts(6), pts(11), TrafficSeparator.LinkCodeEmpty)
				ls(7) = links.Add(pts(11), pts(10), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesDatum, ","))
				ls(8) = links.Add(pts(10), pts(9), TrafficSeparator.LinkCodeEmpty)
				ls(9) = links.Add(pts(9), pts(3), TrafficSeparator.LinkCodeEmpty)
				ls(10) = links.Add(pts(3), pts(4), TrafficSeparator.LinkCodeEmpty)
				ls(11) = links.Add(pts(4), pts(5), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesDatum, ","))
				ls(12) = links.Add(pts(5), pts(0), TrafficSeparator.LinkCodeEmpty)

				ls2(0) = ls(8)
				ls2(1) = ls(9)
				ls2(2) = ls(10)
				ls2(3) = links.Add(pts(4), pts(10), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesDatum, ","))
			Else
				'Get Top Center Point
				Dim runCenter As Double = (pts(8).Offset - pts(2).Offset) / 2.0
				' With no intersection the center point is the midpoint of pt2 and pt8. For width
				' 6 and rise 0.5, pt2 is at (0.75, 0.4167) and pt8 at (5.25, 0.9167), so the
				' center is (3.0, 0.6667).
				Dim riseCenter As Double = (pts(8).Elevation - pts(2).Elevation) / 2.0
				pts(12) = points.Add(pts(2).Offset + runCenter, pts(2).Elevation + riseCenter, TrafficSeparator.PointCodeTOPC)

				ls(0) = links.Add(pts(0), pts(1), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesTop, ","))
				ls(1) = links.Add(pts(1), pts(2), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesTop, ","))
				' The top goes straight from pt2 to pt8 and skips the center point, so this
				' outline has only twelve links, each shifted down one index.
				ls(2) = links.Add(pts(2), pts(8), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesTop, ","))
				ls(3) = links.Add(pts(8), pts(7), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesTop, ","))
				ls(4) = links.Add(pts(7), pts(6), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesTop, ","))

				ls(5) = links.Add(pts(6), pts(11), TrafficSeparator.LinkCodeEmpty)
				ls(6) = links.Add(pts(11), pts(10), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesDatum, ","))
				ls(7) = links.Add(pts(10), pts(9), TrafficSeparator.LinkCodeEmpty)
				ls(8) = links.Add(pts(9), pts(3), TrafficSeparator.LinkCodeEmpty)
				ls(9) = links.Add(pts(3), pts(4), TrafficSeparator.LinkCodeEmpty)
				ls(10) = links.Add(pts(4), pts(5), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesDatum, ","))
				ls(11) = links.Add(pts(5), pts(0), TrafficSeparator.LinkCodeEmpty)
				' Trimming the array drops the unfilled last slot, so the shape receives only the
				' twelve links that were created.
				ReDim Preserve ls(11)

				' Because of the one-index shift, the notch links are now ls(7) to ls(9) rather
				' than ls(8) to ls(10).
				ls2(0) = ls(7)
				ls2(1) = ls(8)
				ls2(2) = ls(9)
				ls2(3) = links.Add(pts(4), pts(10), PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(linkCodesDatum, ","))
			End If

			' Both branches finish by adding the barrier outline and the subgrade notch shape from
			' whichever link arrays were filled.
			Dim sh As Autodesk.Civil.DatabaseServices.Shape = shapes.Add(ls, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(shapeCodesBarrier, ","))
			Dim sh2 As Autodesk.Civil.DatabaseServices.Shape = shapes.Add(ls2, PELTELINSubAssemblyUtilities.FDOTSAUtilities.FormatCodes(shapeCode, ","))
		End If
	End Sub
End Class
