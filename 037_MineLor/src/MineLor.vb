' Builds a wall-and-footing cross-section, with a toe, a heel and a key under the footing, as a
' Civil 3D subassembly. At each station it draws one closed outline of points and links. Twelve
' typed properties read their values from the corridor state's long and double parameter
' collections and fall back to the class constants when a read fails. They write back by updating
' or adding the named entry. The template hooks register the inputs, the WallBackSlope output and
' the WallTopElevation target. DrawImplement then sets the wall height from that target or from
' the properties, picks one of two point layouts by InsertionPoint, mirrors offsets by Side and
' wraps every link in one shape.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports PELTELINSubAssemblyUtilities

Public Class MineLor
    Inherits SATemplate

    ''' <summary>
    ''' Side 1 makes DrawImplement negate every offset. Any other value, including this default 0,
    ''' keeps offsets positive.
    ''' </summary>
    Const SideDefault As Long = 0
    ''' <summary>
    ''' InsertionPoint 0 puts the origin on the wall's front face. Any other value, including this
    ''' default 1, puts the origin at the hinge point on the back face.
    ''' </summary>
    Const InsertionPointDefault As Long = 1
    ''' <summary>
    ''' With no elevation target resolved, this is the drawn height from footing top to wall top,
    ''' because DrawImplement subtracts FootingCover and later adds it back.
    ''' </summary>
    Const WallHeightDefault = 8.0
    Const WallThicknessDefault = 0.5
    ''' <summary>
    ''' Used as horizontal run per unit of height: back-face offsets are height times this value.
    ''' The default is a back face of 1 in 16.667: with a clearance of 0.33, the hinge sits 0.02
    ''' out from the wall back.
    ''' </summary>
    Const WallBackSlopeDefault = 0.06
    ''' <summary>
    ''' Vertical distance between the wall top and the hinge point: the hinge sits below the top in
    ''' layout 0, and the top sits above the origin hinge in the other layout.
    ''' </summary>
    Const BackFillClearanceDefault = 0.33
    ''' <summary>
    ''' In layout 0 the footing top sits this far below the origin. In the other layout it sits this
    ''' far below the front-face point pSlopeOfBack.
    ''' </summary>
    Const FootingCoverDefault = 2.0
    Const FootingDepthDefault = 0.67
    ''' <summary>
    ''' Full footing length from toe tip to heel end. With the defaults, both layouts span 3.5
    ''' between the two ends.
    ''' </summary>
    Const FootingWidthDefault = 3.5
    ''' <summary>
    ''' The key hangs this far below the footing bottom and is KeyWidth wide, measured back from the
    ''' wall's front face.
    ''' </summary>
    Const KeyDepthDefault = 0.5
    Const KeyWidthDefault = 0.5
    ''' <summary>
    ''' The footing projects this far in front of the wall's front face.
    ''' </summary>
    Const ToeWidthDefault = 0.5
    Const MakeNonVertical = 0.001

    'Parameters that have methods
    Dim _side As Long
    ''' <summary>
    ''' These backing fields only hold the last value read or written. Every getter goes back to the
    ''' parameter collection, so the fields are never a source of truth.
    ''' </summary>
    Dim _insertionPoint As Long
    Dim _wallHeight As Double
    Dim _wallThickness As Double
    Dim _wallBackSlope As Double
    Dim _backfillClearance As Double
    Dim _footingCover As Double
    Dim _footingDepth As Double
    Dim _footingWidth As Double
    Dim _keyDepth As Double
    Dim _keyWidth As Double
    Dim _toeWidth As Double

    'These properties are defined by the subassembly template
    Dim _corridorState As CorridorState
    ''' <summary>
    ''' Both fields are overwritten on every read of ParamsDouble or ParamsLong.
    ''' </summary>
    Dim _paramsDouble As ParamDoubleCollection
    Dim _paramsLong As ParamLongCollection

#Region "Constructor"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Every parameter property follows this pattern. The getter reads the named value each time,
    ''' and any exception (a missing entry or a failed read) yields the class default. The setter
    ''' tries to update the existing entry and adds a new one when that throws.
    ''' </summary>
    Public Property Side() As Long
        Get
            Try
                _side = ParamsLong.Value("Side")
            Catch
                _side = SideDefault
            End Try
            Return _side
        End Get
        Set(ByVal Value As Long)
            Try
                ' CInt narrows the Long to Integer. A value outside the Integer range throws here
                ' and again in the Add below, so that exception leaves the setter.
                ParamsLong("Side").Value = CInt(Value)
            Catch
                ParamsLong.Add("Side", CInt(Value))
            End Try
            _side = Value
        End Set
    End Property
    Public Property InsertionPoint() As Long
        Get
            Try
                _insertionPoint = ParamsLong.Value("InsertionPoint")
            Catch
                _insertionPoint = InsertionPointDefault
            End Try
            Return _insertionPoint
        End Get
        Set(ByVal Value As Long)
            Try
                ParamsLong("InsertionPoint").Value = CInt(Value)
            Catch
                ParamsLong.Add("InsertionPoint", CInt(Value))
            End Try
            _insertionPoint = Value
        End Set
    End Property
    Public Property WallHeight() As Double
        Get
            Try
                _wallHeight = ParamsDouble.Value("WallHeight")
            Catch
                _wallHeight = WallHeightDefault
            End Try
            Return _wallHeight
        End Get
        Set(ByVal Value As Double)
            Try
                ParamsDouble("WallHeight").Value = Value
            Catch
                ParamsDouble.Add("WallHeight", Value)
            End Try
            _wallHeight = Value
        End Set
    End Property
    Public Property WallThickness() As Double
        Get
            Try
                _wallThickness = ParamsDouble.Value("WallThickness")
            Catch
                _wallThickness = WallThicknessDefault
            End Try
            Return _wallThickness
        End Get
        Set(ByVal Value As Double)
            Try
                ParamsDouble("WallThickness").Value = Value
            Catch
                ParamsDouble.Add("WallThickness", Value)
            End Try
            _wallThickness = Value
        End Set
    End Property
    Public Property WallBackSlope() As Double
        Get
            Try
                ' This getter indexes the entry and then reads Value, where the others call
                ' Value(name). Either way a failure falls back to the default.
                _wallBackSlope = ParamsDouble("WallBackSlope").Value
            Catch
                _wallBackSlope = WallBackSlopeDefault
            End Try
            Return _wallBackSlope
        End Get
        Set(ByVal Value As Double)
            Try
                ParamsDouble("WallBackSlope").Value = Value
            Catch
                ParamsDouble.Add("WallBackSlope", Value)
            End Try
            _wallBackSlope = Value
        End Set
    End Property
    Public Property BackFillClearance() As Double
        Get
            Try
                _backfillClearance = ParamsDouble.Value("BackFillClearance")
            Catch
                _backfillClearance = BackFillClearanceDefault
            End Try
            Return _backfillClearance
        End Get
        Set(ByVal Value As Double)
            Try
                ParamsDouble("BackFillClearance").Value = Value
            Catch
                ParamsDouble.Add("BackFillClearance", Value)
            End Try
            _backfillClearance = Value
        End Set
    End Property
    Public Property FootingCover() As Double
        Get
            Try
                _footingCover = ParamsDouble.Value("FootingCover")
            Catch
                _footingCover = FootingCoverDefault
            End Try
            Return _footingCover
        End Get
        Set(ByVal Value As Double)
            Try
                ParamsDouble("FootingCover").Value = Value
            Catch
                ParamsDouble.Add("FootingCover", Value)
            End Try
            _footingCover = Value
        End Set
    End Property
    Public Property FootingDepth() As Double
        Get
            Try
                _footingDepth = ParamsDouble.Value("FootingDepth")
            Catch
                _footingDepth = FootingDepthDefault
            End Try
            Return _footingDepth
        End Get
        Set(ByVal Value As Double)
            Try
                ParamsDouble("FootingDepth").Value = Value
            Catch
                ParamsDouble.Add("FootingDepth", Value)
            End Try
            _footingDepth = Value
        End Set
    End Property
    Public Property FootingWidth() As Double
        Get
            Try
                _footingWidth = ParamsDouble.Value("FootingWidth")
            Catch
                _footingWidth = FootingWidthDefault
            End Try
            Return _footingWidth
        End Get
        Set(ByVal Value As Double)
            Try
                ParamsDouble("FootingWidth").Value = Value
            Catch
                ParamsDouble.Add("FootingWidth", Value)
            End Try
            _footingWidth = Value
        End Set
    End Property
    Public Property KeyDepth() As Double
        Get
            Try
                _keyDepth = ParamsDouble.Value("KeyDepth")
            Catch
                _keyDepth = KeyDepthDefault
            End Try
            Return _keyDepth
        End Get
        Set(ByVal Value As Double)
            Try
                ParamsDouble("KeyDepth").Value = Value
            Catch
                ParamsDouble.Add("KeyDepth", Value)
            End Try
            _keyDepth = Value
        End Set
    End Property
    Public Property KeyWidth() As Double
        Get
            Try
                _keyWidth = ParamsDouble.Value("KeyWidth")
            Catch
                _keyWidth = KeyWidthDefault
            End Try
            Return _keyWidth
        End Get
        Set(ByVal Value As Double)
            Try
                ParamsDouble("KeyWidth").Value = Value
            Catch
                ParamsDouble.Add("KeyWidth", Value)
            End Try
            _keyWidth = Value
        End Set
    End Property
    Public Property ToeWidth() As Double
        Get
            Try
                _toeWidth = ParamsDouble.Value("ToeWidth")
            Catch
                _toeWidth = ToeWidthDefault
            End Try
            Return _toeWidth
        End Get
        Set(ByVal Value As Double)
            Try
                ParamsDouble("ToeWidth").Value = Value
            Catch
                ParamsDouble.Add("ToeWidth", Value)
            End Try
            _toeWidth = Value
        End Set
    End Property
    Public ReadOnly Property MyCorridorState() As CorridorState
        Get
            ' Fetched once from the active Civil document and kept for the life of this instance.
            ' Every parameter property goes through this state, not through the corridorState
            ' argument the overrides receive.
            If _corridorState Is Nothing Then
                _corridorState = CivilApplication.ActiveDocument.CorridorState
            End If
            Return _corridorState
        End Get
    End Property
    Public Property ParamsDouble() As ParamDoubleCollection
        Get
            ' Each read replaces the field with the cached state's collection, so a value given to
            ' the setter lasts only until the next read.
            _paramsDouble = MyCorridorState.ParamsDouble
            Return _paramsDouble
        End Get
        Set(ByVal Value As ParamDoubleCollection)
            _paramsDouble = Value
        End Set
    End Property
    Public Property ParamsLong() As ParamLongCollection
        Get
            _paramsLong = MyCorridorState.ParamsLong
            Return _paramsLong
        End Get
        Set(ByVal Value As ParamLongCollection)
            _paramsLong = Value
        End Set
    End Property
#End Region

#Region "Overridden Subassembly Definition Functions"
    ''' <summary>
    ''' Registers each input with its default by assigning the properties. Because the setters add
    ''' any missing entry, this creates the parameters in the collection reached through
    ''' MyCorridorState.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)

        'NOTE: ALWAYS call the base class in GetInputParameters!
        MyBase.GetInputParametersImplement(corridorState)

        Dim newParamsDouble As ParamDoubleCollection = corridorState.ParamsDouble
        Dim newParamsLong As ParamLongCollection = corridorState.ParamsLong

        'Assign the default values to the input parameters, if different from the defaults in the template
        Side = SideDefault
        InsertionPoint = InsertionPointDefault
        WallThickness = WallThicknessDefault
        WallHeight = WallHeightDefault
        WallBackSlope = WallBackSlopeDefault
        BackFillClearance = BackFillClearanceDefault
        FootingCover = FootingCoverDefault
        FootingWidth = FootingWidthDefault
        FootingDepth = FootingDepthDefault
        ToeWidth = ToeWidthDefault
        KeyDepth = KeyDepthDefault
        KeyWidth = KeyWidthDefault

    End Sub

    Protected Overrides Sub GetOutputParametersImplement(ByVal corridorState As CorridorState)

        'NOTE: ALWAYS call the base class in GetOutputParameters!
        MyBase.GetOutputParametersImplement(corridorState)

        ' WallBackSlope is declared as an output here with its default, and DrawImplement writes
        ' the value it drew with at the end.
        Dim newParamsDouble As ParamDoubleCollection = corridorState.ParamsDouble

        'Output Parameters and their default display names
        Dim paramWallBackSlope As ParamDouble = newParamsDouble.Add("WallBackSlope", WallBackSlopeDefault)
        paramWallBackSlope.DisplayName = "Wall Back Slope"
        If paramWallBackSlope IsNot Nothing Then paramWallBackSlope.Access = ParamAccessType.Output

    End Sub

    ''' <summary>
    ''' The name WallTopElevation must match the one DrawImplement looks up in
    ''' ParamsElevationTarget, or the target is never found and the height falls back to the
    ''' properties.
    ''' </summary>
    Protected Overrides Sub GetLogicalNamesImplement(ByVal corridorState As CorridorState)

        Dim newParamsLong As ParamLongCollection = corridorState.ParamsLong

        'Logical Names and their default display names
        Dim paramWallTopElevation As ParamLong = newParamsLong.Add("WallTopElevation", ParamLogicalNameType.ElevationTarget)
        paramWallTopElevation.DisplayName = "Top of Wall Profile"

    End Sub

    ''' <summary>
    ''' Reads all inputs, settles the wall height, adds fourteen points and fourteen links in one
    ''' loop for the chosen layout, and then adds the shape and the output value. Offsets are
    ''' relative to the insertion point and are multiplied by dirMult. Elevations are relative to
    ''' the origin's elevation.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)

        Dim newParamsLong As ParamLongCollection = corridorState.ParamsLong
        Dim newParamsDouble As ParamDoubleCollection = corridorState.ParamsDouble

        'Variables for geometry
        Dim lSide As Long = Me.Side
        ' Each property read goes back to the parameter collection, so the values are captured
        ' once here and the geometry works only from these locals.
        Dim lInsertionPoint As Long = Me.InsertionPoint
        Dim dWallThickness As Double = Me.WallThickness
        Dim dWallHeight As Double = Me.WallHeight
        Dim dWallBackSlope As Double = Me.WallBackSlope
        Dim dBackfillClearance As Double = Me.BackFillClearance
        Dim dFootingCover As Double = Me.FootingCover
        Dim dFootingWidth As Double = Me.FootingWidth
        Dim dFootingDepth As Double = Me.FootingDepth
        Dim dToeWidth As Double = Me.ToeWidth
        Dim dKeyDepth As Double = Me.KeyDepth
        Dim dKeyWidth As Double = Me.KeyWidth

        Dim wallLength As Double = 0
        ' Side 1 sets this to -1 so the section mirrors about the origin's vertical while
        ' elevations stay unchanged.
        Dim dirMult As Double = 1
        Dim dMakeNonVertical As Double = MakeNonVertical

        'points to draw out
        Dim myPointCollection As PointCollection = corridorState.Points
        Dim pFrontTop As Point = Nothing
        Dim pWallTop As Point = Nothing
        Dim pBackOfTop As Point = Nothing
        Dim pSlopeOfBack As Point = Nothing
        Dim pFrontSlope As Point = Nothing
        Dim pFrontConnector As Point = Nothing
        Dim pToe As Point = Nothing
        Dim pFShoulder As Point = Nothing
        Dim pKeyTop As Point = Nothing
        Dim pKeyDatum As Point = Nothing
        Dim pHeelDatum As Point = Nothing
        Dim pFDatum As Point = Nothing
        Dim pFrontFooting As Point = Nothing
        Dim pFrontBase As Point = Nothing

        'links to draw out
        Dim myLinkCollection As LinkCollection = corridorState.Links

        'list of shape links
        Dim LinkList As List(Of Link) = New List(Of Link)

        Dim CorridorAlignmentId As ObjectId = Nothing

        'Get the Current Transaction Manager
        Dim myTransactionManager As TransactionManager = HostApplicationServices.WorkingDatabase.TransactionManager

        'Access the input target parameters
        Dim myElevationTargetCollection As ParamElevationTargetCollection = corridorState.ParamsElevationTarget

        ' Filled by GetAlignmentAndOrigin with the point whose elevation is compared against the
        ' target below.
        Dim originPointInMem As New Autodesk.Civil.DatabaseServices.PointInMem

        'Routine Code
        If lSide = 1 Then dirMult = -1
        'Determine Wall Height
        If corridorState.Mode <> CorridorMode.Layout Then
            ' Any exception in this block, such as failing to get the alignment or origin, lands
            ' in the outer Catch, which uses the property height instead of the target.
            Try
                'get alignment and alignment origin
                FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, CorridorAlignmentId, originPointInMem)
                Dim wallTopTarget As SlopeElevationTarget
                Dim bUseProfile As Boolean = False
                Dim targetElevation As Double = 0.0

                ' bUseProfile becomes True only if both the lookup and GetElevation succeed at the
                ' current station. A missing or unset target leaves it False.
                Try
                    'get the wall elevation
                    wallTopTarget = myElevationTargetCollection.Value("WallTopElevation")
                    targetElevation = wallTopTarget.GetElevation(CorridorAlignmentId, corridorState.CurrentStation)
                    bUseProfile = True
                Catch ex As Exception
                    'profile is not set use default parameters
                End Try
                If bUseProfile = True Then
                    ' In layout 0 the target is the wall top. For example, a target of 105 and an
                    ' origin of 100 give 5, and adding the 2 cover later makes 7, so pWallTop
                    ' lands at 7 - 2 = 5 above the origin, exactly at the target.
                    If lInsertionPoint = 0 Then
                        'see if the wall top elevation is higher than the connection point
                        If targetElevation > originPointInMem.Elevation Then
                            dWallHeight = targetElevation - originPointInMem.Elevation
                        Else
                            ' The warning is recorded and the method returns before any point is
                            ' added, so this station gets no geometry and no output value.
                            FDOTSAUtilities.RecordWarning(corridorState, CType(-2147221484, CorridorError), " Top of wall is lower than face of wall connector ", corridorState.CurrentSubassemblyName)
                            Exit Sub
                        End If
                    Else
                        'see if the connection point is higher than the wall elevation
                        If originPointInMem.Elevation > targetElevation Then
                            ' In the other layout the target ends up at the front-face point
                            ' pSlopeOfBack. For example, an origin of 100 and a target of 94 give
                            ' 6, and adding the 2 cover makes 8, so pSlopeOfBack sits 6 below the
                            ' origin at 94 and the footing top sits at 92.
                            dWallHeight = originPointInMem.Elevation - targetElevation
                        Else
                            ' Same early return as above: nothing is drawn when the origin is not
                            ' above the target.
                            FDOTSAUtilities.RecordWarning(corridorState, CType(-2147221484, CorridorError), " Top of wall is lower than face of wall connector ", corridorState.CurrentSubassemblyName)
                            Exit Sub
                        End If
                    End If
                Else
                    'profile is not set use default parameters
                    dWallHeight = Me.WallHeight - dFootingCover
                End If

            Catch
                'profile is not set use default parameters

                dWallHeight = Me.WallHeight - dFootingCover

            End Try
        Else
            ' Layout mode never reads the target. Subtracting the cover here pairs with the += in
            ' both layouts, so the drawn height equals WallHeight (8 by default).
            dWallHeight = Me.WallHeight - dFootingCover
        End If

        ' Origin on the front face. With the defaults (height 8, cover 2, thickness 0.5), the
        ' front face runs from footing top at -2 up to the wall top at 6, and the footing spans
        ' offsets -0.5 to 3.0.
        If lInsertionPoint = 0 Then

            'modify wall height by footing cover
            dWallHeight += dFootingCover
            'correct for wall thickness and back slope
            wallLength = dWallThickness + dWallHeight * dWallBackSlope

            'Add the Points
            pFrontTop = myPointCollection.Add(0 * dirMult, 0, CodesSpecific.Codes.RWFront.Code)
            ' The wall top is H - cover above the origin because the origin sits cover above the
            ' footing top.
            pWallTop = myPointCollection.Add(pFrontTop.Offset, dWallHeight - dFootingCover, CodesSpecific.Codes.RWTop.Code)
            pBackOfTop = myPointCollection.Add(dWallThickness * dirMult, pWallTop.Elevation, CodesSpecific.Codes.RWBack.Code)
            ' The hinge lies on the sloped back face, clearance below the top. With the defaults
            ' it is at offset 0.5 + 0.33 × 0.06 = 0.5198 and elevation 6 - 0.33 = 5.67.
            pSlopeOfBack = myPointCollection.Add((dWallThickness + dBackfillClearance * dWallBackSlope) * dirMult, pBackOfTop.Elevation - dBackfillClearance, CodesSpecific.Codes.RWHinge.Code)
            ' Foot of the back face on the footing top. wallLength = 0.5 + 8 × 0.06 = 0.98, so the
            ' back face gains 0.06 of run per unit of the full height H.
            pFrontSlope = myPointCollection.Add(wallLength * dirMult, -dFootingCover, String.Empty)
            ' Heel end at FootingWidth - ToeWidth = 3.0. Together with the toe tip at -ToeWidth,
            ' this makes the footing exactly FootingWidth long.
            pFrontConnector = myPointCollection.Add((dFootingWidth - dToeWidth) * dirMult, pFrontSlope.Elevation, String.Empty)
            pToe = myPointCollection.Add(pFrontConnector.Offset, pFrontConnector.Elevation - dFootingDepth, String.Empty)
            ' The key occupies offsets 0 to KeyWidth, under the front face, from the footing
            ' bottom (-2.67) down to -3.17 with the defaults.
            pFShoulder = myPointCollection.Add(dKeyWidth * dirMult, pToe.Elevation, String.Empty)
            pKeyTop = myPointCollection.Add(dKeyWidth * dirMult, pFShoulder.Elevation - dKeyDepth, String.Empty)
            pKeyDatum = myPointCollection.Add(0 * dirMult, pKeyTop.Elevation, String.Empty)
            pHeelDatum = myPointCollection.Add(0 * dirMult, pFShoulder.Elevation, String.Empty)
            pFDatum = myPointCollection.Add(-dToeWidth * dirMult, pHeelDatum.Elevation, String.Empty)
            pFrontFooting = myPointCollection.Add(pFDatum.Offset, pFrontSlope.Elevation, String.Empty)
            pFrontBase = myPointCollection.Add(0 * dirMult, pFrontFooting.Elevation, String.Empty)

            'Add the Links for the Top line.
            'Top
            LinkList.Add(myLinkCollection.Add(pFrontTop, pWallTop, FDOTSAUtilities.FormatCodes(CodesSpecific.Codes.Top.Code & "," & CodesSpecific.Codes.RWTop.Code, ",")))
            LinkList.Add(myLinkCollection.Add(pWallTop, pBackOfTop, FDOTSAUtilities.FormatCodes(CodesSpecific.Codes.Top.Code & "," & CodesSpecific.Codes.RWTop.Code, ",")))
            LinkList.Add(myLinkCollection.Add(pBackOfTop, pSlopeOfBack, FDOTSAUtilities.FormatCodes(CodesSpecific.Codes.Top.Code & "," & CodesSpecific.Codes.RWTop.Code, ",")))
            ' The links follow the points in order, and the last one returns to pFrontTop, closing
            ' the loop that the shape needs. The three top links carry Top and RWTop, and the
            ' footing-bottom segments carry Datum.
            LinkList.Add(myLinkCollection.Add(pSlopeOfBack, pFrontSlope, String.Empty))
            LinkList.Add(myLinkCollection.Add(pFrontSlope, pFrontConnector, String.Empty))
            LinkList.Add(myLinkCollection.Add(pFrontConnector, pToe, String.Empty))
            LinkList.Add(myLinkCollection.Add(pToe, pFShoulder, CodesSpecific.Codes.Datum.Code))
            LinkList.Add(myLinkCollection.Add(pFShoulder, pKeyTop, String.Empty))
            LinkList.Add(myLinkCollection.Add(pKeyTop, pKeyDatum, CodesSpecific.Codes.Datum.Code))
            LinkList.Add(myLinkCollection.Add(pKeyDatum, pHeelDatum, String.Empty))
            LinkList.Add(myLinkCollection.Add(pHeelDatum, pFDatum, CodesSpecific.Codes.Datum.Code))
            LinkList.Add(myLinkCollection.Add(pFDatum, pFrontFooting, String.Empty))
            LinkList.Add(myLinkCollection.Add(pFrontFooting, pFrontBase, String.Empty))
            LinkList.Add(myLinkCollection.Add(pFrontBase, pFrontTop, String.Empty))

        Else

            'modify wall height by footing cover
            dWallHeight += dFootingCover
            'correct for wall thickness and back slope
            wallLength = dWallThickness + dWallHeight * dWallBackSlope

            'Add the Points
            pFrontTop = myPointCollection.Add(0 * dirMult, 0, CodesSpecific.Codes.RWHinge.Code)
            ' Origin at the hinge. The back-of-top point is clearance above it and clearance ×
            ' slope behind it: (0.0198, 0.33) with the defaults. The wall top is a further
            ' WallThickness out, at 0.5198.
            pBackOfTop = myPointCollection.Add(dBackfillClearance * dWallBackSlope * dirMult, dBackfillClearance, CodesSpecific.Codes.RWBack.Code)
            pWallTop = myPointCollection.Add((dBackfillClearance * dWallBackSlope + dWallThickness) * dirMult, pBackOfTop.Elevation, CodesSpecific.Codes.RWTop.Code)
            ' The front face drops vertically from the wall top. This point is H - cover below the
            ' origin (-6 by default), and the footing top is at -H (-8).
            pSlopeOfBack = myPointCollection.Add(pWallTop.Offset, -(dWallHeight - dFootingCover), CodesSpecific.Codes.RWFront.Code)
            pFrontConnector = myPointCollection.Add(pWallTop.Offset, -dWallHeight, String.Empty)
            ' Here the toe projects forward past the front face by ToeWidth, to 1.0198 with the
            ' defaults.
            pFrontSlope = myPointCollection.Add((dBackfillClearance * dWallBackSlope + dWallThickness + dToeWidth) * dirMult, pFrontConnector.Elevation, String.Empty)
            pToe = myPointCollection.Add(pFrontSlope.Offset, pFrontConnector.Elevation - dFootingDepth, String.Empty)
            pFShoulder = myPointCollection.Add(pFrontConnector.Offset, pToe.Elevation, String.Empty)
            ' The key sits under the front face, spanning KeyWidth back from it (0.5198 to 0.0198)
            ' and KeyDepth below the footing bottom.
            pKeyTop = myPointCollection.Add(pFrontConnector.Offset, pFShoulder.Elevation - dKeyDepth, String.Empty)
            pKeyDatum = myPointCollection.Add((dBackfillClearance * dWallBackSlope + dWallThickness - dKeyWidth) * dirMult, pKeyTop.Elevation, String.Empty)
            pHeelDatum = myPointCollection.Add(pKeyDatum.Offset, pFShoulder.Elevation, String.Empty)
            ' Heel end, kept FootingWidth from the toe tip. With the defaults, -(7.67 × 0.06 +
            ' (3.5 - 1.48)) = -2.4802, and 1.0198 - (-2.4802) = 3.5.
            pFDatum = myPointCollection.Add(-((dWallHeight - dBackfillClearance) * dWallBackSlope + (dFootingWidth - (wallLength + dToeWidth))) * dirMult, pHeelDatum.Elevation, String.Empty)
            pFrontFooting = myPointCollection.Add(pFDatum.Offset, pFrontConnector.Elevation, String.Empty)
            ' Foot of the back face, (H - clearance) × slope behind the origin: -7.67 × 0.06 =
            ' -0.4602 with the defaults. The closing link runs from here up to the hinge origin.
            pFrontBase = myPointCollection.Add(-((dWallHeight - dBackfillClearance) * dWallBackSlope) * dirMult, pFrontConnector.Elevation, String.Empty)

            'Add the Links for the Top line.
            'Top
            LinkList.Add(myLinkCollection.Add(pFrontTop, pBackOfTop, FDOTSAUtilities.FormatCodes(CodesSpecific.Codes.Top.Code & "," & CodesSpecific.Codes.RWTop.Code, ",")))
            ' Same closed loop as layout 0. The top three links, down to the front-face point,
            ' carry Top and RWTop, the footing-bottom segments carry Datum, and the rest carry
            ' Wall.
            LinkList.Add(myLinkCollection.Add(pBackOfTop, pWallTop, FDOTSAUtilities.FormatCodes(CodesSpecific.Codes.Top.Code & "," & CodesSpecific.Codes.RWTop.Code, ",")))
            LinkList.Add(myLinkCollection.Add(pWallTop, pSlopeOfBack, FDOTSAUtilities.FormatCodes(CodesSpecific.Codes.Top.Code & "," & CodesSpecific.Codes.RWTop.Code, ",")))
            'Bottom
            LinkList.Add(myLinkCollection.Add(pSlopeOfBack, pFrontConnector, CodesSpecific.Codes.Wall.Code))
            LinkList.Add(myLinkCollection.Add(pFrontConnector, pFrontSlope, CodesSpecific.Codes.Wall.Code))
            LinkList.Add(myLinkCollection.Add(pFrontSlope, pToe, CodesSpecific.Codes.Wall.Code))
            LinkList.Add(myLinkCollection.Add(pToe, pFShoulder, CodesSpecific.Codes.Datum.Code))
            LinkList.Add(myLinkCollection.Add(pFShoulder, pKeyTop, CodesSpecific.Codes.Wall.Code))
            LinkList.Add(myLinkCollection.Add(pKeyTop, pKeyDatum, CodesSpecific.Codes.Datum.Code))
            LinkList.Add(myLinkCollection.Add(pKeyDatum, pHeelDatum, CodesSpecific.Codes.Wall.Code))
            LinkList.Add(myLinkCollection.Add(pHeelDatum, pFDatum, CodesSpecific.Codes.Datum.Code))
            LinkList.Add(myLinkCollection.Add(pFDatum, pFrontFooting, CodesSpecific.Codes.Wall.Code))
            LinkList.Add(myLinkCollection.Add(pFrontFooting, pFrontBase, CodesSpecific.Codes.Wall.Code))
            LinkList.Add(myLinkCollection.Add(pFrontBase, pFrontTop, CodesSpecific.Codes.Wall.Code))

        End If

        'Add the corridor surface shape
        Dim myShapeCollection As ShapeCollection = corridorState.Shapes
        ' All fourteen links, in loop order, form the single RWall shape. Afterwards the slope
        ' actually used is written as the WallBackSlope output.
        myShapeCollection.Add(LinkList.ToArray(), CodesSpecific.Codes.RWall.Code)

        'Set the output parameters
        newParamsDouble.Add("WallBackSlope", dWallBackSlope)

    End Sub

#End Region

End Class
