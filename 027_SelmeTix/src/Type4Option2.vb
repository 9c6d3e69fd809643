' Builds a corridor subassembly for a raised traffic separator: a closed cross-section with sloped
' faces, a crown point and a rectangular leg notched into its underside, optionally with pavement
' and base layers hanging beneath it. GetInputParametersImplement registers the size index, layer
' depths, marked point name and link and shape codes, each with a TrafficSeparator default.
' DrawImplement reads them back by the same keys and falls back to those defaults when a read
' throws. In Layout mode the width comes from a three-entry size table and everything is level;
' otherwise the width and rise come from the offset and elevation of a named marked point relative
' to the subassembly origin. Each lower layer reuses the bottom links of the layer above as its
' top edge, so links must be added before any shape that uses them.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports PELTELINSubAssemblyUtilities

''' <summary>
''' Type4Option2 generates points, links, and shapes, if specified.
''' </summary>
Public Class Type4Option2
	Inherits SATemplate
	' Add custom input parameters here. Appropriate links/shapes using these values should also be drawn.
	Dim FrictionCourseDepth As Double = Units.ThreeQuarterInch

	''' <summary>
	''' Contributes no logical names of its own; only the base template's are declared.
	''' </summary>
	Protected Overrides Sub GetLogicalNamesImplement(corridorState As CorridorState)
		MyBase.GetLogicalNamesImplement(corridorState)
	End Sub

	''' <summary>
	''' Registers every input that DrawImplement reads, each seeded with its TrafficSeparator
	''' default. The key strings here must match those passed to Value() there, or the draw silently
	''' falls back to defaults. ShapeCodeTrafficSeparator is seeded from ShapeCodeBarrier.
	''' </summary>
	Protected Overrides Sub GetInputParametersImplement(corridorState As CorridorState)
		MyBase.GetInputParametersImplement(corridorState)

		Dim coreParamsLong As ParamLongCollection = corridorState.ParamsLong
		Dim coreParamsDouble As ParamDoubleCollection = corridorState.ParamsDouble
		Dim coreParamsString As ParamStringCollection = corridorState.ParamsString
		coreParamsLong.Add("SeparatorSize", TrafficSeparator.SeparatorSize)
		coreParamsDouble.Add("FrictionCourseDepth", TrafficSeparator.FrictionCourseDepth)
		coreParamsDouble.Add("PavementDepth", TrafficSeparator.PavementDepth)
		coreParamsDouble.Add("BaseDepth", TrafficSeparator.BaseDepth)
		coreParamsString.Add("MarkedPointName", TrafficSeparator.MarkedPointName)
		coreParamsString.Add("LinkCodeTop", TrafficSeparator.LinkCodeTop)
		coreParamsString.Add("LinkCodeDatum", TrafficSeparator.LinkCodeDatum)
		coreParamsString.Add("ShapeCodeTrafficSeparator", TrafficSeparator.ShapeCodeBarrier)
	End Sub

	''' <summary>
	''' Declares no outputs beyond the base template's.
	''' </summary>
	Protected Overrides Sub GetOutputParametersImplement(corridorState As CorridorState)
		MyBase.GetOutputParametersImplement(corridorState)
	End Sub
	''' <summary>
	''' Method called by the CorridorSateDrawContext on construction of this subassembly.
	''' </summary>
	''' <param name="corridorState">Class containing read/write corridor state objects.</param>
	Protected Overrides Sub DrawImplement(corridorState As CorridorState)
		' Reads the inputs, picks a width, then adds points, links and shapes to the corridor
		' state collections in that order, because each link needs its points and each shape needs
		' its links.
		Dim coreParamsLong As ParamLongCollection = corridorState.ParamsLong
		Dim coreParamsDouble As ParamDoubleCollection = corridorState.ParamsDouble
		Dim coreParamsString As ParamStringCollection = corridorState.ParamsString
		Dim contextPoint As PointCollection = corridorState.Points
		Dim contextLink As LinkCollection = corridorState.Links
		Dim contextShape As ShapeCollection = corridorState.Shapes

		' Subassembly input parameters
		Dim separatorSize As Integer

		' Each input read is wrapped so that a missing or unreadable parameter falls back to the
		' matching TrafficSeparator default instead of aborting the draw.
		Try
			separatorSize = coreParamsLong.Value("SeparatorSize")
		Catch ex As System.Exception
			separatorSize = TrafficSeparator.SeparatorSize
		End Try

		Dim frictionDepth As Double
		Try
			frictionDepth = coreParamsDouble.Value("FrictionCourseDepth")
		Catch ex As System.Exception
			frictionDepth = TrafficSeparator.FrictionCourseDepth
		End Try

		Dim pavementDepth As Double
		Try
			pavementDepth = coreParamsDouble.Value("PavementDepth")
		Catch ex As System.Exception
			pavementDepth = TrafficSeparator.PavementDepth
		End Try

		Dim baseDepth As Double
		Try
			baseDepth = coreParamsDouble.Value("BaseDepth")
		Catch ex As System.Exception
			baseDepth = TrafficSeparator.BaseDepth
		End Try

		Dim markedPointName As String
		Try
			' The marked point name is the one input without a silent fallback: if it cannot be
			' read, an error is recorded on the corridor state and the method returns before any
			' point, link or shape is added.
			markedPointName = coreParamsString.Value("MarkedPointName")
		Catch ex As System.Exception
			markedPointName = TrafficSeparator.MarkedPointName
			FDOTSAUtilities.RecordError(corridorState, CType(&H8004001A, CorridorError), "Unable to find Marked Point", "PELTELIN Traffic Separator Subassembly")
			Return
		End Try

		Dim linkCodeTopSeparator As String
		Try
			' The user's top link codes are joined to the default top code with a comma, so both
			' are applied; FormatCodes is later given that comma as its separator. If the read
			' throws, only the default code is used.
			linkCodeTopSeparator = coreParamsString.Value("LinkCodeTop") & "," & TrafficSeparator.LinkCodeTop
		Catch ex As System.Exception
			linkCodeTopSeparator = TrafficSeparator.LinkCodeTop
		End Try

		Dim linkCodeDatumSeparator As String
		Try
			' Datum codes are combined the same way. They end up only on whichever bottom surface
			' is lowest: the separator's underside, the pavement bottom or the base bottom.
			linkCodeDatumSeparator = coreParamsString.Value("LinkCodeDatum") & "," & TrafficSeparator.LinkCodeDatum
		Catch ex As System.Exception
			linkCodeDatumSeparator = TrafficSeparator.LinkCodeDatum
		End Try

		Dim shapeCodeTrafficSeparator As String
		Try
			' Shape codes are combined the same way, with ShapeCodeBarrier as the fixed default.
			shapeCodeTrafficSeparator = coreParamsString.Value("ShapeCodeTrafficSeparator") & "," & TrafficSeparator.ShapeCodeBarrier
		Catch ex As System.Exception
			shapeCodeTrafficSeparator = TrafficSeparator.ShapeCodeBarrier
		End Try

		' UI units - default value
		Dim nonStandardSeparatorWidth As Double
		Dim nonStandardSeparatorHeight As Double

		' Size index 0, 1 and 2 select width and height pairs (Feet4 with QuarterInch, Feet6 with
		' HalfInch, Feet8 plus Inch6 with ThreeQuarterInch). Any other index leaves both at zero,
		' which gives a zero width in Layout mode. Outside Layout mode the width is replaced by
		' the marked point distance when that lookup succeeds, and the height is not used.
		If separatorSize = 0 Then
			nonStandardSeparatorWidth = Units.Feet4
			nonStandardSeparatorHeight = Units.QuarterInch
		ElseIf separatorSize = 1 Then
			nonStandardSeparatorWidth = Units.Feet6
			nonStandardSeparatorHeight = Units.HalfInch
		ElseIf separatorSize = 2 Then
			nonStandardSeparatorWidth = Units.Feet8 + Units.Inch6
			nonStandardSeparatorHeight = Units.ThreeQuarterInch
		End If

		' Points
		Dim points(0 To 10) As Point
		' Links
		Dim links(0 To 10) As Link
		' Constants
		Dim legWidth = Units.Inch1
		' legHeight runs horizontally along the underside and legWidth is the notch depth below
		' it, so the leg is Feet1 long and Inch1 deep.
		Dim legHeight = Units.Feet1

		' Pavement carried into legs
		Dim pointsPavement(0 To 3) As Point
		' Eight pavement links: five taken from the separator's underside and three new ones for
		' the two sides and the bottom.
		Dim linksPavement(0 To 7) As Link
		Dim shapeCodePavement As String = TrafficSeparator.ShapeCodePavement

		' Base carried into legs
		Dim pointsBase(0 To 3) As Point
		' Four base links: the pavement bottom link plus three new ones.
		Dim linksBase(0 To 3) As Link
		Dim shapeCodeBase As String = TrafficSeparator.ShapeCodeBase

		' Layout mode ignores the marked point and draws a level separator from the size table,
		' with its left face foot at the origin.
		If corridorState.Mode = CorridorMode.Layout Then
			' Points 0, 1 and 2 are the left face foot, top corner and bottom; 3, 4 and 5 mirror
			' them on the right; 6 to 9 outline the leg; 10 is the crown. Top corners sit Inch2
			' inward and Inch6 up from the face feet.
			points(0) = contextPoint.Add(0.0, 0.0, TrafficSeparator.PointCodeFACEL)
			points(1) = contextPoint.Add(points(0).Offset + Units.Inch2, points(0).Elevation + Units.Inch6, TrafficSeparator.PointCodeTOPL)
			points(2) = contextPoint.Add(points(0).Offset, points(0).Elevation - frictionDepth, TrafficSeparator.PointCodeEmpty)
			points(3) = contextPoint.Add(points(0).Offset + nonStandardSeparatorWidth, points(0).Elevation, TrafficSeparator.PointCodeFACER)
			points(4) = contextPoint.Add(points(3).Offset - Units.Inch2, points(3).Elevation + Units.Inch6, TrafficSeparator.PointCodeTOPR)
			points(5) = contextPoint.Add(points(3).Offset, points(3).Elevation - frictionDepth, TrafficSeparator.PointCodeEmpty)
			' The leg is centred under the separator: with a width of 6 and a leg length of 1 it
			' starts at offset 6/2 - 1/2 = 2.5 and ends at 3.5, one legWidth below the friction
			' course bottom.
			points(6) = contextPoint.Add(points(2).Offset + (nonStandardSeparatorWidth / 2 - legHeight / 2), points(2).Elevation, TrafficSeparator.PointCodeEmpty) 'PT_L_TOP
			points(7) = contextPoint.Add(points(6).Offset, points(6).Elevation - legWidth, TrafficSeparator.PointCodeEmpty)
			points(8) = contextPoint.Add(points(7).Offset + legHeight, points(7).Elevation, TrafficSeparator.PointCodeEmpty)
			points(9) = contextPoint.Add(points(8).Offset, points(8).Elevation + legWidth, TrafficSeparator.PointCodeEmpty)
			' The crown sits at mid width, raised by the size table height above the top corner
			' points rather than above the face feet.
			points(10) = contextPoint.Add(points(0).Offset + nonStandardSeparatorWidth / 2, points(1).Elevation + nonStandardSeparatorHeight, TrafficSeparator.PointCodeTOPC)

			' The eleven links trace one closed loop 0-1-10-4-3-5-9-8-7-6-2-0, over the crown,
			' down the right face and back along the underside through the leg; the shape below
			' relies on this unbroken order.
			links(0) = contextLink.Add(points(0), points(1), FDOTSAUtilities.FormatCodes(linkCodeTopSeparator, ","))
			links(1) = contextLink.Add(points(1), points(10), FDOTSAUtilities.FormatCodes(linkCodeTopSeparator, ","))
			links(2) = contextLink.Add(points(10), points(4), FDOTSAUtilities.FormatCodes(linkCodeTopSeparator, ","))
			links(3) = contextLink.Add(points(4), points(3), FDOTSAUtilities.FormatCodes(linkCodeTopSeparator, ","))
			links(4) = contextLink.Add(points(3), points(5), TrafficSeparator.LinkCodeEmpty)

			' The underside links carry the datum code only when no pavement is drawn beneath;
			' otherwise they stay uncoded and the datum moves down to a lower layer.
			If pavementDepth <= 0 Then
				links(5) = contextLink.Add(points(5), points(9), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
				links(6) = contextLink.Add(points(9), points(8), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
				links(7) = contextLink.Add(points(8), points(7), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
				links(8) = contextLink.Add(points(7), points(6), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
				links(9) = contextLink.Add(points(6), points(2), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
			Else
				links(5) = contextLink.Add(points(5), points(9), TrafficSeparator.LinkCodeEmpty)
				links(6) = contextLink.Add(points(9), points(8), TrafficSeparator.LinkCodeEmpty)
				links(7) = contextLink.Add(points(8), points(7), TrafficSeparator.LinkCodeEmpty)
				links(8) = contextLink.Add(points(7), points(6), TrafficSeparator.LinkCodeEmpty)
				links(9) = contextLink.Add(points(6), points(2), TrafficSeparator.LinkCodeEmpty)
			End If

			links(10) = contextLink.Add(points(2), points(0), TrafficSeparator.LinkCodeEmpty)

			' Shape
			Dim shapeSeparator As Autodesk.Civil.DatabaseServices.Shape
			' All eleven slots of links are filled on this path, so the whole array forms the
			' separator outline.
			shapeSeparator = contextShape.Add(links, FDOTSAUtilities.FormatCodes(shapeCodeTrafficSeparator, ","))

			' Pavement points
			If pavementDepth > 0 Then
				' The pavement layer hangs below the separator's underside: its top corners are
				' the reused points 2 and 5 and its bottom corners sit pavementDepth straight
				' below them, so the leg notch is carried into the pavement outline.
				pointsPavement(0) = points(2)
				pointsPavement(1) = points(5)
				pointsPavement(2) = contextPoint.Add(pointsPavement(0).Offset, pointsPavement(0).Elevation - pavementDepth, TrafficSeparator.PointCodeEmpty)
				pointsPavement(3) = contextPoint.Add(pointsPavement(1).Offset, pointsPavement(1).Elevation - pavementDepth, TrafficSeparator.PointCodeEmpty)

				'' Pavement links
				linksPavement(0) = links(5)
				linksPavement(1) = links(6)
				linksPavement(2) = links(7)
				linksPavement(3) = links(8)
				linksPavement(4) = links(9)
				' The pavement loop runs 5-9-8-7-6-2 along the shared underside, then down the
				' left side, across the bottom and up the right side back to point 5.
				linksPavement(5) = contextLink.Add(pointsPavement(0), pointsPavement(2), TrafficSeparator.LinkCodeEmpty)
				' The pavement bottom carries the datum only when no base layer follows.
				If baseDepth <= 0 Then
					linksPavement(6) = contextLink.Add(pointsPavement(2), pointsPavement(3), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
				Else
					linksPavement(6) = contextLink.Add(pointsPavement(2), pointsPavement(3), TrafficSeparator.LinkCodeEmpty)
				End If
				linksPavement(7) = contextLink.Add(pointsPavement(3), pointsPavement(1), TrafficSeparator.LinkCodeEmpty)

				'' Pavement shape
				Dim shapePavement As Autodesk.Civil.DatabaseServices.Shape
				shapePavement = contextShape.Add(linksPavement, shapeCodePavement)

				' Base points
				If baseDepth > 0 Then
					' The base layer is drawn only inside the pavement branch, so a positive
					' baseDepth with no pavement draws nothing; its top edge is the pavement
					' bottom link.
					pointsBase(0) = pointsPavement(2)
					pointsBase(1) = pointsPavement(3)
					pointsBase(2) = contextPoint.Add(pointsBase(0).Offset, pointsBase(0).Elevation - baseDepth, TrafficSeparator.PointCodeEmpty)
					pointsBase(3) = contextPoint.Add(pointsBase(1).Offset, pointsBase(1).Elevation - baseDepth, TrafficSeparator.PointCodeEmpty)

					'' Base links
					linksBase(0) = linksPavement(6)
					' Base loop: the shared pavement bottom, then down the right side, back along
					' the bottom with the datum code, and up the left side.
					linksBase(1) = contextLink.Add(pointsBase(1), pointsBase(3), TrafficSeparator.LinkCodeEmpty)
					linksBase(2) = contextLink.Add(pointsBase(3), pointsBase(2), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
					linksBase(3) = contextLink.Add(pointsBase(2), pointsBase(0), TrafficSeparator.LinkCodeEmpty)

					'' Base shape
					Dim shapeBase As Autodesk.Civil.DatabaseServices.Shape
					shapeBase = contextShape.Add(linksBase, shapeCodeBase)
				End If
			End If

		Else
			' Outside Layout mode the separator spans from the origin to the marked point: the
			' offset between them becomes the width and the elevation difference becomes its rise.
			Dim markedPoint As Autodesk.Civil.Runtime.ParamPoint = Nothing
			Dim deltaZ As Double
			Dim slope As Double
			' Any failure in this block is swallowed and values assigned before it are kept. A
			' failure before deltaZ is set leaves deltaZ and slope at zero and the size table
			' width in place, giving a level shape like the Layout one.
			Try
				markedPoint = FDOTSAUtilities.GetMarkedPoint(markedPointName, corridorState)

				' find intersection length and slope
				Dim database = HostApplicationServices.WorkingDatabase
				Dim tm = database.TransactionManager

				Dim alignmentId As ObjectId = Nothing
				Dim startPoint As New PointInMem
				FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, alignmentId, startPoint)
				Dim alignment = CType(tm.GetObject(alignmentId, OpenMode.ForRead, False, True), Alignment)

				Dim markedStation As Double
				Dim markedOffset As Double
				' Converts the marked point to a station and offset along the alignment found
				' above, so its offset can be compared with the origin's.
				alignment.StationOffset(markedPoint.Station, markedPoint.Offset, markedStation, markedOffset)

				' For example, a marked offset of 10.5 with the origin at 0.5 and a rise of 0.2
				' gives a width of 10 and a slope of 0.02.
				Dim deltaX = markedOffset - startPoint.Offset
				deltaZ = markedPoint.Elevation - startPoint.Elevation
				slope = deltaZ / deltaX

				nonStandardSeparatorWidth = deltaX
			Catch ex As System.Exception
				' do nothing
			End Try

			' Create drawing geometry
			points(0) = contextPoint.Add(0.0, 0.0, TrafficSeparator.PointCodeFACEL)
			points(1) = contextPoint.Add(points(0).Offset + Units.Inch2, points(0).Elevation + Units.Inch6, TrafficSeparator.PointCodeTOPL)
			points(2) = contextPoint.Add(points(0).Offset, points(0).Elevation - frictionDepth, TrafficSeparator.PointCodeEmpty)
			' The right face is raised by deltaZ, so the right face foot lands at the marked
			' point's elevation relative to the origin.
			points(3) = contextPoint.Add(points(0).Offset + nonStandardSeparatorWidth, points(0).Elevation + deltaZ, TrafficSeparator.PointCodeFACER)
			points(4) = contextPoint.Add(points(3).Offset - Units.Inch2, points(3).Elevation + Units.Inch6, TrafficSeparator.PointCodeTOPR)
			points(5) = contextPoint.Add(points(3).Offset, points(3).Elevation - frictionDepth, TrafficSeparator.PointCodeEmpty)

			' The leg follows the sloped underside. Point 2 sits at offset 0, so offset times
			' slope gives the rise along it: with width 10, leg length 1 and slope 0.02, the leg
			' starts at 4.5, 0.09 above point 2, and ends at 5.5, 0.11 above it.
			Dim x_L_Bottom = points(2).Offset + (nonStandardSeparatorWidth / 2 - legHeight / 2)
			Dim z_L_Bottom = points(2).Elevation + x_L_Bottom * slope

			points(6) = contextPoint.Add(x_L_Bottom, z_L_Bottom, TrafficSeparator.PointCodeEmpty)
			points(7) = contextPoint.Add(points(6).Offset, points(6).Elevation - legWidth, TrafficSeparator.PointCodeEmpty)
			Dim x_L_Top = x_L_Bottom + legHeight
			Dim z_L_Top = points(2).Elevation + x_L_Top * slope
			' Points 6 and 9 lie on the line from point 2 to point 5, and 7 and 8 sit legWidth
			' below them, so the notch bottom runs parallel to the underside.
			points(8) = contextPoint.Add(x_L_Top, z_L_Top - legWidth, TrafficSeparator.PointCodeEmpty)
			points(9) = contextPoint.Add(x_L_Top, z_L_Top, TrafficSeparator.PointCodeEmpty)

			' intersect sloped lines from the two top points to find the crown point
			Dim point1_slope As Double = 0.02 ' ~ 1.2 degree upslope
			Dim point1 As Point2d = New Point2d(points(1).Offset, points(1).Elevation)
			Dim point6 As Point2d = New Point2d(points(4).Offset, points(4).Elevation)

			Dim line1Slope As Double = point1_slope
			Dim line1Point As Point2d = point1
			Dim line2Point As Point2d = point6
			Dim line1Length As Double = 1
			Dim line2Slope As Double = -1
			Dim line2Length As Double = nonStandardSeparatorWidth + 1

			Dim intersectionFound As Boolean = False
			' The crown is sought where a line rising at point1_slope from the left top corner
			' meets a line from the right top corner; the helper reports through intersectionFound
			' whether one was found.
			Dim intersection As Point2d = FDOTSAUtilities.GetIntersectionOf_Point1Slope1_Point2Slope2(line1Point.X, line1Point.Y, line1Slope, line1Length,
														 line2Point.X, line2Point.Y, line1Slope, line2Slope, line2Length,
														 intersectionFound)

			' Without an intersection the crown point is still added at the midpoint of the two
			' top corners, but no link goes through it: the top runs straight from 1 to 4, leaving
			' ten links.
			If intersectionFound = False Then
				' no intersection, place the crown point midway between the top points
				Dim avgDx = (points(4).Offset - points(1).Offset) / 2
				Dim avgDy = (points(4).Elevation - points(1).Elevation) / 2

				points(10) = contextPoint.Add(points(1).Offset + avgDx, points(1).Elevation + avgDy, TrafficSeparator.PointCodeTOPC)

				links(0) = contextLink.Add(points(0), points(1), FDOTSAUtilities.FormatCodes(linkCodeTopSeparator, ","))
				links(1) = contextLink.Add(points(1), points(4), FDOTSAUtilities.FormatCodes(linkCodeTopSeparator, ","))
				links(2) = contextLink.Add(points(4), points(3), FDOTSAUtilities.FormatCodes(linkCodeTopSeparator, ","))
				links(3) = contextLink.Add(points(3), points(5), TrafficSeparator.LinkCodeEmpty)

				If pavementDepth <= 0 Then
					links(4) = contextLink.Add(points(5), points(9), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
					links(5) = contextLink.Add(points(9), points(8), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
					links(6) = contextLink.Add(points(8), points(7), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
					links(7) = contextLink.Add(points(7), points(6), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
					links(8) = contextLink.Add(points(6), points(2), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
				Else
					links(4) = contextLink.Add(points(5), points(9), TrafficSeparator.LinkCodeEmpty)
					links(5) = contextLink.Add(points(9), points(8), TrafficSeparator.LinkCodeEmpty)
					links(6) = contextLink.Add(points(8), points(7), TrafficSeparator.LinkCodeEmpty)
					links(7) = contextLink.Add(points(7), points(6), TrafficSeparator.LinkCodeEmpty)
					links(8) = contextLink.Add(points(6), points(2), TrafficSeparator.LinkCodeEmpty)
				End If

				links(9) = contextLink.Add(points(2), points(0), TrafficSeparator.LinkCodeEmpty)
				' Trims links to its ten filled slots so the shape is not given an empty eleventh
				' entry.
				ReDim Preserve links(9)

				' Shape
				Dim shapeSeparator As Autodesk.Civil.DatabaseServices.Shape
				shapeSeparator = contextShape.Add(links, FDOTSAUtilities.FormatCodes(shapeCodeTrafficSeparator, ","))

				' Pavement points
				If pavementDepth > 0 Then
					' Same pavement and base layering as in Layout mode, but the underside links
					' sit at indices 4 to 8 because the crown link is absent on this path.
					pointsPavement(0) = points(2)
					pointsPavement(1) = points(5)
					pointsPavement(2) = contextPoint.Add(pointsPavement(0).Offset, pointsPavement(0).Elevation - pavementDepth, TrafficSeparator.PointCodeEmpty)
					pointsPavement(3) = contextPoint.Add(pointsPavement(1).Offset, pointsPavement(1).Elevation - pavementDepth, TrafficSeparator.PointCodeEmpty)

					'' Pavement links
					linksPavement(0) = links(4)
					linksPavement(1) = links(5)
					linksPavement(2) = links(6)
					linksPavement(3) = links(7)
					linksPavement(4) = links(8)
					linksPavement(5) = contextLink.Add(pointsPavement(0), pointsPavement(2), TrafficSeparator.LinkCodeEmpty)
					If baseDepth <= 0 Then
						linksPavement(6) = contextLink.Add(pointsPavement(2), pointsPavement(3), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
					Else
						linksPavement(6) = contextLink.Add(pointsPavement(2), pointsPavement(3), TrafficSeparator.LinkCodeEmpty)
					End If
					linksPavement(7) = contextLink.Add(pointsPavement(3), pointsPavement(1), TrafficSeparator.LinkCodeEmpty)

					'' Pavement shape
					Dim shapePavement As Autodesk.Civil.DatabaseServices.Shape
					shapePavement = contextShape.Add(linksPavement, shapeCodePavement)

					' Base points
					If baseDepth > 0 Then
						pointsBase(0) = pointsPavement(2)
						pointsBase(1) = pointsPavement(3)
						pointsBase(2) = contextPoint.Add(pointsBase(0).Offset, pointsBase(0).Elevation - baseDepth, TrafficSeparator.PointCodeEmpty)
						pointsBase(3) = contextPoint.Add(pointsBase(1).Offset, pointsBase(1).Elevation - baseDepth, TrafficSeparator.PointCodeEmpty)

						'' Base links
						linksBase(0) = linksPavement(6)
						linksBase(1) = contextLink.Add(pointsBase(1), pointsBase(3), TrafficSeparator.LinkCodeEmpty)
						linksBase(2) = contextLink.Add(pointsBase(3), pointsBase(2), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
						linksBase(3) = contextLink.Add(pointsBase(2), pointsBase(0), TrafficSeparator.LinkCodeEmpty)

						'' Base shape
						Dim shapeBase As Autodesk.Civil.DatabaseServices.Shape
						shapeBase = contextShape.Add(linksBase, shapeCodeBase)
					End If
				End If

			Else
				' With an intersection the crown joins the top edge, giving the same eleven-link
				' loop and layering as in Layout mode, only sloped.
				points(10) = contextPoint.Add(intersection.X, intersection.Y, TrafficSeparator.PointCodeTOPC)
				links(0) = contextLink.Add(points(0), points(1), FDOTSAUtilities.FormatCodes(linkCodeTopSeparator, ","))
				links(1) = contextLink.Add(points(1), points(10), FDOTSAUtilities.FormatCodes(linkCodeTopSeparator, ","))
				links(2) = contextLink.Add(points(10), points(4), FDOTSAUtilities.FormatCodes(linkCodeTopSeparator, ","))
				links(3) = contextLink.Add(points(4), points(3), FDOTSAUtilities.FormatCodes(linkCodeTopSeparator, ","))
				links(4) = contextLink.Add(points(3), points(5), TrafficSeparator.LinkCodeEmpty)

				If pavementDepth <= 0 Then
					links(5) = contextLink.Add(points(5), points(9), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
					links(6) = contextLink.Add(points(9), points(8), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
					links(7) = contextLink.Add(points(8), points(7), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
					links(8) = contextLink.Add(points(7), points(6), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
					links(9) = contextLink.Add(points(6), points(2), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
				Else
					links(5) = contextLink.Add(points(5), points(9), TrafficSeparator.LinkCodeEmpty)
					links(6) = contextLink.Add(points(9), points(8), TrafficSeparator.LinkCodeEmpty)
					links(7) = contextLink.Add(points(8), points(7), TrafficSeparator.LinkCodeEmpty)
					links(8) = contextLink.Add(points(7), points(6), TrafficSeparator.LinkCodeEmpty)
					links(9) = contextLink.Add(points(6), points(2), TrafficSeparator.LinkCodeEmpty)
				End If

				links(10) = contextLink.Add(points(2), points(0), TrafficSeparator.LinkCodeEmpty)

				' Shape
				Dim shapeSeparator As Autodesk.Civil.DatabaseServices.Shape
				shapeSeparator = contextShape.Add(links, FDOTSAUtilities.FormatCodes(shapeCodeTrafficSeparator, ","))

				' Pavement points
				If pavementDepth > 0 Then
					pointsPavement(0) = points(2)
					pointsPavement(1) = points(5)
					pointsPavement(2) = contextPoint.Add(pointsPavement(0).Offset, pointsPavement(0).Elevation - pavementDepth, TrafficSeparator.PointCodeEmpty)
					pointsPavement(3) = contextPoint.Add(pointsPavement(1).Offset, pointsPavement(1).Elevation - pavementDepth, TrafficSeparator.PointCodeEmpty)

					'' Pavement links
					linksPavement(0) = links(5)
					linksPavement(1) = links(6)
					linksPavement(2) = links(7)
					linksPavement(3) = links(8)
					linksPavement(4) = links(9)
					linksPavement(5) = contextLink.Add(pointsPavement(0), pointsPavement(2), TrafficSeparator.LinkCodeEmpty)
					If baseDepth <= 0 Then
						linksPavement(6) = contextLink.Add(pointsPavement(2), pointsPavement(3), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
					Else
						linksPavement(6) = contextLink.Add(pointsPavement(2), pointsPavement(3), TrafficSeparator.LinkCodeEmpty)
					End If
					linksPavement(7) = contextLink.Add(pointsPavement(3), pointsPavement(1), TrafficSeparator.LinkCodeEmpty)

					'' Pavement shape
					Dim shapePavement As Autodesk.Civil.DatabaseServices.Shape
					shapePavement = contextShape.Add(linksPavement, shapeCodePavement)

					' Base points
					If baseDepth > 0 Then
						pointsBase(0) = pointsPavement(2)
						pointsBase(1) = pointsPavement(3)
						pointsBase(2) = contextPoint.Add(pointsBase(0).Offset, pointsBase(0).Elevation - baseDepth, TrafficSeparator.PointCodeEmpty)
						pointsBase(3) = contextPoint.Add(pointsBase(1).Offset, pointsBase(1).Elevation - baseDepth, TrafficSeparator.PointCodeEmpty)

						'' Base links
						linksBase(0) = linksPavement(6)
						linksBase(1) = contextLink.Add(pointsBase(1), pointsBase(3), TrafficSeparator.LinkCodeEmpty)
						linksBase(2) = contextLink.Add(pointsBase(3), pointsBase(2), FDOTSAUtilities.FormatCodes(linkCodeDatumSeparator, ","))
						linksBase(3) = contextLink.Add(pointsBase(2), pointsBase(0), TrafficSeparator.LinkCodeEmpty)

						'' Base shape
						Dim shapeBase As Autodesk.Civil.DatabaseServices.Shape
						shapeBase = contextShape.Add(linksBase, shapeCodeBase)
					End If

				End If
			End If

		End If

	End Sub

End Class
