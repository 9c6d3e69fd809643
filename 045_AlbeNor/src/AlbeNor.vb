' Builds a guardrail cross-section for a corridor subassembly: a post rectangle, an offset block
' on top of the post, and a folded beam profile hung on the block's far face. Six inputs live in
' the active document's corridor state parameter collections. GetInputParametersImplement
' registers their defaults, and the properties read them back, falling back to the constants when
' a lookup throws. DrawImplement runs DrawGuardrail, which calls CreatePost, CreateOffsetBlock and
' CreateBeam in that order, because each one places its points from the previous one's point
' array. Side sets a mirror factor that negates horizontal steps, and Face picks which top corner
' of the post carries the block.
Imports Autodesk.Civil
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports PELTELINSubAssemblyUtilities
Imports PELTELINSubAssemblyUtilities.CodesSpecific
Public Class AlbeNor
	Inherits SATemplate

#Region "Enums"
	''' <summary>
	''' Values 0 and 1 are compared against Side in DrawGuardrail; Inside (1) selects the mirrored
	''' drawing.
	''' </summary>
	Private Enum EnumFace
		Outside
		Inside
	End Enum

	''' <summary>
	''' Numeric values 0 to 3 match the PostType values that CreatePost tests to pick a post width.
	''' </summary>
	Private Enum EnumPostType
		Timber
		SteelW6x85
		SteelW6x9
		SteelC6
	End Enum

#End Region

	' Stores Input Parameters
	Const SideDefault As Long = 0  ' Enums
	''' <summary>
	''' These defaults are registered in GetInputParametersImplement and are returned by the
	''' property getters whenever a parameter lookup throws.
	''' </summary>
	Const FaceDefault As Long = 0
	Const HeightDefault As Double = 2.0833
	Const DepthDefault As Double = 3.8333
	Const BeamTypeDefault As Long = 0
	Const PostTypeDefault As Long = 0 'Creosote Timber

	''' <summary>
	''' Backing fields are overwritten on every property get, so they hold only the last value read
	''' or written.
	''' </summary>
	Private _side As Long
	Private _face As Long
	Private _beamType As Long
	Private _height As Double
	Private _depth As Double
	Private _postType As Long
	Private _corridorState As CorridorState
	Private _paramsLong As ParamLongCollection
	Private _paramsDouble As ParamDoubleCollection
	Private _paramsString As ParamStringCollection


#Region "Input Parameters"
	''' <summary>
	''' Every input property follows the same pattern: the getter reads the named entry and uses the
	''' default on any exception. The setter updates the entry, or adds it when updating throws.
	''' </summary>
	Public Property Side As Long
		Get
			Try
				_side = ParamsLong.Value("Side")
			Catch ex As Exception
				_side = SideDefault
			End Try
			Return _side
		End Get
		Set(value As Long)
			Try
				ParamsLong("Side").Value = value
			Catch ex As Exception
				ParamsLong.Add("Side", value)
			End Try
			_side = value
		End Set
	End Property

	Public Property Face As Long
		Get
			Try
				_face = ParamsLong.Value("Face")
			Catch ex As Exception
				_face = FaceDefault
			End Try
			Return _face
		End Get
		Set(value As Long)
			Try
				ParamsLong("Face").Value = value
			Catch ex As Exception
				ParamsLong.Add("Face", value)
			End Try
			_face = value
		End Set
	End Property

	Public Property BeamType As Long
		Get
			Try
				_beamType = ParamsLong.Value("BeamType")
			Catch ex As Exception
				_beamType = BeamTypeDefault
			End Try
			Return _beamType
		End Get
		Set(value As Long)
			Try
				ParamsLong("BeamType").Value = value
			Catch ex As Exception
				ParamsLong.Add("BeamType", value)
			End Try
			_beamType = value
		End Set
	End Property

	''' <summary>
	''' Stored under the name "BeamHeight". CreatePost uses it as the post's height above its origin
	''' point.
	''' </summary>
	Public Property Height As Double
		Get
			Try
				_height = ParamsDouble.Value("BeamHeight")
			Catch ex As Exception
				_height = HeightDefault
			End Try
			Return _height
		End Get
		Set(value As Double)
			Try
				ParamsDouble("BeamHeight").Value = value
			Catch ex As Exception
				ParamsDouble.Add("BeamHeight", value)
			End Try
			_height = value
		End Set
	End Property

	''' <summary>
	''' Stored under the name "PostDepth". CreatePost uses it as the extra length the post extends
	''' below its origin point.
	''' </summary>
	Public Property Depth As Double
		Get
			Try
				_depth = ParamsDouble.Value("PostDepth")
			Catch ex As Exception
				_depth = DepthDefault
			End Try

			Return _depth
		End Get
		Set(value As Double)
			Try
				ParamsDouble("PostDepth").Value = value
			Catch ex As Exception
				ParamsDouble.Add("PostDepth", value)
			End Try
			_depth = value
		End Set
	End Property

	Public Property PostType As Long
		Get
			Try
				_postType = ParamsLong.Value("PostType")
			Catch ex As Exception
				_postType = PostTypeDefault
			End Try

			Return _postType
		End Get
		Set(value As Long)
			Try
				ParamsLong("PostType").Value = value
			Catch ex As Exception
				ParamsLong.Add("PostType", value)
			End Try
			_postType = value
		End Set
	End Property

#End Region

#Region "Member Variables"
	''' <summary>
	''' Fetched from the active document once and then cached. Every parameter collection and
	''' drawing collection in this class comes from this state, not from the corridorState
	''' arguments.
	''' </summary>
	Public ReadOnly Property MyCorridorState As CorridorState
		Get
			If IsNothing(_corridorState) Then
				_corridorState = CivilApplication.ActiveDocument.CorridorState
			End If

			Return _corridorState
		End Get
	End Property

	''' <summary>
	''' The getter replaces the field with the cached state's collection on each read, so a value
	''' assigned through the setter is not what later reads return.
	''' </summary>
	Public Property ParamsLong As ParamLongCollection
		Get
			_paramsLong = MyCorridorState.ParamsLong
			Return _paramsLong
		End Get
		Set
			_paramsLong = Value
		End Set
	End Property

	Public Property ParamsDouble As ParamDoubleCollection
		Get
			_paramsDouble = MyCorridorState.ParamsDouble
			Return _paramsDouble
		End Get
		Set
			_paramsDouble = Value
		End Set
	End Property

	Public Property ParamsString As ParamStringCollection
		Get
			_paramsString = MyCorridorState.ParamsString
			Return _paramsString
		End Get
		Set
			_paramsString = Value
		End Set
	End Property
#End Region

	''' <summary>
	''' Adds each parameter with its default under the names the properties look up. The Add calls
	''' go through the ParamsLong and ParamsDouble getters, so they reach the cached corridor
	''' state's collections.
	''' </summary>
	Protected Overrides Sub GetInputParametersImplement(corridorState As CorridorState)
		ParamsLong = corridorState.ParamsLong
		ParamsDouble = corridorState.ParamsDouble

		ParamsLong.Add("Side", SideDefault)
		ParamsLong.Add("Face", FaceDefault)
		ParamsLong.Add("BeamType", BeamTypeDefault)
		ParamsLong.Add("PostType", PostTypeDefault)
		ParamsDouble.Add("BeamHeight", HeightDefault)
		ParamsDouble.Add("PostDepth", DepthDefault)

	End Sub

	Protected Overrides Sub DrawImplement(corridorState As CorridorState)
		DrawGuardrail(corridorState)
	End Sub

	''' <summary>
	''' Post and block links are closed into shapes with the guardrail code. Beam links are added to
	''' the corridor's links only.
	''' </summary>
	Public Sub DrawGuardrail(corridorState As CorridorState)
		Dim posts(5) As Point
		Dim block(3) As Point
		Dim beam(5) As Point
		Dim listPostLinks As New List(Of Link)
		Dim listBlockLinks As New List(Of Link)
		Dim listBeamLinks As New List(Of Link)

		Dim corridorPoints As PointCollection = MyCorridorState.Points
		Dim corridorLinks As LinkCollection = MyCorridorState.Links
		Dim corridorShapes As ShapeCollection = MyCorridorState.Shapes

		' Side 1 gives -1, which negates every horizontal step in the three builders and mirrors
		' the rail about the origin.
		Dim myFlip As Double = 1

		If Side = EnumFace.Inside Then
			myFlip = -1
		End If

		CreatePost(posts, corridorPoints, listPostLinks, corridorLinks, myFlip)
		CreateOffsetBlock(block, corridorPoints, posts, listBlockLinks, corridorLinks, myFlip)
		CreateBeam(beam, corridorPoints, block, listBeamLinks, corridorLinks, myFlip)

		corridorShapes.Add(listPostLinks.ToArray, Codes.Guardrail.Code)
		corridorShapes.Add(listBlockLinks.ToArray, Codes.Guardrail.Code)

	End Sub
	''' <summary>
	''' Traces a closed six-point outline starting at (0,0). Example with Timber, defaults and flip
	''' 1: (0,0), (0,2.0833), (0.6667,2.0833), (0.6667,0), (0.6667,-3.8333), (0,-3.8333). The sixth
	''' link returns to the origin.
	''' </summary>
	Public Sub CreatePost(ByRef postPoints() As Point, ByRef corridorPoints As PointCollection, ByRef postLinks As List(Of Link), ByRef corridorLinks As LinkCollection, flip As Double)
		Dim cbeam As Double = 0

		' Each width is written as a whole number over 12. A PostType outside 0 to 3 leaves the
		' width at 0, so the outline collapses to a vertical line.
		If PostType = EnumPostType.Timber Then
			cbeam = 8 / 12
		ElseIf PostType = EnumPostType.SteelW6x85 Then
			cbeam = 8.5 / 12
		ElseIf PostType = EnumPostType.SteelW6x9 Then
			cbeam = 9 / 12
		ElseIf PostType = EnumPostType.SteelC6 Then
			cbeam = 6 / 12
		End If

		' Create Post Points         
		postPoints(0) = corridorPoints.Add(0, 0, Codes.Guardrail.Code)
		postPoints(1) = corridorPoints.Add(postPoints(0).Offset, postPoints(0).Elevation + Height, Codes.Guardrail.Code)
		postPoints(2) = corridorPoints.Add(postPoints(1).Offset + (cbeam * flip), postPoints(1).Elevation, Codes.Guardrail.Code)
		' Point 3 sits back at the origin's elevation, so the far side of the post has a vertex
		' where the near side has the origin.
		postPoints(3) = corridorPoints.Add(postPoints(2).Offset, postPoints(2).Elevation - Height, Codes.Guardrail.Code)
		postPoints(4) = corridorPoints.Add(postPoints(3).Offset, postPoints(3).Elevation - Depth, Codes.Guardrail.Code)
		postPoints(5) = corridorPoints.Add(postPoints(4).Offset - (cbeam * flip), postPoints(4).Elevation, Codes.Guardrail.Code)

		'' Create Post Links
		postLinks.Add(corridorLinks.Add(postPoints(0), postPoints(1), Codes.Guardrail.Code))
		postLinks.Add(corridorLinks.Add(postPoints(1), postPoints(2), Codes.Guardrail.Code))
		postLinks.Add(corridorLinks.Add(postPoints(2), postPoints(3), Codes.Guardrail.Code))
		postLinks.Add(corridorLinks.Add(postPoints(3), postPoints(4), Codes.Guardrail.Code))
		postLinks.Add(corridorLinks.Add(postPoints(4), postPoints(5), Codes.Guardrail.Code))
		postLinks.Add(corridorLinks.Add(postPoints(5), postPoints(0), Codes.Guardrail.Code))
	End Sub

	''' <summary>
	''' Builds a closed four-point rectangle whose top edge starts at a top corner of the post. Its
	''' width is always 8/12, and its height is r3. Face 1 starts at post point 1 and steps by
	''' -flip; Face 0 starts at post point 2 and steps by +flip, so the block always extends away
	''' from the post.
	''' </summary>
	Public Sub CreateOffsetBlock(ByRef blockPoints() As Point, ByRef corridorPoints As PointCollection, postPoints() As Point, ByRef blockLinks As List(Of Link), ByRef corridorLinks As LinkCollection, flip As Double)
		Dim r3 As Double = 0

		' BeamType 0 gives 14/12 and 1 gives 22/12. Any other value leaves r3 at 0, which gives a
		' zero-height block.
		If BeamType = 0 Then
			r3 = 14 / 12
		ElseIf BeamType = 1 Then
			r3 = 22 / 12
		End If
		' The two branches for each Face value are identical, so Side acts here only through flip.
		' Side or Face values outside 0 and 1 match no branch and leave every block point
		' unassigned.
		If Side = 0 And Face = 1 Then
			blockPoints(0) = corridorPoints.Add(postPoints(1).Offset, postPoints(1).Elevation, Codes.Guardrail.Code)
			blockPoints(1) = corridorPoints.Add(blockPoints(0).Offset - ((8 / 12) * flip), blockPoints(0).Elevation, Codes.Guardrail.Code)
			blockPoints(2) = corridorPoints.Add(blockPoints(1).Offset, blockPoints(1).Elevation - r3, Codes.Guardrail.Code)
			blockPoints(3) = corridorPoints.Add(blockPoints(2).Offset + ((8 / 12) * flip), blockPoints(2).Elevation, Codes.Guardrail.Code)
		ElseIf Side = 0 And Face = 0 Then
			blockPoints(0) = corridorPoints.Add(postPoints(2).Offset, postPoints(2).Elevation, Codes.Guardrail.Code)
			blockPoints(1) = corridorPoints.Add(blockPoints(0).Offset + ((8 / 12) * flip), blockPoints(0).Elevation, Codes.Guardrail.Code)
			blockPoints(2) = corridorPoints.Add(blockPoints(1).Offset, blockPoints(1).Elevation - r3, Codes.Guardrail.Code)
			blockPoints(3) = corridorPoints.Add(blockPoints(2).Offset - ((8 / 12) * flip), blockPoints(2).Elevation, Codes.Guardrail.Code)
		ElseIf Side = 1 And Face = 0 Then
			blockPoints(0) = corridorPoints.Add(postPoints(2).Offset, postPoints(2).Elevation, Codes.Guardrail.Code)
			blockPoints(1) = corridorPoints.Add(blockPoints(0).Offset + ((8 / 12) * flip), blockPoints(0).Elevation, Codes.Guardrail.Code)
			blockPoints(2) = corridorPoints.Add(blockPoints(1).Offset, blockPoints(1).Elevation - r3, Codes.Guardrail.Code)
			blockPoints(3) = corridorPoints.Add(blockPoints(2).Offset - ((8 / 12) * flip), blockPoints(2).Elevation, Codes.Guardrail.Code)
		ElseIf Side = 1 And Face = 1 Then
			blockPoints(0) = corridorPoints.Add(postPoints(1).Offset, postPoints(1).Elevation, Codes.Guardrail.Code)
			blockPoints(1) = corridorPoints.Add(blockPoints(0).Offset - ((8 / 12) * flip), blockPoints(0).Elevation, Codes.Guardrail.Code)
			blockPoints(2) = corridorPoints.Add(blockPoints(1).Offset, blockPoints(1).Elevation - r3, Codes.Guardrail.Code)
			blockPoints(3) = corridorPoints.Add(blockPoints(2).Offset + ((8 / 12) * flip), blockPoints(2).Elevation, Codes.Guardrail.Code)
		End If
		'Create blocklinks
		blockLinks.Add(corridorLinks.Add(blockPoints(0), blockPoints(1), Codes.Guardrail.Code))
		blockLinks.Add(corridorLinks.Add(blockPoints(1), blockPoints(2), Codes.Guardrail.Code))
		blockLinks.Add(corridorLinks.Add(blockPoints(2), blockPoints(3), Codes.Guardrail.Code))
		blockLinks.Add(corridorLinks.Add(blockPoints(3), blockPoints(0), Codes.Guardrail.Code))
	End Sub

	''' <summary>
	''' Hangs an open zigzag polyline from the block's far top corner (block point 1). It is 6
	''' points and 5 links for BeamType 0, otherwise 9 points and 8 links.
	''' </summary>
	Public Sub CreateBeam(ByRef beamPoints() As Point, ByRef corridorPoints As PointCollection, blockPoints() As Point, ByRef beamLinks As List(Of Link), ByRef corridorLinks As LinkCollection, flip As Double)
		Dim r As Double = 1

		' r ends up equal to the block's outward step sign in all four Side and Face combinations,
		' so each bulge of the zigzag points away from the post.
		If (Side = 0 And Face = 1) Or (Side = 1 And Face = 0) Then
			r = -1
		Else

		End If
		If BeamType = 0 Then
			' Starts 6.125/12 above the block's mid-height, and the drops that follow total
			' 12.25/12, so this profile is centred on the block. Example: block top 2.0833 and r3
			' 14/12 give a mid-height of 1.5, a start at 2.0104 and an end at 0.9896.
			beamPoints(0) = corridorPoints.Add(blockPoints(1).Offset, blockPoints(1).Elevation - ((blockPoints(1).Elevation - blockPoints(2).Elevation) / 2 - 6.125 / 12), Codes.Guardrail.Code)
			' This is the only point coded with both the guardrail code and the feature-line code,
			' joined by FormatCodes with a comma separator.
			beamPoints(1) = corridorPoints.Add(beamPoints(0).Offset + ((13 / 4) / 12) * r, beamPoints(0).Elevation - (2.3125 / 12), FDOTSAUtilities.FormatCodes(Codes.Guardrail.Code & "," & Codes.GuardRail_FeatureLine.Code, ","))
			beamPoints(2) = corridorPoints.Add(beamPoints(1).Offset - ((13 / 4) / 12) * r, beamPoints(1).Elevation - (13 / 4 / 12), Codes.Guardrail.Code)
			beamPoints(3) = corridorPoints.Add(beamPoints(2).Offset, beamPoints(2).Elevation - (9 / 8 / 12), Codes.Guardrail.Code) ' thickness of beam 
			beamPoints(4) = corridorPoints.Add(beamPoints(3).Offset + ((13 / 4) / 12) * r, beamPoints(3).Elevation - (13 / 4 / 12), Codes.Guardrail.Code)
			beamPoints(5) = corridorPoints.Add(beamPoints(4).Offset - ((13 / 4) / 12) * r, beamPoints(4).Elevation - (2.3125 / 12), Codes.Guardrail.Code)

			' Beam Links
			beamLinks.Add(corridorLinks.Add(beamPoints(0), beamPoints(1), Codes.Guardrail.Code))
			beamLinks.Add(corridorLinks.Add(beamPoints(1), beamPoints(2), Codes.Guardrail.Code))
			beamLinks.Add(corridorLinks.Add(beamPoints(2), beamPoints(3), Codes.Guardrail.Code))
			beamLinks.Add(corridorLinks.Add(beamPoints(3), beamPoints(4), Codes.Guardrail.Code))
			beamLinks.Add(corridorLinks.Add(beamPoints(4), beamPoints(5), Codes.Guardrail.Code))
		Else
			' The array grows from 6 to 9 elements. Because the parameter is ByRef, the caller's
			' beam variable receives the enlarged array. This branch also runs for BeamType values
			' other than 1, for which the block has zero height.
			Array.Resize(beamPoints, beamPoints.Length + 3)
			' Starts 10.125/12 above the block's mid-height. The eight drops that follow total
			' 20/12.
			beamPoints(0) = corridorPoints.Add(blockPoints(1).Offset, blockPoints(1).Elevation - ((blockPoints(1).Elevation - blockPoints(2).Elevation) / 2 - 10.125 / 12), Codes.Guardrail.Code)
			beamPoints(1) = corridorPoints.Add(beamPoints(0).Offset + ((13 / 4) / 12) * r, beamPoints(0).Elevation - (2.375 / 12), FDOTSAUtilities.FormatCodes(Codes.Guardrail.Code & "," & Codes.GuardRail_FeatureLine.Code, ","))
			beamPoints(2) = corridorPoints.Add(beamPoints(1).Offset - ((13 / 4) / 12) * r, beamPoints(1).Elevation - (13 / 4 / 12), Codes.Guardrail.Code)
			beamPoints(3) = corridorPoints.Add(beamPoints(2).Offset, beamPoints(2).Elevation - (9 / 8 / 12), Codes.Guardrail.Code) ' thickness of beam 
			beamPoints(4) = corridorPoints.Add(beamPoints(3).Offset + ((13 / 4) / 12) * r, beamPoints(3).Elevation - (13 / 4 / 12), Codes.Guardrail.Code)
			' This middle fold repeats the 13/4/12 step instead of the 2.375/12 end step, which
			' gives the longer profile a second outward bulge.
			beamPoints(5) = corridorPoints.Add(beamPoints(4).Offset - ((13 / 4) / 12) * r, beamPoints(4).Elevation - (13 / 4 / 12), Codes.Guardrail.Code)
			beamPoints(6) = corridorPoints.Add(beamPoints(5).Offset, beamPoints(5).Elevation - (9 / 8 / 12), Codes.Guardrail.Code)
			beamPoints(7) = corridorPoints.Add(beamPoints(6).Offset + ((13 / 4) / 12) * r, beamPoints(6).Elevation - (13 / 4 / 12), Codes.Guardrail.Code)
			beamPoints(8) = corridorPoints.Add(beamPoints(7).Offset - ((13 / 4) / 12) * r, beamPoints(7).Elevation - (2.375 / 12), Codes.Guardrail.Code)

			' Beam Links
			beamLinks.Add(corridorLinks.Add(beamPoints(0), beamPoints(1), Codes.Guardrail.Code))
			beamLinks.Add(corridorLinks.Add(beamPoints(1), beamPoints(2), Codes.Guardrail.Code))
			beamLinks.Add(corridorLinks.Add(beamPoints(2), beamPoints(3), Codes.Guardrail.Code))
			beamLinks.Add(corridorLinks.Add(beamPoints(3), beamPoints(4), Codes.Guardrail.Code))
			beamLinks.Add(corridorLinks.Add(beamPoints(4), beamPoints(5), Codes.Guardrail.Code))
			beamLinks.Add(corridorLinks.Add(beamPoints(5), beamPoints(6), Codes.Guardrail.Code))
			beamLinks.Add(corridorLinks.Add(beamPoints(6), beamPoints(7), Codes.Guardrail.Code))
			beamLinks.Add(corridorLinks.Add(beamPoints(7), beamPoints(8), Codes.Guardrail.Code))
		End If

	End Sub

End Class
