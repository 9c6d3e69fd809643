' Models the paved section across an alignment at one station: its two edge-of-pavement points,
' their offsets and surface elevations, the overall width and cross slope, the side of the
' alignment it lies on, and the lanes between the edges. The main constructor does all the
' measuring. It runs Initialize to create the empty collections, projects each edge onto the
' alignment and samples the surface there through Utilities. It then filters the supplied lane
' points and builds Lane objects from them. PavementStructures is a typed list of these objects.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices

Namespace Classes
    Public Class PavementStructures
        Inherits CollectionBase

        Default Public Property Item(ByVal index As Integer) As PavementStructure
            Get
                Return CType(List.Item(index), PavementStructure)
            End Get
            Set(ByVal value As PavementStructure)
                List.Item(index) = value
            End Set
        End Property

        Public Function Add(ByVal value As PavementStructure) As Integer
            Return (List.Add(value))
        End Function

        Public Sub Remove(ByVal value As PavementStructure)
            List.Remove(value)
        End Sub

        Public Sub Insert(ByVal index As Integer, ByVal value As PavementStructure)
            List.Insert(index, value)
        End Sub

        Public Function Contains(ByVal value As PavementStructure) As Boolean
            Return (List.Contains(value))
        End Function

        Public Function IndexOf(ByVal value As PavementStructure) As Integer
            Return (List.IndexOf(value))
        End Function

    End Class
    Public Class PavementStructure
        Private _ps_alignment As Autodesk.Civil.DatabaseServices.Alignment
        Private _ps_surface As Autodesk.Civil.DatabaseServices.Surface
        Private _ps_station As Double
        Private _ps_leftEdgeOfPavement As Point3d
        Private _ps_leftEdgeOfPavementOffset As Double
        Private _ps_rightEdgeOfPavement As Point3d
        Private _ps_rightEdgeOfPavementOffset As Double
        Private _ps_lanePointCollection As Point3dCollection
        Private _ps_laneCollection As List(Of Lane)
        Private _ps_leftElevation As Double
        Private _ps_rightElevation As Double
        Private _ps_length As Double
        Private _ps_slope As Double
        Private _ps_side As String

        ''' <summary>
        ''' The alignment that hosts the pavement structure.
        ''' </summary>
        ''' <returns>Alignment</returns>
        Public Property PS_Alignment As Autodesk.Civil.DatabaseServices.Alignment
            Get
                Return _ps_alignment
            End Get
            Set(value As Autodesk.Civil.DatabaseServices.Alignment)
                _ps_alignment = value
            End Set
        End Property
        ''' <summary>
        ''' The surface that represents the ELS for the pavement structure.
        ''' </summary>
        ''' <returns>Surface</returns>
        Public Property PS_Surface As Autodesk.Civil.DatabaseServices.Surface
            Get
                Return _ps_surface
            End Get
            Set(value As Autodesk.Civil.DatabaseServices.Surface)
                _ps_surface = value
            End Set
        End Property
        ''' <summary>
        ''' Station along the alignment for an intersecting cross section meeting the pavement structure.
        ''' </summary>
        ''' <returns>Double</returns>
        Public Property PS_Station As Double
            Get
                Return _ps_station
            End Get
            Set(value As Double)
                _ps_station = value
            End Set
        End Property

        Public Property LeftEdgeOfPavement As Point3d
            Get
                Return _ps_leftEdgeOfPavement
            End Get
            Set(value As Point3d)
                _ps_leftEdgeOfPavement = value
            End Set
        End Property

        Public Property LeftEdgeOfPavementOffset As Double
            Get
                Return _ps_leftEdgeOfPavementOffset
            End Get
            Set(value As Double)
                _ps_leftEdgeOfPavementOffset = value
            End Set
        End Property

        Public Property RightEdgeOfPavement As Point3d
            Get
                Return _ps_rightEdgeOfPavement
            End Get
            Set(value As Point3d)
                _ps_rightEdgeOfPavement = value
            End Set
        End Property

        Public Property RightEdgeOfPavementOffset As Double
            Get
                Return _ps_rightEdgeOfPavementOffset
            End Get
            Set(value As Double)
                _ps_rightEdgeOfPavementOffset = value
            End Set
        End Property

        Public Property LanePointCollection As Point3dCollection
            Get
                Return _ps_lanePointCollection
            End Get
            Set(value As Point3dCollection)
                _ps_lanePointCollection = value
            End Set
        End Property

        Public ReadOnly Property LeftElevation As Double
            Get
                Return _ps_leftElevation
            End Get
        End Property

        Public ReadOnly Property RightElevation As Double
            Get
                Return _ps_rightElevation
            End Get
        End Property

        ''' <summary>
        ''' Builds the lanes on first read if lane points exist but no lanes have been made yet.
        ''' Once any lane exists, it returns the list as it is; this matters because AddLanes only
        ''' appends and would add the same lanes a second time.
        ''' </summary>
        Public ReadOnly Property LaneCollection As List(Of Lane)
            Get
                If _ps_lanePointCollection.Count > 0 And _ps_laneCollection.Count = 0 Then
                    AddLanes()
                End If
                Return _ps_laneCollection
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return _ps_length
            End Get
        End Property

        Public ReadOnly Property Slope As Double
            Get
                Return _ps_slope
            End Get
        End Property

        Public ReadOnly Property Side As String
            Get
                Return _ps_side
            End Get
        End Property

        ''' <summary>
        ''' Initialize has to run first, because AddLanePoints and AddLanes write into the
        ''' collections it creates.
        ''' </summary>
        Public Sub New(ByVal align As Autodesk.Civil.DatabaseServices.Alignment, ByVal surf As Autodesk.Civil.DatabaseServices.Surface, ByVal currentStation As Double, ByVal leftEOP As Point3d, ByVal rightEOP As Point3d, ByVal laneList As Point3dCollection)
            Initialize()
            _ps_alignment = align
            _ps_surface = surf
            _ps_station = currentStation
            _ps_leftEdgeOfPavement = leftEOP
            _ps_rightEdgeOfPavement = rightEOP
            Dim eopL As New PointInMem
            Dim eopLOffset As Double = 0.0
            ' StationOffset returns both station and offset through its reference arguments, so
            ' this call replaces _ps_station with the station where the left edge projects onto
            ' the alignment. The right-edge call below overwrites it again, and the slope and lane
            ' tests that follow use that right-edge station.
            _ps_alignment.StationOffset(_ps_leftEdgeOfPavement.X, _ps_leftEdgeOfPavement.Y, 0.0, _ps_station, eopLOffset)
            eopL.Station = _ps_station
            eopL.Offset = eopLOffset
            _ps_leftEdgeOfPavementOffset = eopLOffset
            eopL.Elevation = 0.0
            Utilities.CalcElevationOnSurface(_ps_surface.Id, _ps_alignment.Id, eopL.Station, eopL.Offset, eopL.Elevation)
            _ps_leftElevation = eopL.Elevation
            Dim eopR As New PointInMem
            Dim eopROffset As Double = 0.0
            _ps_alignment.StationOffset(_ps_rightEdgeOfPavement.X, _ps_rightEdgeOfPavement.Y, 0.0, _ps_station, eopROffset)
            eopR.Station = _ps_station
            eopR.Offset = eopROffset
            _ps_rightEdgeOfPavementOffset = eopROffset
            eopR.Elevation = 0.0
            Utilities.CalcElevationOnSurface(_ps_surface.Id, _ps_alignment.Id, eopR.Station, eopR.Offset, eopR.Elevation)
            _ps_rightElevation = eopR.Elevation
            ' Width is measured in plan only, because both edges are dropped to Z = 0 first. Edges
            ' at (0,0,10) and (3,4,12) give a length of 5.
            _ps_length = Math.Abs(New Point3d(_ps_leftEdgeOfPavement.X, _ps_leftEdgeOfPavement.Y, 0.0).DistanceTo(New Point3d(_ps_rightEdgeOfPavement.X, _ps_rightEdgeOfPavement.Y, 0.0)))
            _ps_slope = Utilities.CalcSlope(_ps_surface.Id, _ps_alignment, _ps_station, _ps_leftEdgeOfPavement, _ps_rightEdgeOfPavement)

            ' Side is "Left" when either edge lies at a negative offset and "Right" otherwise.
            ' Offsets of -12 and -0.5 give Left, and 0.5 and 12 give Right. A structure spanning
            ' -6 to 6 is also Left, since one negative offset is enough.
            If _ps_leftEdgeOfPavementOffset < 0.0 Or _ps_rightEdgeOfPavementOffset < 0.0 Then
                _ps_side = "Left"
            Else
                _ps_side = "Right"
            End If

            AddLanePoints(laneList)
        End Sub

        ''' <summary>
        ''' Replaces both collections with empty ones, dropping any lane points and lanes gathered
        ''' so far.
        ''' </summary>
        Public Sub Initialize()
            _ps_lanePointCollection = New Point3dCollection
            _ps_laneCollection = New List(Of Lane)
        End Sub

        ''' <summary>
        ''' Keeps only the points that fall strictly between the two edges at this station, in their
        ''' order in laneList, then builds lanes from them. It throws when the alignment is missing
        ''' or the station is negative.
        ''' </summary>
        Public Sub AddLanePoints(laneList As Point3dCollection)
            If _ps_alignment Is Nothing Then
                Throw New System.Exception("No alignment selected.")
            End If
            If _ps_station < 0.0 Then
                Throw New System.Exception("No station specified.")
            End If

            For Each pt As Point3d In laneList
                If IsPointBetweenEOPs(pt, _ps_station) Then
                    _ps_lanePointCollection.Add(pt)
                End If
            Next
            AddLanes()
        End Sub

        ''' <summary>
        ''' Chains lanes edge to edge. Starting from the left edge, each kept point closes one lane
        ''' and opens the next, and a final lane runs from the last point to the right edge. Two
        ''' lane points give three lanes, and no lane points give no lanes. Points are used in
        ''' stored order without sorting.
        ''' </summary>
        Private Sub AddLanes()
            If _ps_lanePointCollection.Count > 0 Then
                Dim prevPoint As Point3d = _ps_leftEdgeOfPavement
                For Each pt As Point3d In _ps_lanePointCollection
                    Dim laneLine As New Lane(prevPoint, pt)
                    laneLine.Slope = Utilities.CalcSlope(_ps_surface.Id, _ps_alignment, _ps_station, prevPoint, pt)
                    _ps_laneCollection.Add(laneLine)
                    prevPoint = pt
                Next
                Dim laneLine2 As New Lane(prevPoint, _ps_rightEdgeOfPavement)
                laneLine2.Slope = Utilities.CalcSlope(_ps_surface.Id, _ps_alignment, _ps_station, prevPoint, _ps_rightEdgeOfPavement)
                _ps_laneCollection.Add(laneLine2)
            End If
        End Sub

        ''' <summary>
        ''' Projects the point and both edges onto the alignment and compares their offsets, so the
        ''' test needs the left offset to be below the right offset. A point exactly on an edge is
        ''' excluded: with edges at -12 and -0.5, a point at -6 passes and one at -0.5 does not.
        ''' </summary>
        Private Function IsPointBetweenEOPs(currentPoint As Point3d, currentRawStation As Double) As Boolean
            If _ps_alignment Is Nothing Then
                Throw New System.Exception("No alignment selected.")
            End If
            ' Point3d is a structure, so comparing it with Nothing tests for the point (0,0,0),
            ' and an edge at the origin counts as missing.
            If _ps_leftEdgeOfPavement = Nothing Or _ps_rightEdgeOfPavement = Nothing Then
                Throw New System.Exception("Missing edge of pavement.")
            End If
            Dim rtnBool As Boolean
            Dim lanePointOffset = 0.0
            Dim leftEOPOffset = 0.0
            Dim rightEOPOffset = 0.0
            ' currentRawStation is passed by value, so the station these calls write back stays
            ' local and _ps_station is not changed here. The 0.01 is the tolerance argument.
            _ps_alignment.StationOffset(currentPoint.X, currentPoint.Y, 0.01, currentRawStation, lanePointOffset)
            _ps_alignment.StationOffset(_ps_leftEdgeOfPavement.X, _ps_leftEdgeOfPavement.Y, 0.01, currentRawStation, leftEOPOffset)
            _ps_alignment.StationOffset(_ps_rightEdgeOfPavement.X, _ps_rightEdgeOfPavement.Y, 0.01, currentRawStation, rightEOPOffset)
            If lanePointOffset > leftEOPOffset And lanePointOffset < rightEOPOffset Then
                rtnBool = True
            Else
                rtnBool = False
            End If
            Return rtnBool
        End Function

    End Class
End Namespace
