' Converts AutoCAD curves into flat polylines. CurveToPolyline turns one curve into a two-vertex
' lightweight polyline and takes the bulge from BulgeFromCurve, so an arc stays an arc and any
' other curve becomes a straight chord. CreatePolylineFromPolyline3d copies the plan position of
' each vertex of a 3D polyline into a new open 2D polyline at elevation zero. Neither result is
' added to the drawing.
Imports Autodesk.Civil
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices.Core

Public Class Pline

    Public Shared Function CurveToPolyline(baseCurve As Curve) As Polyline

        Dim returnPline As New Polyline
        ' A default Plane is the XY plane through the origin, so Convert2d keeps each point's X
        ' and Y and drops Z.
        Dim curvePlane As New Autodesk.AutoCAD.Geometry.Plane

        Using transaction As Transaction = _
            Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction

            ' Any failure is rethrown as a plain System.Exception with a common message prefix.
            ' The Finally block commits the transaction whether or not a failure occurs.
            Try
                returnPline.AddVertexAt(returnPline.NumberOfVertices, _
                                        baseCurve.StartPoint.Convert2d(curvePlane), _
                                        BulgeFromCurve(baseCurve, False), 0.0, 0.0)
                returnPline.AddVertexAt(returnPline.NumberOfVertices, _
                                        baseCurve.EndPoint.Convert2d(curvePlane), _
                                        0, 0.0, 0.0)
            Catch ex As CivilException
                Throw New System.Exception("Unable to convert object to polyline: " & _
                                         ex.Message)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                Throw New System.Exception("Unable to convert object to polyline: " & _
                                         ex.Message)
            Catch ex As System.Exception
                Throw New System.Exception("Unable to convert object to polyline: " & _
                                         ex.Message)
            Finally
                transaction.Commit()
            End Try
        End Using

        Return returnPline

    End Function
    ''' <summary>
    ''' http://knowledge.autodesk.com/search-result/caas/sfdcarticles/sfdcarticles/How-to-create-a-polyline-from-a-selected-polyline-3D.html
    ''' </summary>
    Public Shared Function CreatePolylineFromPolyline3d(poly3d As Polyline3d) As Polyline2d

        Dim pline2d As Polyline2d = Nothing
        Dim ptCollection As New Point3dCollection

        Using tr As Transaction = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction

            If poly3d.ObjectId.IsNull Then
                ' A polyline that is not in a database has no vertex ids to open, so its
                ' vertices are read at the whole-number parameters.
                Dim lastParam As Integer = CInt(Math.Round(poly3d.EndParam))
                ' On a closed polyline the end parameter comes back to the start vertex, so that
                ' parameter is skipped. Four vertices give parameters 0 to 3 whether the polyline
                ' is open (EndParam 3) or closed (EndParam 4).
                If poly3d.Closed Then lastParam -= 1
                For param As Integer = CInt(Math.Round(poly3d.StartParam)) To lastParam
                    Dim pt As Point3d = poly3d.GetPointAtParameter(param)
                    ptCollection.Add(New Point3d(pt.X, pt.Y, 0))
                Next
            Else
                For Each vertexId As ObjectId In poly3d
                    Dim vertex As PolylineVertex3d = tr.GetObject(vertexId, OpenMode.ForRead)
                    ptCollection.Add(New Point3d(vertex.Position.X, vertex.Position.Y, 0))
                Next
            End If

            pline2d = New Polyline2d(Poly2dType.SimplePoly, ptCollection, 0.0, False, 0.0, 0.0, Nothing)

            tr.Commit()

        End Using

        Return pline2d

    End Function
    ''' <summary>
    ''' Bulge is the tangent of a quarter of the arc's included angle. When the start angle exceeds
    ''' the end angle, the arc crosses angle zero, so 2π is taken off the start. An arc from 350° to
    ''' 10° becomes -10° to 10°, a 20° sweep with a bulge of tan 5°, about 0.087. A curve that is
    ''' not an arc gets 0.
    ''' </summary>
    Private Shared Function BulgeFromCurve(baseCurve As Curve, clockwise As Boolean) As Double

        Dim rtnBulge As Double = 0.0
        Dim baseArc As Arc = TryCast(baseCurve, Arc)

        If Not baseArc Is Nothing Then
            Dim startAngle As Double = 0.0
            If baseArc.StartAngle > baseArc.EndAngle Then
                startAngle = baseArc.StartAngle - (2 * Math.PI)
            Else
                startAngle = baseArc.StartAngle
            End If
            rtnBulge = Math.Tan((baseArc.EndAngle - startAngle) / 4.0)
            If clockwise Then
                rtnBulge = -rtnBulge
            End If
        End If

        Return rtnBulge

    End Function
End Class
