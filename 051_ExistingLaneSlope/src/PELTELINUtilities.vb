Imports System.Collections.ObjectModel

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports AecBaseMgd = Autodesk.Aec.Base
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Internal
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles
Imports AcColor = Autodesk.AutoCAD.Colors

Public Class PELTELINUtilities
    'Slopes less than this value should be considered vertical.
    Public Const dMakeNonVertical As Double = 0.001
    ''' <summary>
    ''' Used as the outside shoulder in the 5% to 9% bands. Slopes throughout are fractions, so
    ''' -0.02 means -2%.
    ''' </summary>
    Public Const dDefaultSlope As Double = -0.02 '-2%

    ''' <summary>
    ''' Selects from every space of the active drawing. Layer-name filter values are wildcard
    ''' patterns, so characters such as * or # in layerName are treated as wildcards. Returns an
    ''' empty collection when nothing matches or the selection fails.
    ''' </summary>
    Public Shared Function GetEntitiesOnLayer(ByVal layerName As String) As ObjectIdCollection
        Dim ed As Editor = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor
        Dim typedVals(0) As TypedValue
        typedVals(0) = New TypedValue(DxfCode.LayerName, layerName)
        Dim filterList As SelectionFilter = New SelectionFilter(typedVals)
        Dim ePSR As PromptSelectionResult = ed.SelectAll(filterList)
        If ePSR.Status = PromptStatus.OK Then
            Return New ObjectIdCollection(ePSR.Value.GetObjectIds)
        Else
            Return New ObjectIdCollection
        End If
    End Function

    Public Const Both As Integer = 2
    Public Const UserDefined As Integer = 1
    Public Const SEDefined As Integer = 0
    ''' <summary>Get the shoulder super based on a single outside shoulder super value.</summary>
    ''' <param name="dSlope">slope setting used to setup corridor.</param>
    ''' <param name="dOutsideShoulder">shoulder below which is lateral ditch bottom point.</param>
    Public Sub GetShoulderSE(ByVal dSlope As Double, ByVal dMaxRollover As Double, ByVal bDivided As Boolean, _
                             ByRef dInsideShoulder As Double, ByRef dOutsideShoulder As Double, _
                             Optional ByRef errnum As Integer = 0, Optional ByRef errMsg As String = "")
        ' Any lane rate caught by an empty Case below returns these values unchanged.
        dInsideShoulder = -0.06 '6.0% default
        dOutsideShoulder = -0.06 '6.0% default
        If Not bDivided Then '################################################################# ONE-WAY
            'default shoulder settings
            Select Case dSlope
                ' Each Case Is tests only a lower bound, so the upper bound of each band comes
                ' from the cases before it. Reordering the cases changes the results.
                Case Is < -0.1, Is > 0.1 'slopes greater than 10% not allowed.
                    errnum = 0
                    errMsg = "Lane SE cannot be < -10% or > 10%"
                    dInsideShoulder = 0
                    dOutsideShoulder = 0
                Case Is > 0.09 '9% to 10%
                    dInsideShoulder = 0.03 '3.0%  only one shoulder
                    dOutsideShoulder = -0.03 '-3.0%
                Case Is > 0.05 '5% to 9%
                    dInsideShoulder = 0.02 '2.0% only one shoulder
                    dOutsideShoulder = dDefaultSlope '-2.0% 
                Case Is > 0.01 '1% to 5%
                    ' dMaxRollover is subtracted as given, so its sign matters. With dSlope 0.04
                    ' and dMaxRollover 0.07, both shoulders become -0.03.
                    dInsideShoulder = dSlope - dMaxRollover 'reverse to max allowed for shoulder.
                    dOutsideShoulder = dInsideShoulder
                ' This empty case keeps the -6% defaults for lane rates from -6% up to 1%.
                Case Is >= -0.06   ' default
                Case Is < -0.06
                    dInsideShoulder = dSlope
                    dOutsideShoulder = dSlope
                Case Else
                    errnum = &H80040003
                    errMsg = "Unable to process left SE lane rate of " & dSlope.ToString
                    dInsideShoulder = 0
                    dOutsideShoulder = 0
            End Select
        Else '############################################################################### DIVIDED
            'default shoulder settings
            dInsideShoulder = -0.05 '5.0% median
            dOutsideShoulder = -0.05 '-5.0%
            ' Divided roads start from -5% median defaults, and the reversed-shoulder band begins
            ' above 2% rather than 1%.
            Select Case dSlope
                Case Is < -0.1, Is > 0.1 'slopes greater than 10% not allowed.
                    errnum = 0
                    errMsg = "Lane SE cannot be < -10% or > 10%"
                    dInsideShoulder = 0
                    dOutsideShoulder = 0
                Case Is > 0.09 '9% to 10%
                    dInsideShoulder = 0.03 '3.0%
                    dOutsideShoulder = -0.03 '-3.0%
                Case Is > 0.05 '5% to 9%
                    dInsideShoulder = 0.02 '2.0%
                    dOutsideShoulder = dDefaultSlope '-2.0%
                Case Is > 0.02 '2% to 5%
                    ' Math.Abs makes a rollover of 0.07 or -0.07 give the same result. With dSlope
                    ' 0.04, both shoulders become -0.03.
                    dInsideShoulder = dSlope - Math.Abs(dMaxRollover)
                    dOutsideShoulder = dInsideShoulder
                ' This empty case keeps the -5% defaults for lane rates from -5% up to 2%.
                Case Is >= -0.05   'median slope
                Case Is < -0.05
                    dInsideShoulder = dSlope
                    dOutsideShoulder = dSlope
                Case Else
                    errnum = &H80040003
                    errMsg = "Unable to process left SE lane rate of " & dSlope.ToString
                    dInsideShoulder = 0
                    dOutsideShoulder = 0
            End Select
        End If
    End Sub

    ''' <summary>With a lane slope entered, get shoulder slopes to be used in a corridor.</summary>
    ''' <remarks>Invoked when User selects side of crown: Same.</remarks>
    Public Sub GetShoulderSE(ByVal dSlopeLeft As Double, ByVal dSlopeRight As Double, _
                             ByRef dLeftInsShldr As Double, ByRef dLeftOutShldr As Double, _
                             ByRef dRightInsShldr As Double, ByRef dRightOutShldr As Double, _
                             Optional ByRef errnum As Integer = 0, Optional ByRef errMsg As String = "")
        'default shoulder settings
        dLeftInsShldr = -0.06 '6.0%
        dLeftOutShldr = -0.06 '6.0%
        dRightInsShldr = -0.06 '6.0%
        dRightOutShldr = -0.06 '6.0%
        '== Left Shoulder(s) ==============================================================================
        Select Case dSlopeLeft
            Case Is < -0.1, Is > 0.1 'slopes greater than 10% not allowed.
                errnum = 0
                errMsg = "Left Lane SE cannot be < -10% or > 10%"
                ' An out-of-range rate returns the -99999 sentinel here rather than 0. errnum is
                ' set to 0, so callers must detect this case through errMsg or the sentinel
                ' values.
                dLeftInsShldr = -99999
                dLeftOutShldr = -99999
            Case Is > 0.09 '9% to 10%
                ' A 9.5% lane gives +2.5% inside and -2.5% outside. At exactly 9% this formula
                ' would give +2%/-2%, the same as the next case, so the shoulders stay continuous
                ' across the breakpoint.
                dLeftInsShldr = dSlopeLeft - 0.07  '- 7.0%
                dLeftOutShldr = -dLeftInsShldr
            ' Uses >= while the neighbouring cases use >, so a lane of exactly 6% takes the flat
            ' +2%/-2% pair. A lane of exactly 5% falls through to the 1%-5% formula.
            Case Is >= 0.06 ' 6% to 9%
                dLeftInsShldr = 0.02 '2.0%
                dLeftOutShldr = dDefaultSlope '-2.0%
            Case Is > 0.05  '5% to 6%
                ' Linear ramp from -2% at a 5% lane to +2% at 6%. For example, 4 x 0.055 - 0.22 =
                ' 0.00. It meets the 1%-5% case at 5% and the flat +2% case at 6%, so the inside
                ' shoulder does not jump as the lane rate crosses either breakpoint.
                dLeftInsShldr = 4.0 * dSlopeLeft - 0.22 '-2% to +2%
                dLeftOutShldr = dDefaultSlope '-2.0%
            Case Is > 0.01 '1% to 5%
                ' Runs from -6% at a 1% lane to -2% at 5%; a 3% lane gives -4%. The low end equals
                ' the -6% default and the high end equals the ramp above, so there is no step at
                ' 1% or 5%.
                dLeftInsShldr = dSlopeLeft - 0.07   ' -6% to -2%
                dLeftOutShldr = dLeftInsShldr
            Case Is >= -0.06    ' default
            Case Is < -0.06
                dLeftInsShldr = dSlopeLeft
                dLeftOutShldr = dLeftInsShldr
            ' Every finite rate matches an earlier case, so only NaN reaches this branch.
            Case Else
                errnum = &H80040003
                errMsg = "Unable to process left SE lane rate of " & dSlopeLeft.ToString
                dLeftInsShldr = -99999
                dLeftOutShldr = -99999
        End Select
        '== Right Shoulder(s) ==========================================================================
        Select Case dSlopeRight
            Case Is < -0.1, Is > 0.1 'slopes greater than 10% not allowed.
                errnum = 0
                errMsg = "Left Lane SE cannot be < -10% or > 10%"
                dRightInsShldr = -99999
                dRightOutShldr = -99999
            Case Is > 0.09 '9% to 10%
                dRightInsShldr = dSlopeRight - 0.07  '- 7.0%
                dRightOutShldr = -dRightInsShldr
            Case Is >= 0.06 ' 6% to 9%
                dRightInsShldr = 0.02 '2.0%
                dRightOutShldr = dDefaultSlope '-2.0%
            Case Is > 0.05  '5% to 6%
                dRightInsShldr = 4.0 * dSlopeRight - 0.22 '-2% to +2%
                dRightOutShldr = dDefaultSlope '-2.0%
            Case Is > 0.01 '1% to 5%
                dRightInsShldr = dSlopeRight - 0.07   ' -6% to -2%
                dRightOutShldr = dRightInsShldr
            Case Is >= -0.06    ' default
            Case Is < -0.06
                dRightInsShldr = dSlopeRight
                dRightOutShldr = dRightInsShldr
            Case Else
                errnum = &H80040003
                errMsg = "Unable to process left SE lane rate of " & dSlopeRight.ToString
                dRightInsShldr = -99999
                dRightOutShldr = -99999
        End Select
    End Sub

    ''' <summary>Get shoulder slopes from the superelevation of the corridor's alignment at the current station.</summary>
    Public Sub GetShoulderSE(ByVal corridorState As Autodesk.Civil.Runtime.CorridorState, _
                             ByRef dLeftInsShldr As Double, ByRef dLeftOutShldr As Double, _
                             ByRef dRightInsShldr As Double, ByRef dRightOutShldr As Double, _
                             Optional ByRef errnum As Autodesk.Civil.Runtime.CorridorError = 0, Optional ByRef errMsg As String = "")
        Dim alignmentId As ObjectId
        Dim origin As PointInMem = New PointInMem()
        Utilities.GetAlignmentAndOrigin(corridorState, alignmentId, origin)
        Dim dSlopeRight As Double, dSlopeLeft As Double
        ' Read only: nothing is written, so the transaction ends without Commit.
        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim corridorAlignment As Alignment = CType(tr.GetObject(alignmentId, OpenMode.ForRead, False), Alignment)
            ' Only the outside-lane cross slopes at the current station are read; they feed the
            ' left/right overload.
            dSlopeRight = corridorAlignment.GetCrossSlopeAtStation(corridorState.CurrentStation, SuperelevationCrossSegmentType.RightOutLaneCrossSlope, True)
            dSlopeLeft = corridorAlignment.GetCrossSlopeAtStation(corridorState.CurrentStation, SuperelevationCrossSegmentType.LeftOutLaneCrossSlope, True)
            GetShoulderSE(dSlopeLeft, dSlopeRight, dLeftInsShldr, dLeftOutShldr, dRightInsShldr, dRightOutShldr, errnum, errMsg)
        End Using
    End Sub

    ''' <summary>Calculate signed offset to another alignment. +Right, -Left</summary>
    '''<param name="thisAlignmentId">The non-xref'd ObjectId of the Civil3D Alignment object</param>
    '''<param name="stationOnThisAlignment">The station value on the non-xref'd alignment</param>
    '''<param name="offsetTarget">The alignment to be measured from; xref'd or non-xref'd</param>
    '''<param name="enumSide">The alignment side of that offsetTarget alignment 'left', right, or None</param>
    '''<param name="xOnTarget">The X coordinate on the offsetTarget at "Measure from" station</param>
    '''<param name="yOnTarget">The Y coordinate on the offsetTarget at "Measure from" station</param>
    '''<param name="offsetToThisAlignment">Variable in which the signed offset from the offsetTarget alignment 
    '''to the "thisAlignment" at the station entered is returned.</param>
    '''<returns>Boolean True if successful; ByRef offset variable is distance to alignment, neg = left, pos = right.</returns>
    Public Shared Function CalcSignedAlignmentOffsetToThisAlignment(ByVal thisAlignmentId As ObjectId, _
                    ByVal stationOnThisAlignment As Double, _
                    ByRef offsetTarget As WidthOffsetTarget, _
                    ByVal enumSide As AlignmentSide, _
                    ByRef offsetToThisAlignment As Double, _
                    ByRef xOnTarget As Double, ByRef yOnTarget As Double) As Boolean

        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim alignmentTransactionManager As Autodesk.AutoCAD.DatabaseServices.TransactionManager = db.TransactionManager
        Dim thisAlignment As Alignment

        Try 'To open this alignment and run a method against it
            ' Any failure, including a failed open or cast, makes the function return False. In
            ' that case offsetToThisAlignment may not have been set.
            thisAlignment = CType(alignmentTransactionManager.GetObject(thisAlignmentId, OpenMode.ForRead, False, False), Alignment)
            offsetToThisAlignment = offsetTarget.GetDistanceToAlignment(thisAlignmentId, _
                                                stationOnThisAlignment, enumSide, xOnTarget, yOnTarget)
            CalcSignedAlignmentOffsetToThisAlignment = True

        Catch eException As System.Exception
            CalcSignedAlignmentOffsetToThisAlignment = False
        End Try
    End Function

    ''' <summary>Scan Drawing (or XREF) for objects of a set of layer names and set of entities in model space.</summary>
    ''' <param name="align">alignment that Typical Section station offsets are measured from for this Lane SE calculation</param>
    ''' <param name="dStation">station of reference alignment from which Typical Section horz offsets are measured</param>
    ''' <param name="dLeft">left Typical Section carriageway Right-of-way width.</param>
    ''' <param name="dRight">right Typical Section carriageway Right-of-way width.</param>
    ''' <param name="sLayer">Autocad layer names to be found for scan.</param>
    ''' <param name="sEntities">Entity names restricting types of entities scanned</param>
    ''' <param name="cPts">collection of points for intersections of scan line with sLayer, sEntities objects</param>
    ''' <param name="cObjs">collection of objects that were intersected with the Typical Section line.</param>
    Public Shared Sub Scan(ByVal align As Autodesk.Civil.DatabaseServices.Alignment, _
                          ByVal dStation As Double, ByVal dLeft As Double, ByVal dRight As Double, _
                          ByVal sLayer() As String, ByVal sEntities() As String, ByVal sXDataAppNames() As String, _
                          ByRef cPts As Point3dCollection, ByRef cObjs As ObjectIdCollection, _
                          ByVal ScanXrefs As Boolean, Optional ByRef xrefname As String = "")

        'Get typical section line
        Dim X As Double, Y As Double, Z As Double
        align.PointLocation(dStation, -dLeft, 0.0, X, Y, Z)
        Dim ptLeft As Point3d = New Point3d(X, Y, 0.0)
        align.PointLocation(dStation, dRight, 0.0, X, Y, Z)
        Dim ptRight As Point3d = New Point3d(X, Y, 0.0)
        ' oLine is never added to a database; it serves only as an operand for IntersectWith.
        Dim oLine As Line = New Line(ptLeft, ptRight)

        'Set up selection criteria
        'start with layer names, if any.
        Dim lstType As New List(Of TypedValue)()
        ' Group code -4 carries the filter's logical operators. Each non-empty list becomes an OR
        ' group, and the groups are ANDed together, so an entity must match one name from every
        ' list that is supplied.
        lstType.Add(New TypedValue(DxfCode.Operator, "<and"))

        ' sLayer, sEntities and sXDataAppNames must not be Nothing. Pass an empty array to leave a
        ' list out of the filter.
        If sLayer.Length > 0 Then
            lstType.Add(New TypedValue(DxfCode.Operator, "<or"))
            For Each name In sLayer
                lstType.Add(New TypedValue(DxfCode.LayerName, name))
            Next
            lstType.Add(New TypedValue(DxfCode.Operator, "or>"))
        End If

        ' then entities, if any:
        If sEntities.Length > 0 Then
            lstType.Add(New TypedValue(DxfCode.Operator, "<or"))
            For Each entname In sEntities
                lstType.Add(New TypedValue(DxfCode.Start, entname))
            Next
            lstType.Add(New TypedValue(DxfCode.Operator, "or>"))
        End If

        ' then XData application names, if any:
        If sXDataAppNames.Length > 0 Then
            lstType.Add(New TypedValue(DxfCode.Operator, "<or"))
            For Each appName In sXDataAppNames
                lstType.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, appName))
            Next
            lstType.Add(New TypedValue(DxfCode.Operator, "or>"))
        End If

        lstType.Add(New TypedValue(DxfCode.Operator, "and>"))

        Dim tvs As TypedValue() = lstType.ToArray()

        Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim acCurEd As Editor = acDoc.Editor
        Dim acCurDb As Database = acDoc.Database

        Dim btrModels As BlockTableRecord
        Dim idBlockTable As ObjectId = acCurDb.BlockTableId
        idBlockTable = CType(idBlockTable.GetObject(OpenMode.ForRead), BlockTable).Item(BlockTableRecord.ModelSpace)

        'Open the block table record for read
        btrModels = idBlockTable.GetObject(OpenMode.ForRead)
        Dim db As Database = HostApplicationServices.WorkingDatabase

        Try
            ' ---- check the current working database ---------------------------------------------------

            Dim filterList As SelectionFilter

            ' Start a transaction
            Using tr As Transaction = acCurDb.TransactionManager.StartTransaction()

                filterList = New SelectionFilter(tvs)

                ' SelectAll searches every space of the current drawing. Any status other than OK,
                ' including no matches, adds nothing to the results.
                Dim acPSR As PromptSelectionResult = acCurEd.SelectAll(filterList)
                If acPSR.Status = PromptStatus.OK Then
                    Dim ss As SelectionSet = acPSR.Value
                    GetIntersections(cPts, cObjs, ss, db, oLine)
                End If

                ' Then check the Xrefs 
                If ScanXrefs Then
                    Try
                        Dim acWrkDb As Database = acDoc.Database

                        ' Start a transaction
                        Using acTrans As Transaction = acWrkDb.TransactionManager.StartTransaction()

                            ' Open the block table
                            Dim acBlkTblBase As BlockTable

                            Dim acBlkTblRecBase As BlockTableRecord
                            acBlkTblBase = acTrans.GetObject(acWrkDb.BlockTableId,
                                                            OpenMode.ForRead)

                            ' Check each block in the block table                
                            For Each acObjId As ObjectId In acBlkTblBase

                                ' Open the block table record                
                                acBlkTblRecBase = DirectCast(acTrans.GetObject(acObjId,
                                                                                OpenMode.ForRead),
                                                                BlockTableRecord)

                                ' Check for an Xref              
                                If acBlkTblRecBase.IsFromExternalReference = True Then
                                    ' Check to see if Xref is attached
                                    Dim ReferencedBlockName As String
                                    ' Returns Nothing when the reference has no database
                                    ' available; such blocks are skipped.
                                    Dim acXrefDb As Database = acBlkTblRecBase.GetXrefDatabase(True)
                                    xrefname = ""
                                    ' Report whether it is attached.
                                    If Not acXrefDb Is Nothing Then

                                        ' The working database is switched to the reference for
                                        ' this pass. It is restored after the pass and again in
                                        ' the outer Finally block.
                                        HostApplicationServices.WorkingDatabase = acXrefDb
                                        ReferencedBlockName = acBlkTblRecBase.Name

                                        Dim lstType2 As New List(Of TypedValue)()
                                        lstType2.Add(New TypedValue(DxfCode.Operator, "<and"))

                                        If sLayer.Length > 0 Then
                                            lstType2.Add(New TypedValue(DxfCode.Operator, "<or"))
                                            For Each name In sLayer
                                                ' Layers of an attached reference appear in the host
                                                ' drawing as "<name>|<layer>". The prefix used here
                                                ' is taken from the reference's block name.
                                                lstType2.Add(New TypedValue(DxfCode.LayerName, (ReferencedBlockName + "|" + name)))
                                            Next
                                            lstType2.Add(New TypedValue(DxfCode.Operator, "or>"))
                                        End If

                                        ' then entities, if any:
                                        If sEntities.Length > 0 Then
                                            lstType2.Add(New TypedValue(DxfCode.Operator, "<or"))
                                            For Each entname In sEntities
                                                lstType2.Add(New TypedValue(DxfCode.Start, entname))
                                            Next
                                            lstType2.Add(New TypedValue(DxfCode.Operator, "or>"))
                                        End If

                                        ' then XData application names, if any:
                                        If sXDataAppNames.Length > 0 Then
                                            lstType2.Add(New TypedValue(DxfCode.Operator, "<or"))
                                            For Each appName In sXDataAppNames
                                                lstType2.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, appName))
                                            Next
                                            lstType2.Add(New TypedValue(DxfCode.Operator, "or>"))
                                        End If

                                        lstType2.Add(New TypedValue(DxfCode.Operator, "and>"))

                                        Dim tvs2 As TypedValue() = lstType2.ToArray()

                                        filterList = New SelectionFilter(tvs2)

                                        Dim acPSR2 As PromptSelectionResult = acCurEd.SelectAll(filterList)
                                        If acPSR2.Status = PromptStatus.OK Then
                                            Dim ss2 As SelectionSet = acPSR2.Value
                                            GetIntersections(cPts, cObjs, ss2, acXrefDb, oLine)
                                        End If
                                        HostApplicationServices.WorkingDatabase = db
                                    End If
                                End If 'Not xref
                            Next 'look for more xrefs
                        End Using
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        MsgBox("Exception Scanning XRef in PELTELINUtilities.Scan routine: " & ex.Message)
                    End Try
                End If

            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox("Exception PELTELINUtilities.Scan routine" & ex.Message)
        Finally
            ' The Catch blocks handle only AutoCAD runtime exceptions. This Finally still restores
            ' the working database when any other exception escapes.
            HostApplicationServices.WorkingDatabase = db
        End Try

    End Sub

    ''' <summary>Get intersections ofObjects on the layers in the current selection set with the typical section line.</summary>
    Public Shared Sub GetIntersections(ByRef cPts As Autodesk.AutoCAD.Geometry.Point3dCollection, _
                                  ByRef cObjs As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection, _
                                  ByVal ss As Autodesk.AutoCAD.EditorInput.SelectionSet, _
                                  ByVal db As Autodesk.AutoCAD.DatabaseServices.Database, _
                                  ByVal oLine As Autodesk.AutoCAD.DatabaseServices.Line)
        Dim eObject As Autodesk.AutoCAD.DatabaseServices.Entity = Nothing
        ' The transaction only reads and is never committed.
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            If Not (ss Is Nothing) Then
                Dim nmax As Integer = ss.Count - 1
                For nobj As Integer = 0 To nmax
                    Dim objObjectId As Autodesk.AutoCAD.DatabaseServices.ObjectId = ss(nobj).ObjectId
                    Try
                        ' forceOpenOnLockedLayer is True, so entities on locked layers are still
                        ' read. Any entity that cannot be opened or intersected is skipped by the
                        ' empty Catch below.
                        eObject = CType(tr.getObject(objObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead, False, True), _
                                        Autodesk.AutoCAD.DatabaseServices.Entity)

                        Dim cTmp As Autodesk.AutoCAD.Geometry.Point3dCollection = _
                                                New Autodesk.AutoCAD.Geometry.Point3dCollection()
                        ' Projecting onto the XY plane finds crossings whatever the entity's
                        ' elevation. OnBothOperands keeps only points that lie on both curves, so
                        ' extensions of either curve are not used.
                        eObject.IntersectWith(oLine, _
                                              Autodesk.AutoCAD.DatabaseServices.Intersect.OnBothOperands, _
                                              New Plane(New Point3d(0, 0, 0), New Vector3d(0, 0, 1.0)), _
                                              cTmp, IntPtr.Zero, IntPtr.Zero)
                        If Not (cTmp Is Nothing) Then
                            For Each pt In cTmp
                                Dim perpPt As Autodesk.AutoCAD.Geometry.Point3d
                                perpPt = CType(pt, Point3d)
                                Dim ptAlreadyAdded As Boolean = False
                                ' Insertion sort by distance from the line's start point, which is
                                ' its left end, keeps cPts ordered from left to right. cObjs is
                                ' inserted at the same index so that cPts(i) and cObjs(i) always
                                ' refer to the same crossing. For example, with existing distances
                                ' 2 and 8, a new point at 5 goes in at index 1.
                                If (cPts.Count > 0) Then
                                    Dim i As Integer = 0
                                    Dim ptTest As Point3d = oLine.StartPoint
                                    Dim ptDist As Double = ptTest.DistanceTo(perpPt)
                                    For i = 0 To cPts.Count - 1
                                        ' Strict < places a point at the same distance as an
                                        ' existing one after it. Nothing is de-duplicated, so an
                                        ' entity crossed twice contributes two entries.
                                        If (ptDist < ptTest.DistanceTo(cPts(i))) Then
                                            cPts.Insert(i, perpPt)
                                            cObjs.Insert(i, eObject.ObjectId)
                                            ptAlreadyAdded = True
                                            Exit For
                                        End If
                                    Next
                                End If
                                If Not ptAlreadyAdded Then
                                    cPts.Add(perpPt)
                                    cObjs.Add(eObject.ObjectId)
                                End If
                            Next
                        End If
                    Catch
                    End Try
                Next
            End If
        End Using
    End Sub

    ''' <summary>Find intersection of stationLine with all featureLine objects in the working database.</summary>
    '''<remarks>Helper function to Scan routine.</remarks>
    Private Shared Sub IntersectWith(ByVal stationLine As Autodesk.AutoCAD.DatabaseServices.Entity, ByVal featureLine As Autodesk.AutoCAD.DatabaseServices.Entity, _
                               ByRef pts As Point3dCollection)
        Try
            pts = New Point3dCollection()
            ' The work is done on clones so that the entities passed in are never moved.
            Dim EntClone As Autodesk.AutoCAD.DatabaseServices.Entity = stationLine.Clone()
            Dim featureObjClone As RXObject = featureLine.Clone()
            Dim EntFeature As Autodesk.AutoCAD.DatabaseServices.Entity = CType(featureObjClone, Autodesk.AutoCAD.DatabaseServices.Entity)

            ' Bounds has no value for an entity without extents. That throws here, and the Catch
            ' below reports it.
            Dim dX As Double = stationLine.Bounds.Value.MinPoint.X
            Dim dY As Double = stationLine.Bounds.Value.MinPoint.Y

            'Initially translate these entities to near the origin for speed.
            Dim m As Matrix3d = Matrix3d.Displacement(New Vector3d(-dX, -dY, 0.0))
            ' Both clones are moved by the same vector, so intersection points keep their relative
            ' positions. mBack adds the vector back to restore world coordinates. For example,
            ' with a minimum corner at (500000, 4000000), a point found at (3, 4) returns as
            ' (500003, 4000004).
            EntClone.TransformBy(m)
            EntFeature.TransformBy(m)

            'Move bounding box back to offset position.
            Dim mBack As Matrix3d = Matrix3d.Displacement(New Vector3d(+dX, +dY, 0.0))

            EntFeature.IntersectWith(EntClone, Intersect.OnBothOperands, _
                        New Plane(New Point3d(0, 0, 0), New Vector3d(0, 0, 1.0)), _
                        pts, IntPtr.Zero, IntPtr.Zero)

            'Transform back to match original geometry location.
            For i As Integer = 0 To pts.Count - 1
                pts(i) = pts(i).TransformBy(mBack)
            Next

            EntClone.Dispose()
            EntFeature.Dispose()
        Catch ex As System.Exception
            MsgBox("Exception in PELTELINUtilities.IntersectWith method: """ & ex.Message)
        End Try
    End Sub

#Region "####################### REFACTOR ###############################################################"
    Public Shared Sub Scan_Working(ByVal align As Autodesk.Civil.DatabaseServices.Alignment, _
                          ByVal dStation As Double, ByVal dLeft As Double, ByVal dRight As Double, _
                          ByVal sLayer() As String, ByVal sEntities() As String, ByVal sXDataAppNames() As String, _
                          ByRef cPts As Point3dCollection, ByRef cObjs As ObjectIdCollection, _
                          ByVal ScanXrefs As Boolean)

        'Get typical section line
        Dim X As Double, Y As Double, Z As Double
        align.PointLocation(dStation, -dLeft, 0.0, X, Y, Z)
        Dim ptLeft As Point3d = New Point3d(X, Y, 0.0)
        align.PointLocation(dStation, dRight, 0.0, X, Y, Z)
        Dim ptRight As Point3d = New Point3d(X, Y, 0.0)
        Dim oLine As Line = New Line(ptLeft, ptRight)

        ' ---- check the current working database ---------------------------------------------------

        Dim filterList As SelectionFilter
        Dim btrModels As BlockTableRecord
        Dim acObjIdColl As ObjectIdCollection = New ObjectIdCollection()
        Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim acCurEd As Editor = acDoc.Editor
        Dim acCurDb As Database = acDoc.Database
        Dim idBlockTable As ObjectId = acCurDb.BlockTableId
        idBlockTable = CType(idBlockTable.GetObject(OpenMode.ForRead), BlockTable).Item(BlockTableRecord.ModelSpace)
        'Open the block table record for read
        btrModels = idBlockTable.GetObject(OpenMode.ForRead)
        Dim db As Database = HostApplicationServices.WorkingDatabase

        Try
            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
                ' ScanDB tests only entity class and layer within model space.
                ScanDB(sLayer, sEntities, acObjIdColl, btrModels, acTrans)
            End Using
            Dim xyz As ObjectIdCollection = acObjIdColl

        Catch ex As System.Exception
            MsgBox("Exception: " & ex.Message)
        Finally
            HostApplicationServices.WorkingDatabase = db
        End Try

    End Sub

    ''' <summary>Get intersections ofObjects on the layers in the current selection set with the typical section line.</summary>
    Public Shared Sub GetIntersections_working(ByRef cPts As Point3dCollection, _
                                  ByRef cObjs As ObjectIdCollection, _
                                  ByVal ss As SelectionSet, _
                                  ByVal db As Database, _
                                  ByVal oLine As Line)
        Dim eObject As Autodesk.AutoCAD.DatabaseServices.Entity = Nothing
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            If Not (ss Is Nothing) Then
                For Each selObj As SelectedObject In ss
                    Dim objObjectId As ObjectId = selObj.ObjectId
                    Try
                        eObject = CType(tr.getObject(objObjectId, OpenMode.ForRead, False, True), Autodesk.AutoCAD.DatabaseServices.Entity)
                        Dim cTmp As Point3dCollection = _
                                                New Point3dCollection()
                        eObject.IntersectWith(oLine, _
                                              Intersect.OnBothOperands, _
                                              New Plane(New Point3d(0, 0, 0), New Vector3d(0, 0, 1.0)), _
                                              cTmp, IntPtr.Zero, IntPtr.Zero)
                        If Not (cTmp Is Nothing) Then
                            For Each pt In cTmp
                                Dim perpPt As Point3d = CType(pt, Point3d)
                                Dim ptAlreadyAdded As Boolean = False
                                If (cPts.Count > 0) Then
                                    Dim i As Integer = 0
                                    Dim ptTest As Point3d = oLine.StartPoint
                                    Dim ptDist As Double = ptTest.DistanceTo(perpPt)
                                    For i = 0 To cPts.Count - 1
                                        If (ptDist < ptTest.DistanceTo(cPts(i))) Then
                                            cPts.Insert(i, perpPt)
                                            cObjs.Insert(i, eObject.ObjectId)
                                            ptAlreadyAdded = True
                                            Exit For
                                        End If
                                    Next
                                End If
                                If Not ptAlreadyAdded Then
                                    cPts.Add(perpPt)
                                    cObjs.Add(eObject.ObjectId)
                                End If
                            Next
                        End If
                    Catch
                    End Try
                Next
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Appends matching ids to objIDs without clearing it. Only entity class and layer are tested.
    ''' </summary>
    Public Shared Sub ScanDB(ByVal layers() As String, ByVal entities() As String, ByRef objIDs As ObjectIdCollection, _
                             ByVal btr As BlockTableRecord, ByVal tr As Transaction)
        'Check the layer of each survey figure, arc, polyline and line in the block table record
        'and add the ObjectIds of those on the layers in question to the collection passed in.
        For Each ObjID As ObjectId In btr
            ' ObjectClass is compared for exact equality, so subclasses of these four types are
            ' not collected. Checking the class before opening avoids opening every entity in the
            ' block.
            If ObjID.ObjectClass = RXObject.GetClass(GetType(Autodesk.Civil.DatabaseServices.SurveyFigure)) _
                OrElse ObjID.ObjectClass = RXObject.GetClass(GetType(Arc)) _
                OrElse ObjID.ObjectClass = RXObject.GetClass(GetType(Polyline)) _
                OrElse ObjID.ObjectClass = RXObject.GetClass(GetType(Line)) Then

                'Open the entity
                Dim ent As Autodesk.AutoCAD.DatabaseServices.Entity = TryCast(tr.GetObject(ObjID, OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Entity)

                If ent IsNot Nothing Then
                    If InLayerList(ent, layers) Then
                        objIDs.Add(ObjID)
                    End If
                End If
            End If
        Next

    End Sub

    Public Shared Function InLayerList(ByVal ent As Autodesk.AutoCAD.DatabaseServices.Entity, ByVal layers() As String) As Boolean
        InLayerList = False
        Dim sLayer As String
        ' Case-insensitive. Text up to and including the first "|" is dropped, so the reference
        ' layer "site|EOP" matches "eop" in the list. layers must not be Nothing.
        sLayer = ent.Layer.ToLower
        'see if there is a separator character
        Dim idx As Integer = sLayer.IndexOf("|")
        If idx >= 0 Then
            sLayer = sLayer.Substring(idx + 1)
        End If

        For Each s As String In layers
            If s.ToLower = sLayer Then
                InLayerList = True
            End If
        Next

    End Function

    Public Shared Function InEntityList(ByVal ent As Autodesk.AutoCAD.DatabaseServices.Entity, ByVal entities() As String) As Boolean
        InEntityList = False

        ' Compares the class's DXF name, such as LINE or LWPOLYLINE, ignoring case.
        Dim sEnt As String = ent.Id.ObjectClass.DxfName.ToLower
        For Each s As String In entities
            If sEnt = s.ToLower Then
                InEntityList = True
            End If
        Next
    End Function

    Private Shared Sub ZoomLineExtents(ByVal ext As Extents3d)
        ' Add a little padding.
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor

        Try

            ' Start a transaction
            Using tr As Transaction = db.TransactionManager.StartTransaction()

                ' Fetch the current view, and transform it based on the passed in extents.
                Using view As ViewTableRecord = ed.GetCurrentView()

                    Dim matWcs2Dcs As Matrix3d
                    ' PlaneToWorld, then target displacement, then twist rotation builds the
                    ' DCS-to-WCS matrix. Its inverse takes the extents into view coordinates,
                    ' which is the space where view.Width, view.Height and CenterPoint are
                    ' measured.
                    matWcs2Dcs = Matrix3d.PlaneToWorld(view.ViewDirection)
                    matWcs2Dcs = Matrix3d.Displacement(view.Target - Point3d.Origin) * matWcs2Dcs
                    matWcs2Dcs = Matrix3d.Rotation(-view.ViewTwist, view.ViewDirection, view.Target) * matWcs2Dcs
                    matWcs2Dcs = matWcs2Dcs.Inverse()
                    ' ext is a structure passed ByVal, so only the local copy is transformed; the
                    ' caller's extents are unchanged.
                    ext.TransformBy(matWcs2Dcs)

                    ' Calculate the ratio between the width and height of the current view.
                    Dim dViewRatio As Double
                    dViewRatio = (view.Width / view.Height)

                    ' Tranform the extents of the view.
                    Dim w As Double = (ext.MaxPoint.X - ext.MinPoint.X)
                    Dim h As Double = (ext.MaxPoint.Y - ext.MinPoint.Y)
                    ' Height is raised to keep the view's aspect ratio. For example, with a ratio
                    ' of 2, a width of 100 and a height of 20 give a height of 50.
                    If w > (h * dViewRatio) Then
                        h = (w / dViewRatio)
                    End If

                    'Figure out the new view center by translating
                    'its model coords into a temporary, non-persistent UCS
                    'defined by the input extents values
                    Dim viewCtrNew As Point2d
                    ' Because ext is already in DCS here, the midpoint is a DCS point, which is
                    ' what CenterPoint expects.
                    viewCtrNew = New Point2d(((ext.MaxPoint.X + ext.MinPoint.X) * 0.5), ((ext.MaxPoint.Y + ext.MinPoint.Y) * 0.5))

                    ' Set the new view height, width and center point.
                    view.Height = (h + (h * 0.2)) 'padding: 20%
                    view.Width = (w + (w * 0.2))  'Padding 20%
                    view.CenterPoint = viewCtrNew

                    ' Set the current view.
                    ed.SetCurrentView(view)

                    tr.Commit()
                End Using

            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox("ZoomLineExtents Exception: " & ex.Message)

        End Try
    End Sub
#End Region

    ''' <summary>Create a named view based on the most recent ZOOM</summary>
    ''' <param name="name">name of view to be created.</param>
    Public Shared Sub CreateNamedView(ByVal name As String)

        ' Get the document and database
        Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database

        ' Start the transaction
        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()

            ' Load to open the named view table
            Dim acViewTbl As ViewTable
            ' If the name already exists, the method leaves the existing view untouched, raises no
            ' error and ends the transaction without committing.
            acViewTbl = acTrans.GetObject(acCurDb.ViewTableId, _
                                          OpenMode.ForRead)

                ' Check if there is already a named view
                ' before creating it
                If acViewTbl.Has(name) = False Then

                    ' Get upgrade open object view table
                    acViewTbl.UpgradeOpen()
                    Dim acViewTblRec As New ViewTableRecord

                    ' Set the View Attributes to the current view
                    acViewTblRec = acDoc.Editor.GetCurrentView
                    ' GetCurrentView returns a new record that is not yet in any database; naming
                    ' it and adding it below stores a copy of the current view.
                    acViewTblRec.Name = name

                    ' Add the new view to the view table and
                    ' the transaction
                    acViewTbl.Add(acViewTblRec)
                    ' The new record must be registered with the transaction so the Commit below
                    ' keeps it.
                    acTrans.AddNewlyCreatedDBObject(acViewTblRec, True)

                    ' Commit changes and dispose object
                    acTrans.Commit()

                End If

            End Using

    End Sub

    ''' <summary>
    ''' The display is left showing the erased view's settings, because that view is made current
    ''' before it is erased. A name that does not exist makes the method do nothing.
    ''' </summary>
    Public Shared Sub EraseNamedView(ByVal name As String)

        ' Get the document and database
        Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database

        ' Start the transaction
        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()

            ' Load to open the named view table
            Dim acViewTbl As ViewTable
            acViewTbl = acTrans.GetObject(acCurDb.ViewTableId, OpenMode.ForRead)

            ' Check if the view name given already exists before erasing
            If acViewTbl.Has(name) = True Then

                ' Get upgrade open object view table
                acViewTbl.UpgradeOpen()

                ' Load the View on in the dialog box into the First View Table Record
                Dim acViewTblRec As ViewTableRecord
                ' Opened for write because Erase requires it.
                acViewTblRec = acTrans.GetObject(acViewTbl.Item(name), OpenMode.ForWrite)

                ' Set the current view to the one you want to erase
                acDoc.Editor.SetCurrentView(acViewTblRec)

                ' Erase the view in the view table
                ' and in the transaction
                acViewTblRec.Erase()

                ' Commit Changes and Dispose Object
                acTrans.Commit()

            End If

        End Using

    End Sub

End Class
