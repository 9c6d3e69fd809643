Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' Shared cache of the drawing's annotation scales. The indices returned by AddAnnotationScale
''' refer to positions in this list.
''' </summary>
Public Class Scales

    'The collection of annotation scales
    Private Shared ScaleCollection As List(Of Scale)

#Region "Properites"

    Public Shared ReadOnly Property Collection() As List(Of Scale)
        Get
            Return ScaleCollection
        End Get
    End Property

#End Region

    Sub New()

    End Sub

    Public Shared Sub GetAnnotationScales()
        'Assign current database and editor...
        Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Autodesk.AutoCAD.DatabaseServices.Database = doc.Database
        Try
            'Construct a new list of scales...
            ScaleCollection = New List(Of Scale)
            'Get the object contect manager...
            Dim ocm As ObjectContextManager = db.ObjectContextManager
            If ocm Is Nothing Then
                Exit Sub
            End If
            'Get the object context collection for annotation scales...
            Dim occ As ObjectContextCollection = ocm.GetContextCollection("ACDB_ANNOTATIONSCALES")
            If occ Is Nothing Then
                Exit Sub
            End If
            Dim context As ObjectContext
            For Each context In occ
                Dim annoScale As New AnnotationScale
                annoScale = TryCast(context, AnnotationScale)
                ' Contexts that are not AnnotationScale are skipped.
                If Not annoScale Is Nothing Then
                    ScaleCollection.Add(New Scale(annoScale.Name, annoScale.Scale))
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Adds an annotation scale and if the scale already exists returns
    ''' the index that the scale is located in the scale collection.
    ''' </summary>
    ''' <param name="name">The name of the annotation scale.</param>
    ''' <param name="paperunits">The number representing paper units.</param>
    ''' <param name="drawingunits">The number representing drawing units.</param>
    ''' <returns>Returns the index that the scale is located in the Scales collection.</returns>
    Public Shared Function AddAnnotationScale(ByVal name As String,
                                              ByVal paperunits As Double,
                                              ByVal drawingunits As Double) As Integer

        'Assign current database and editor...
        Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Autodesk.AutoCAD.DatabaseServices.Database = doc.Database
        Try
            ' The cache may not have been loaded yet. It is then filled from the drawing so that
            ' lookups by name see the scales already defined there.
            If ScaleCollection Is Nothing Then
                GetAnnotationScales()
            End If

            'Get the object contect manager...
            Dim ocm As ObjectContextManager = db.ObjectContextManager
            If ocm Is Nothing Then
                ' Returns 0 when the drawing has no annotation-scale collection.
                Return 0
            End If
            'Get the object context collection for annotation scales...
            Dim occ As ObjectContextCollection = ocm.GetContextCollection("ACDB_ANNOTATIONSCALES")
            If occ Is Nothing Then
                Return 0
            End If

            Dim annoScale As New AnnotationScale
            annoScale.Name = name
            annoScale.PaperUnits = paperunits
            annoScale.DrawingUnits = drawingunits
            ' The check is by name only, so an existing scale with the same name but a different
            ' ratio is left unchanged.
            If occ.HasContext(annoScale.Name) = False Then
                ' The document must be locked before its database is written.
                Using lock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = doc.LockDocument()
                    Using trans As Transaction = db.TransactionManager.StartTransaction()
                        If doc.IsReadOnly Then
                            doc.UpgradeDocOpen()
                        End If
                        occ.AddContext(annoScale)
                        trans.Commit()
                    End Using
                End Using

                ' Scale is PaperUnits divided by DrawingUnits. For example, 1 paper unit to 40
                ' drawing units gives 0.025.
                Dim scaleEntry As New Scale(annoScale.Name, annoScale.Scale)
                ScaleCollection.Add(scaleEntry)
                Return (ScaleCollection.IndexOf(scaleEntry))
            Else 'The scale already exists...
                Dim scaleEntry As New Scale(annoScale.Name, annoScale.Scale)
                ' The cache is matched by name. If the name is not cached, the entry is added with
                ' the ratio from the arguments, not the ratio stored in the drawing.
                Dim existingIndex As Integer = ScaleCollection.FindIndex(Function(entry) entry.ScaleName = scaleEntry.ScaleName)
                If existingIndex >= 0 Then
                    Return existingIndex
                Else
                    ScaleCollection.Add(scaleEntry)
                    Return (ScaleCollection.IndexOf(scaleEntry))
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Shared Function GetActiveAnnotationScale() As String
        Try
            ' CANNOSCALE holds the name of the current annotation scale.
            Dim scaleName As String = Application.GetSystemVariable("CANNOSCALE")
            Return scaleName
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Gets the Scale Object by searching it by name.
    ''' </summary>
    ''' <param name="name">The scale name.</param>
    ''' <returns>Returns the Scale object.</returns>
    Public Shared Function GetAnnotationScaleByName(ByVal name As String) As Scale
        ' The drawing is read again only when the cache is empty. A populated cache is searched as
        ' it stands, and Nothing is returned when no name matches.
        If Scales.ScaleCollection Is Nothing OrElse Scales.ScaleCollection.Count = 0 Then
            GetAnnotationScales()
        End If
        For Each scaleItem In Scales.ScaleCollection
            If scaleItem.ScaleName = name Then
                Return scaleItem
            End If
        Next
        Return Nothing
    End Function

End Class
