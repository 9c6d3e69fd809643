' Holds one lane across the pavement as a pair of edge points and a cross slope. The slope is not
' computed here; PavementStructure.AddLanes sets it after building each lane from consecutive
' points.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Class Lane
    Private _laneLeftEdgePoint As Point3d
    Private _laneRightEdgePoint As Point3d
    Private _laneLength As Double
    Private _laneSlope As Double

    Public Property LaneLeftEdgePoint As Point3d
        Get
            Return _laneLeftEdgePoint
        End Get
        Set(value As Point3d)
            _laneLeftEdgePoint = value
        End Set
    End Property

    Public Property LaneRightEdgePoint As Point3d
        Get
            Return _laneRightEdgePoint
        End Get
        Set(value As Point3d)
            _laneRightEdgePoint = value
        End Set
    End Property

    ''' <summary>
    ''' Measured in 3D, unlike PavementStructure.Length, so points (0,0,0) and (3,4,12) give 13
    ''' rather than 5.
    ''' </summary>
    Public ReadOnly Property LaneLength As Double
        Get
            Return Math.Abs(_laneLeftEdgePoint.DistanceTo(_laneRightEdgePoint))
        End Get
    End Property

    Public Property Slope As Double
        Get
            Return _laneSlope
        End Get
        Set(value As Double)
            _laneSlope = value
        End Set
    End Property

    Public Sub New(leftPoint As Point3d, rightPoint As Point3d)
        _laneLeftEdgePoint = leftPoint
        _laneRightEdgePoint = rightPoint
    End Sub
End Class
