' Implements a Civil 3D corridor subassembly that tests whether drawing objects lie in a
' horizontal search window beside the alignment at the current station, and reports the outcome as
' a corridor message. The SATemplate base calls GetLogicalNamesImplement and
' GetInputParametersImplement to register the Target offset target and the default parameters,
' then calls DrawImplement when the subassembly is drawn. DrawImplement reads every parameter
' back, and uses the matching DefaultValues constant whenever a read throws. In layout mode it
' draws a single preview link. Otherwise it passes the search window and filters to Scan and
' records an information message that depends on Type and on whether anything was found.
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.Runtime
Imports PELTELINSubAssemblyUtilities.FDOTSAUtilities
''' <summary>
''' Outside layout mode, DrawImplement adds no points, links or shapes of its own to the corridor
''' state; its only output there is the messages it records.
''' </summary>
Public Class PELTELINConditionalHorizontalTarget
    Inherits SATemplate
#Region "DefaultValues"
    ''' <summary>
    ''' Side 1 mirrors the layout preview to negative offsets, and every other value, this default
    ''' included, draws it toward positive offsets.
    ''' </summary>
    Const SideDefault As Integer = 0
    ''' <summary>
    ''' Horizontal length of the layout preview link. A value of zero or less is reported and
    ''' replaced by this default.
    ''' </summary>
    Const LayoutWidthDefault As Double = 12.0
    ''' <summary>
    ''' Only the magnitude is used: the preview rises or falls by LayoutWidth times the absolute
    ''' grade, and Type alone picks the sign.
    ''' </summary>
    Const LayoutGradeDefault As Double = 1.0
    ''' <summary>
    ''' Type 0 reports when something is found and points the preview downward. Every other value
    ''' becomes 1, which reports when nothing is found and points the preview upward.
    ''' </summary>
    Const TypeDefault As Integer = 1
    ''' <summary>
    ''' Search distances passed straight to Scan together with the current station.
    ''' </summary>
    Const RightSearchDefault As Double = 9999.0
    Const LeftSearchDefault As Double = 9999.0
    ''' <summary>
    ''' "ANY", in any letter case, leaves the layer filter list empty; any other text is split on
    ''' commas into layer names.
    ''' </summary>
    Const LayerNameDefault As String = "ANY"
    ''' <summary>
    ''' Comma-separated list handed to Scan as entity filters. "None", in any letter case, leaves
    ''' the list empty.
    ''' </summary>
    Const EntityTypesDefault As String = "LINE,LWPOLYLINE,POLYLINE,ARC,SPLINE,POLYGON,ELLIPSE,RECTANGLE,CIRCLE"
    ''' <summary>
    ''' Same rules as EntityTypes: comma-separated, and "None" in any case gives an empty list.
    ''' </summary>
    Const XDataRegAppNameDefault As String = "None"
    ''' <summary>
    ''' Any nonzero value turns on the xref search flag passed to Scan.
    ''' </summary>
    Const SearchXrefsDefault As Integer = 1
#End Region

    ''' <summary>
    ''' Adds the Target offset target after the base class's logical names, so the corridor can map
    ''' a drawing target to it.
    ''' </summary>
    Protected Overloads Overrides Sub GetLogicalNamesImplement(ByVal corridorState As CorridorState)
        MyBase.GetLogicalNamesImplement(corridorState)
        With corridorState.ParamsLong
            With .Add("Target", ParamLogicalNameType.OffsetTarget)
                .DisplayName = "Target"
            End With
        End With
    End Sub


    ''' <summary>
    ''' Each Add call names its collection in full, so the nested With blocks add nothing. The names
    ''' registered here must match the strings DrawImplement reads, or the reads throw and the
    ''' defaults are used instead.
    ''' </summary>
    Protected Overloads Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)
        Call MyBase.GetInputParametersImplement(corridorState)
        With corridorState
            With .ParamsDouble
                With corridorState.ParamsLong
                    With corridorState.ParamsString
                        With corridorState.ParamsBool
                            corridorState.ParamsLong.Add("Side", SideDefault)
                            corridorState.ParamsLong.Add("SearchXrefs", SearchXrefsDefault)
                            corridorState.ParamsLong.Add("Type", TypeDefault)
                            corridorState.ParamsDouble.Add("LayoutWidth", LayoutWidthDefault)
                            corridorState.ParamsDouble.Add("LayoutGrade", LayoutGradeDefault)
                            corridorState.ParamsDouble.Add("RightSearch", RightSearchDefault)
                            corridorState.ParamsDouble.Add("LeftSearch", LeftSearchDefault)
                            corridorState.ParamsString.Add("LayerName", LayerNameDefault)
                            corridorState.ParamsString.Add("EntityTypes", EntityTypesDefault)
                            corridorState.ParamsString.Add("XDataRegAppName", XDataRegAppNameDefault)
                        End With
                    End With
                End With
            End With
        End With
    End Sub

    ''' <summary>
    ''' Reads and normalizes all parameters, then either draws a layout preview or runs the target
    ''' search, depending on the corridor mode.
    ''' </summary>
    Protected Overloads Overrides Sub DrawImplement(ByVal corridorState As CorridorState)
        With corridorState

            With .ParamsDouble
                With corridorState.ParamsLong
                    With corridorState.ParamsOffsetTarget
                        With corridorState.Points
                            With corridorState.Links
                                With corridorState.Shapes
                                    With corridorState.ParamsString
                                        With corridorState.ParamsBool
                                            ' The transaction manager is used only outside layout
                                            ' mode, to open the alignment and the found entities.
                                            Dim db As Database = HostApplicationServices.WorkingDatabase
                                            Dim tm As TransactionManager = db.TransactionManager
                                            Dim side As Long
                                            ' The same pattern repeats for each parameter: if the
                                            ' read throws, for example because the name is not
                                            ' registered, the DefaultValues constant is used.
                                            Try
                                                side = corridorState.ParamsLong.Value("Side")
                                            Catch ex As Exception
                                                side = SideDefault
                                            End Try

                                            Dim layoutWidth As Double
                                            Try
                                                layoutWidth = corridorState.ParamsDouble.Value("LayoutWidth")
                                            Catch ex As Exception
                                                layoutWidth = LayoutWidthDefault
                                            End Try

                                            Dim layoutGrade As Double
                                            Try
                                                layoutGrade = corridorState.ParamsDouble.Value("LayoutGrade")
                                            Catch ex As Exception
                                                layoutGrade = LayoutGradeDefault
                                            End Try

                                            Dim type As Long
                                            Try
                                                ' Folds every nonzero Type into 1, so later checks
                                                ' only need to compare against 0 and 1.
                                                type = corridorState.ParamsLong.Value("Type")
                                                If type = 0 Then
                                                    type = 0
                                                Else
                                                    type = 1
                                                End If
                                            Catch ex As Exception
                                                type = TypeDefault
                                            End Try

                                            Dim rightSearch As Double
                                            Try
                                                rightSearch = corridorState.ParamsDouble.Value("RightSearch")
                                            Catch ex As Exception
                                                rightSearch = RightSearchDefault
                                            End Try
                                            Dim leftSearch As Double
                                            Try
                                                leftSearch = corridorState.ParamsDouble.Value("LeftSearch")
                                            Catch ex As Exception
                                                leftSearch = LeftSearchDefault
                                            End Try

                                            Dim layerName As String
                                            Try
                                                layerName = corridorState.ParamsString.Value("LayerName")
                                            Catch ex As Exception
                                                layerName = LayerNameDefault
                                            End Try

                                            Dim entityTypes As String
                                            Try
                                                entityTypes = corridorState.ParamsString.Value("EntityTypes")
                                            Catch ex As Exception
                                                entityTypes = EntityTypesDefault
                                            End Try

                                            Dim xDataRegAppName As String
                                            Try
                                                xDataRegAppName = corridorState.ParamsString.Value("XDataRegAppName")
                                            Catch ex As Exception
                                                xDataRegAppName = XDataRegAppNameDefault
                                            End Try

                                            Dim searchXrefs As Long
                                            Try
                                                searchXrefs = corridorState.ParamsLong.Value("SearchXrefs")
                                            Catch ex As Exception
                                                searchXrefs = SearchXrefsDefault
                                            End Try

                                            Dim doSearchXrefs As Boolean
                                            ' Converts the integer parameter to a flag: 0 gives
                                            ' False, and any other value gives True.
                                            If searchXrefs = 0 Then
                                                doSearchXrefs = False
                                            Else
                                                doSearchXrefs = True
                                            End If


                                            ' Empty arrays stand for "no filter" whenever the
                                            ' matching string holds its sentinel word.
                                            Dim layerNames() As String = {}
                                            Dim xDataRegAppNames() As String = {}
                                            Dim entites() As String = {}


                                            ' For example, "LINE,ARC" gives {"LINE", "ARC"}. The
                                            ' pieces are not trimmed, so "LINE, ARC" yields " ARC"
                                            ' with a leading space.
                                            If entityTypes.ToLower <> "none" Then
                                                entites = entityTypes.Split(","c)

                                            End If
                                            If layerName.ToLower <> "any" Then
                                                layerNames = layerName.Split(","c)
                                            End If
                                            If xDataRegAppName.ToLower <> "none" Then
                                                xDataRegAppNames = xDataRegAppName.Split(","c)
                                            End If



                                            ' The error is recorded before the fallback, so the
                                            ' user is told that the entered width was replaced
                                            ' with 12.
                                            If layoutWidth <= 0.0 Then
                                                RecordError(corridorState, CType(&H80040013, CorridorError), "Layout Width", "ConditionalHorizontalTarget")
                                                layoutWidth = LayoutWidthDefault
                                            End If

                                            Dim alnId As ObjectId
                                            Dim originPt As PointInMem = New PointInMem
                                            ' Fills alnId with the alignment that the later Scan
                                            ' call searches along.
                                            GetAlignmentAndOrigin(corridorState, alnId, originPt)


                                            ' m is the horizontal direction factor: -1 only when
                                            ' Side is exactly 1.
                                            Dim m As Double = 1
                                            If side = 1 Then
                                                m = -1
                                            End If


                                            ' Layout mode has no station context to search, so a
                                            ' fixed preview is drawn instead of running Scan.
                                            If corridorState.Mode = CorridorMode.Layout Then


                                                ' n is the vertical direction factor, so the sign of
                                                ' the drawn grade comes from Type rather than from
                                                ' LayoutGrade.
                                                Dim n As Double = 1
                                                If type = 0 Then
                                                    n = -1
                                                End If

                                                Dim origin As Point
                                                Dim target As Point
                                                ' The hidden origin point at (0, 0) anchors the
                                                ' preview link without being displayed.
                                                origin = corridorState.Points.Add(0, 0, "")
                                                origin.IsHidden = True
                                                ' With the defaults (Side 0, width 12, grade 1, Type
                                                ' 1) the target is at (12, 12). With Side 1, Type 0
                                                ' and grade -2 it is at (-12, -24).
                                                target = corridorState.Points.Add(m * layoutWidth, n * layoutWidth * Math.Abs(layoutGrade), "")
                                                Dim shap(1) As Point
                                                Dim links(1) As Link

                                                shap(0) = origin
                                                shap(1) = target
                                                ' The two-point array becomes one link running from
                                                ' the origin to the target.
                                                links(0) = corridorState.Links.Add(shap, "")
                                                ' Flags the preview as conditional, so layout mode
                                                ' shows it in conditional style.
                                                corridorState.LayoutModeDisplayType = CorridorLayoutModeDisplay.Conditional
                                                ' Layout mode always records this error as a warning,
                                                ' whatever the inputs.
                                                corridorState.RecordError(CType(&H80040002, CorridorError), CorridorErrorLevel.Warning, "", "ConditionalHorizontalTarget", False)
                                            Else
                                                Dim objIds As ObjectIdCollection = New ObjectIdCollection
                                                Dim pts As Point3dCollection = New Point3dCollection
                                                ' GetObject opens the alignment read-only. The False
                                                ' argument refuses erased objects, and the True
                                                ' argument allows opening it on a locked layer.
                                                Dim aln As Alignment = tm.GetObject(alnId, OpenMode.ForRead, False, True)

                                                ' Scan gets the current station, the left and right
                                                ' distances and the three filter lists, and returns
                                                ' its results through pts and objIds.
                                                Scan(aln, corridorState.CurrentStation, leftSearch, rightSearch, layerNames, entites, xDataRegAppNames, pts, objIds, doSearchXrefs, "")
                                                Dim found As Boolean = False
                                                ' Only objIds decides whether anything was found;
                                                ' the point count in pts is not checked.
                                                If objIds.Count > 0 Then
                                                    found = True
                                                End If



                                                Dim i As Integer
                                                Dim objid As ObjectId
                                                Dim ent As Autodesk.AutoCAD.DatabaseServices.Entity
                                                For i = 0 To objIds.Count - 1
                                                    objid = objIds(i)
                                                    ent = tm.GetObject(objid, OpenMode.ForRead, False, False)
                                                Next


                                                ' Type 1 reports only a missing target, and Type 0
                                                ' reports only a present one. The other two
                                                ' combinations end without a message.
                                                If type = 1 Then
                                                    If found = True Then
                                                        ' Returning here skips the information message, so a
                                                        ' found target under Type 1 leaves no record.
                                                        Exit Sub
                                                    Else
                                                        corridorState.RecordError(CType(&H80040023, CorridorError), CorridorErrorLevel.Information, "", "ConditionalHorizontalTarget", False)
                                                    End If

                                                Else
                                                    If found = True Then
                                                        ' Same information code as the Type 1 branch, but it
                                                        ' is raised when objects were found.
                                                        corridorState.RecordError(CType(&H80040023, CorridorError), CorridorErrorLevel.Information, "", "ConditionalHorizontalTarget", False)
                                                    End If
                                                End If
                                            End If


                                        End With
                                    End With
                                End With
                            End With
                        End With
                    End With
                End With
            End With
        End With
    End Sub

End Class
