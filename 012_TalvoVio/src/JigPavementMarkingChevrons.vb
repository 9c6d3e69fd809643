Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.GraphicsInterface


''' <summary>
''' The Jig class
''' </summary>

Public Class JigPavementMarkingChevrons
    Inherits DrawJig
    ' Create an empty Point3dCollection to contain our
    ' completed (so far) vertices

    Private mAllVertexes As New Point3dCollection
    ' Create a point to hold our current working vertex
    Private mLastVertex As New Point3d(0, 0, 0)
    ''' <summary>
    ''' This field backs LastVertex and is separate from mLastVertex. The jig itself reads and
    ''' writes only mLastVertex.
    ''' </summary>
    Dim m_lastvertex As Point3d
    Public Property LastVertex As Point3d
        Get
            Return m_lastvertex
        End Get
        Set(value As Point3d)
            m_lastvertex = value
        End Set
    End Property

    ''' <summary>
    ''' The UCS is read on every access, so the preview and the final polyline follow UCS
    ''' changes made during the jig.
    ''' </summary>
    Public ReadOnly Property ActiveUCS() As Matrix3d
        Get
            ' Get the active UCS
            Return Active.Editor.CurrentUserCoordinateSystem
        End Get
    End Property
    ''' <summary>
    ''' Vertices are stored in UCS coordinates, and pushing the UCS matrix draws them in world
    ''' space. The working vertex is always added, so the preview is never empty.
    ''' </summary>
    Protected Overrides Function WorldDraw(ByVal drw As WorldDraw) As Boolean
        Dim geo As WorldGeometry = drw.Geometry
        If geo IsNot Nothing Then
            ' Our WorldDraw() command is based on a similar one to
            ' Polyline.WorldDraw() - we need to factor in the
            ' active UCS
            geo.PushModelTransform(Me.ActiveUCS)

            ' Draw the polyline that goes through
            ' all our completed vertices

            ' Create a collection to temporarily
            ' pass vertices to the Polyline() command
            Dim tmpVertexes As New Point3dCollection()
            For Each v As Point3d In mAllVertexes
                ' Add our completed vertices
                tmpVertexes.Add(v)
            Next

            ' Add our current working vertex
            tmpVertexes.Add(mLastVertex)

            ' Make sure we have at least one vertex
            ' before we draw the polyline

            If tmpVertexes.Count > 0 Then
                ' Draw the polyline between the vertexes
                ' including our current working one
                geo.Polyline(tmpVertexes, Vector3d.ZAxis, IntPtr.Zero)
            End If

            ' Restore the previous transform
            geo.PopModelTransform()
        End If

        Return True
    End Function


    Protected Overrides Function Sampler(ByVal prompts As JigPrompts) _
       As SamplerStatus
        ' Prompt the user for the location of the next vertex
        Dim jpo As New JigPromptPointOptions( _
           System.Environment.NewLine & _
           "Specify next point or enter to finish")

        jpo.UseBasePoint = False
        ' NullResponseAccepted lets Enter end input without being treated as an error.
        jpo.UserInputControls = _
         UserInputControls.Accept3dCoordinates Or _
         UserInputControls.NullResponseAccepted Or _
         UserInputControls.AcceptMouseUpAsPoint Or _
         UserInputControls.GovernedByUCSDetect Or _
         UserInputControls.GovernedByOrthoMode
        Dim res As PromptPointResult = prompts.AcquirePoint(jpo)

        ' Check whether the user has actually provided a new
        ' vertex - if not, it's time for us to stop

        If res.Status = PromptStatus.Cancel Or _
           res.Status = PromptStatus.Error Then
            ' Only Cancel and Error stop sampling. Any other status is taken as a new working
            ' vertex.
            Return SamplerStatus.Cancel
        End If

        ' Get our new working vertex

        Dim pt As Point3d = res.Value
        ' Points arrive in world coordinates. Storing them in UCS coordinates keeps WorldDraw
        ' and the final TransformBy consistent.
        Dim temp As Point3d = pt.TransformBy(Me.ActiveUCS.Inverse())
        ' And capture it in the form of our temporary variable
        mLastVertex = temp
        ' Tell the caller that our sampler worked !
        Return SamplerStatus.OK
    End Function

    Public Shared Sub Jig()
        ' Run a jig to collect the vertexes of a polyline.
        ' The jig follows changes of the UCS.

        Try
            Dim ed As Editor = Active.Editor

            Dim jigger As New JigPavementMarkingChevrons

            Dim res As PromptResult
            Do
                res = ed.Drag(jigger)

                ' Capture the current vertex if the status is OK
                ' before checking for our termination conditions

                If res.Status = PromptStatus.OK Then
                    ' Only an OK drag result keeps the working vertex. Enter or Esc ends the
                    ' loop, and the vertices gathered so far are still drawn if there are two or more.
                    jigger.mAllVertexes.Add(jigger.mLastVertex)
                Else
                    ' Exit the loop in any other case - we're done
                    Exit Do
                End If
            Loop

            If jigger.mAllVertexes.Count < 2 Then Exit Sub

            ' Start a transaction
            ' Open the current space BlockTableRecord

            Using myT As Transaction = Active.Database.TransactionManager.StartTransaction()
                ' Unlike DrawShape, the polyline is added to the current space, which may be
                ' paper space.
                Dim jigBTR As BlockTableRecord = _
                   TryCast(myT.GetObject( _
                      Active.Database.CurrentSpaceId, _
                      OpenMode.ForWrite), BlockTableRecord)

                ' Create the Polyline object
                Dim jigP As New Autodesk.AutoCAD.DatabaseServices.Polyline()
                ' Set database defaults
                jigP.SetDatabaseDefaults()
                ' Loop through and add the vertexes
                Dim lastP As Integer = jigger.mAllVertexes.Count - 1
                Dim j As Integer
                For j = 0 To lastP
                    ' Polylines must be within the XY
                    ' Plane - so the Z value is dropped
                    Dim v As New Point2d( _
                       jigger.mAllVertexes.Item(j).X, _
                       jigger.mAllVertexes.Item(j).Y)
                    ' The vertices are still UCS X and Y here; TransformBy maps the whole
                    ' polyline back to world space. A bulge of 0 gives straight segments, and
                    ' the drawing's PLINEWID is used for both widths.
                    jigP.AddVertexAt(j, v, 0, _
                           Active.Database.Plinewid, _
                           Active.Database.Plinewid)
                Next
                ' Transform the polyline to the current UCS
                jigP.TransformBy(jigger.ActiveUCS)

                ' Append it to the BTR and the transaction

                jigBTR.AppendEntity(jigP)
                myT.AddNewlyCreatedDBObject(jigP, True)

                ' Save the new objects to the database
                myT.Commit()
            End Using
        Catch ex As System.Exception
            ' Only the stack trace is reported, and the exception is not rethrown.
            Active.InfoMessage("Exception - Jig: " & ex.StackTrace)
        End Try
    End Sub
End Class
