' Holds the settings for placing blocks along a curve and works out the actual points that
' placement runs between. GetActualStartingAndEndingPoints checks that each requested point lies
' on CurveEntity and falls back to the selected curve's own endpoint when it does not. It then
' pulls the point inward by its buffer distance along the curve. The shift follows the sign in
' _direction. GetDirectionToMoveAlongSelectedObject computes such a sign from the order of
' StartPoint and EndPoint along the curve. CurveEntity must be set before either method is called.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Class Draw

    ''' <summary>
    ''' Plus means moving toward increasing distance along the curve and minus toward decreasing; it
    ''' starts as plus.
    ''' </summary>
    Dim _direction As String = "+"

    Public Sub New
    End Sub

    Public Sub New(offset As Double)
    End Sub

#Region "Properties for placing blocks"
    Public Property CurveEntity As Curve
    Public Property ActualStartingPoint As Point3d
    Public Property ActualEndingPoint As Point3d
    Public Property StartPoint As Point3d
    Public Property EndPoint As Point3d
    Public Property SelectedCurveStartingPoint As Point3d
    Public Property SelectedCurveEndingPoint As Point3d
    Public Property StartingPointBufferDistance As Double
    Public Property EndingPointBufferDistance As Double
    Public Property SpacingType As String
    Public Property SpacingAmount As Double
    Public Property AngleOrientation As String
    Public Property Angle As Double
    Public Property Offset As Double
#End Region

#Region "Get actual starting and ending points"
    ''' <summary>
    ''' Writes the auto-property backing fields _actualStartingPoint and _actualEndingPoint, so
    ''' results are read from ActualStartingPoint and ActualEndingPoint. Does nothing when
    ''' CurveEntity is Nothing, and the transaction is committed even when an error is rethrown.
    ''' </summary>
    Public Sub GetActualStartingAndEndingPoints()
        Dim db As Database = Core.Application.DocumentManager.MdiActiveDocument.Database
        Using transx As Transaction = db.TransactionManager.StartTransaction
            Try
                If CurveEntity IsNot Nothing Then
                    ' A point off the curve makes GetDistAtPoint throw, which the helper turns
                    ' into -1, so a requested point is used as given only when it lies on the
                    ' curve.
                    If DistAtPointOrNegative(StartPoint) >= 0 Then
                        _actualStartingPoint = StartPoint
                    Else
                        _actualStartingPoint = SelectedCurveStartingPoint
                    End If

                    ' Example with direction plus: a start at distance 10 with buffer 2 moves to
                    ' distance 12; with minus it moves to 8.
                    If StartingPointBufferDistance > 0 Then
                        If SpacingType = "Increment" Or SpacingType = "Max Spacing" Or SpacingType = "Once" Then
                            Dim startingDistance As Double = CurveEntity.GetDistAtPoint(_actualStartingPoint)
                            If _direction = "-" Then
                                startingDistance = startingDistance - StartingPointBufferDistance
                            Else
                                startingDistance = startingDistance + StartingPointBufferDistance
                            End If
                            _actualStartingPoint = CurveEntity.GetPointAtDist(startingDistance)
                        End If
                    End If

                    If (DistAtPointOrNegative(EndPoint)) >= 0 Then
                        _actualEndingPoint = EndPoint
                    Else
                        _actualEndingPoint = SelectedCurveEndingPoint
                    End If

                    ' Unlike the start buffer, this one skips the Once spacing type. Example with
                    ' direction plus: an end at distance 50 with buffer 2 moves back to 48; with
                    ' minus it moves to 52.
                    If EndingPointBufferDistance > 0 Then
                        If SpacingType = "Increment" Or SpacingType = "Max Spacing" Then
                            Dim endingDistance As Double = CurveEntity.GetDistAtPoint(_actualEndingPoint)
                            If _direction = "-" Then
                                endingDistance = endingDistance + EndingPointBufferDistance
                            Else
                                endingDistance = endingDistance - EndingPointBufferDistance
                            End If
                            _actualEndingPoint = CurveEntity.GetPointAtDist(endingDistance)
                        End If
                    End If
                End If
            Catch ex As Exception
                Throw New Exception("Cannot find actual starting and ending points. " &
                                    "Error Message: " + ex.Message)
            Finally
                transx.Commit()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Returns -1 as a sentinel because real distances along a curve are never negative. Only
    ''' AutoCAD runtime exceptions are caught; any other error propagates.
    ''' </summary>
    Private Function DistAtPointOrNegative(pt As Point3d) As Double
        Try
            Return CurveEntity.GetDistAtPoint(pt)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Return -1
        End Try
    End Function
#End Region
#Region "Methods for getting direction"

    'Current version of getting direction
    Private Function GetDirectionToMoveAlongSelectedObject() As String
        ' Returns minus when StartPoint lies farther along the curve than EndPoint, for example
        ' start 30 and end 10; equal distances give plus. Both points must lie on CurveEntity, or
        ' GetDistAtPoint throws.
        Dim startDistance As Double = 0.0
        Dim endDistance As Double = 0.0
        Dim direction As String = "+"

        startDistance = CurveEntity.GetDistAtPoint(StartPoint)
        endDistance = CurveEntity.GetDistAtPoint(EndPoint)

        If startDistance > endDistance Then
            direction = "-"
        End If

        Return direction
    End Function
#End Region
End Class
