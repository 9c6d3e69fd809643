' Builds a cross-section of a curb, with an optional base layer beneath it, for an AutoCAD Civil
' 3D corridor subassembly. The host calls GetInputParametersImplement to register every parameter
' with its starting value. DrawImplement reads those values back and lays out points, links and
' shapes. GetOutputParametersImplement then publishes the adjacent lane slope as a read-only
' result. The parameter properties share one CorridorState, taken from the active document on
' first use, so each get re-reads its collection and each set writes back into it. The geometry is
' built step by step from fixed dimensions, mirrored by Side and tilted by the adjacent lane
' slope; in non-preview modes that slope can be replaced by a superelevation value taken from the
' alignment.
Imports System.Math

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime

Imports PELTELINSubAssemblyUtilities
Imports PELTELINSubAssemblyUtilities.CodesSpecific

Imports DBG = PELTELINSubAssemblyUtilities.Debugging

''' <summary>
''' Subassembly whose work is done in the three overridden SATemplate hooks. The many properties
''' wrap every parameter read and write so that a failure falls back to a default instead of
''' throwing.
''' </summary>
Public Class DallaVikTypeRA
    Inherits SATemplate

    'defaults
    Const SideDefault As Integer = 0
    ''' <summary>
    ''' Numeric defaults used when a parameter is missing or cannot be stored; BaseDepthDefault and
    ''' BaseExtensionDefault are also the values registered for new parameters.
    ''' </summary>
    Const AdjacentLaneSlopeDefault As Double = 0.0
    Const InsertionPointDefault As Integer = 0
    Const BaseDepthDefault As Double = 0.667
    Const BaseExtensionDefault As Double = 0.333
    Const SuperElevationTypeDefault As Integer = 0
    ''' <summary>
    ''' Code defaults are instance fields filled from the Codes tables when the object is built. The
    ''' inside and outside curb bottom points both default to the same BottomCurb code, so the two
    ''' can only be told apart if one is changed.
    ''' </summary>
    Dim CodePointCurbLipDefault As String = Codes.Flange.Code
    Dim CodePointCurbFlowlineGutterDefault As String = Codes.Flowline_Gutter.Code
    Dim CodePointCurbFaceDefault As String = Codes.Face_Curb.Code
    Dim CodePointCurbBackDefault As String = Codes.BackCurb.Code
    Dim CodePointCurbInsideBottomDefault As String = Codes.BottomCurb.Code
    Dim CodePointCurbOutsideBottomDefault As String = Codes.BottomCurb.Code
    Dim CodePointBaseInsideBottomDefault As String = Codes.Base_Inside.Code
    Dim CodePointBaseOutsideBottomDefault As String = Codes.Base_Outside.Code
    Dim CodeLinkCurbTopDefault As String = Codes.TopCurb.Code
    Dim CodeLinkDatumDefault As String = Codes.Datum.Code
    Dim CodeShapeCurbDefault As String = Codes.Curb.Code
    Dim CodeShapeBaseDefault As String = Codes.Base.Code

    ''' <summary>
    ''' The backing fields only cache the last value read or written, because every getter reloads
    ''' its value from the parameter collections before returning it.
    ''' </summary>
    Private _side As Long
    Private _insertionPoint As Long
    Private _baseDepth As Double
    Private _baseExtension As Double
    Private _adjacentLaneSlope As Double
    Private _superElevationType As Long
    ''' <summary>
    ''' Set on first access by MyCorridorState and then kept for the life of this object.
    ''' </summary>
    Private _corridorState As CorridorState

    Private _paramsLong As ParamLongCollection
    Private _paramsDouble As ParamDoubleCollection
    Private _paramsString As ParamStringCollection

    ''' <summary>
    ''' This field backs the CodePointCurbLip property, despite its name.
    ''' </summary>
    Private _codePointCurbFlange As String
    Private _codePointCurbFlowlineGutter As String
    Private _codePointCurbFace As String
    Private _codePointCurbBack As String
    Private _codePointCurbInsideBottom As String
    Private _codePointCurbOutsideBottom As String
    Private _codePointBaseInsideBottom As String
    Private _codePointBaseOutsideBottom As String
    Private _codeLinkCurbTop As String
    Private _codeLinkDatum As String
    Private _codeShapeCurb As String
    Private _codeShapeBase As String

    'properties of input parameters
    Public Property Side As Long
        Get
            ' Any failed read, such as a missing key, yields 0. DrawImplement treats 0, like every
            ' value other than 1, as the unmirrored side.
            Try
                _side = ParamsLong.Value("Side")
            Catch ex As Exception
                _side = 0
            End Try
            Return _side
        End Get
        Set(ByVal value As Long)
            ' Writes through to the collection so later reads see the new value. If Add throws, 0
            ' is stored in the collection while the backing field still takes the requested value.
            Try
                ParamsLong.Add("Side", value)
            Catch ex As Exception
                ParamsLong.Add("Side", 0)
            End Try
            _side = value
        End Set
    End Property
    Public Property InsertionPoint As Long
        Get
            Try
                ' A missing key gives 0, which selects the layout that starts at the curb lip; any
                ' non-zero value selects the layout that starts at the back of curb.
                _insertionPoint = ParamsLong.Value("InsertionPoint")
            Catch ex As Exception
                _insertionPoint = 0
            End Try
            Return _insertionPoint
        End Get
        Set(ByVal value As Long)
            Try
                ParamsLong.Add("InsertionPoint", value)
            Catch ex As Exception
                ParamsLong.Add("InsertionPoint", 0)
            End Try
            _insertionPoint = value
        End Set
    End Property
    Public Property BaseDepth As Double
        Get
            Try
                ' Falls back to BaseDepthDefault. A depth of 0 or less later suppresses the base
                ' points, links and shape entirely.
                _baseDepth = ParamsDouble.Value("BaseDepth")
            Catch ex As Exception
                _baseDepth = BaseDepthDefault
            End Try
            Return _baseDepth
        End Get
        Set(ByVal value As Double)
            Try
                ParamsDouble.Add("BaseDepth", value)
            Catch ex As Exception
                ParamsDouble.Add("BaseDepth", BaseDepthDefault)
            End Try
            _baseDepth = value
        End Set
    End Property
    Public Property BaseExtension As Double
        Get
            Try
                ' Length, measured along the adjacent lane slope, by which the base runs past the
                ' curb bottom; falls back to BaseExtensionDefault.
                _baseExtension = ParamsDouble.Value("BaseExtension")
            Catch ex As Exception
                _baseExtension = BaseExtensionDefault
            End Try
            Return _baseExtension
        End Get
        Set(ByVal value As Double)
            Try
                ParamsDouble.Add("BaseExtension", value)
            Catch ex As Exception
                ParamsDouble.Add("BaseExtension", BaseExtensionDefault)
            End Try
            _baseExtension = value
        End Set
    End Property
    Public Property AdjacentLaneSlope As Double
        Get
            Try
                ' Stored under the shorter key AdjLaneSlope, which every reader and writer in this
                ' class uses. The value is a rise-over-run ratio, because
                ' CalculatePointBySlopeAndLength takes its arc tangent directly.
                _adjacentLaneSlope = ParamsDouble.Value("AdjLaneSlope")
            Catch ex As Exception
                _adjacentLaneSlope = AdjacentLaneSlopeDefault
            End Try
            Return _adjacentLaneSlope
        End Get
        Set(ByVal value As Double)
            Try
                ParamsDouble.Add("AdjLaneSlope", value)
            Catch ex As Exception
                ParamsDouble.Add("AdjLaneSlope", AdjacentLaneSlopeDefault)
            End Try
            _adjacentLaneSlope = value
        End Set
    End Property
    Public Property SuperElevationType As Long
        Get
            Try
                ' 0 means the input slope is used as it is; any other value asks the alignment for
                ' a superelevation slope in DrawImplement.
                _superElevationType = ParamsLong.Value("SuperElevationType")
            Catch ex As Exception
                _superElevationType = 0
            End Try
            Return _superElevationType
        End Get
        Set(ByVal value As Long)
            Try
                ParamsLong.Add("SuperElevationType", value)
            Catch ex As Exception
                ParamsLong.Add("SuperElevationType", 0)
            End Try
            _superElevationType = value
        End Set
    End Property
    Public ReadOnly Property MyCorridorState As CorridorState
        Get
            ' Cached from the active Civil document on first access, so this instance keeps that
            ' corridor state even if another document later becomes active.
            If _corridorState Is Nothing Then
                _corridorState = CivilApplication.ActiveDocument.CorridorState
            End If
            Return _corridorState
        End Get
    End Property
    Public Property ParamsLong As ParamLongCollection
        Get
            ' The getter always fetches again from MyCorridorState, so a collection given to the
            ' setter, as GetInputParametersImplement does, is replaced by the cached state's
            ' collection on the next read.
            _paramsLong = MyCorridorState.ParamsLong
            Return _paramsLong
        End Get
        Set(ByVal value As ParamLongCollection)
            _paramsLong = value
        End Set
    End Property
    Public Property ParamsDouble As ParamDoubleCollection
        Get
            _paramsDouble = MyCorridorState.ParamsDouble
            Return _paramsDouble
        End Get
        Set(ByVal value As ParamDoubleCollection)
            _paramsDouble = value
        End Set
    End Property
    Public Property ParamsString As ParamStringCollection
        Get
            _paramsString = MyCorridorState.ParamsString
            Return _paramsString
        End Get
        Set(ByVal value As ParamStringCollection)
            _paramsString = value
        End Set
    End Property

    '---------new properties for points code-----------
    Public Property CodePointCurbLip As String
        Get
            Try
                ' Follows the same fallback pattern as the numeric properties: a missing key or
                ' failed read returns the default code from the Codes table, and a failed write
                ' stores that default instead.
                _codePointCurbFlange = ParamsString.Value("CodePointCurbLip")
            Catch ex As Exception
                _codePointCurbFlange = CodePointCurbLipDefault
            End Try
            Return _codePointCurbFlange
        End Get
        Set(ByVal value As String)
            Try
                ParamsString.Add("CodePointCurbLip", value)
            Catch ex As Exception
                ParamsString.Add("CodePointCurbLip", CodePointCurbLipDefault)
            End Try
            _codePointCurbFlange = value
        End Set
    End Property
    Public Property CodePointCurbFlowlineGutter As String
        Get
            Try
                _codePointCurbFlowlineGutter = ParamsString.Value("CodePointCurbFlowlineGutter")
            Catch ex As Exception
                _codePointCurbFlowlineGutter = CodePointCurbFlowlineGutterDefault
            End Try
            Return _codePointCurbFlowlineGutter
        End Get
        Set(ByVal value As String)
            Try
                ParamsString.Add("CodePointCurbFlowlineGutter", value)
            Catch ex As Exception
                ParamsString.Add("CodePointCurbFlowlineGutter", CodePointCurbFlowlineGutterDefault)
            End Try
            _codePointCurbFlowlineGutter = value
        End Set
    End Property
    Public Property CodePointCurbFace As String
        Get
            Try
                _codePointCurbFace = ParamsString.Value("CodePointCurbFace")
            Catch ex As Exception
                _codePointCurbFace = CodePointCurbFaceDefault
            End Try
            Return _codePointCurbFace
        End Get
        Set(ByVal value As String)
            Try
                ParamsString.Add("CodePointCurbFace", value)
            Catch ex As Exception
                ParamsString.Add("CodePointCurbFace", CodePointCurbFaceDefault)
            End Try
            _codePointCurbFace = value
        End Set
    End Property
    Public Property CodePointCurbBack As String
        Get
            Try
                _codePointCurbBack = ParamsString.Value("CodePointCurbBack")
            Catch ex As Exception
                _codePointCurbBack = CodePointCurbBackDefault
            End Try
            Return _codePointCurbBack
        End Get
        Set(ByVal value As String)
            Try
                ParamsString.Add("CodePointCurbBack", value)
            Catch ex As Exception
                ParamsString.Add("CodePointCurbBack", CodePointCurbBackDefault)
            End Try
            _codePointCurbBack = value
        End Set
    End Property
    Public Property CodePointCurbInsideBottom As String
        Get
            Try
                _codePointCurbInsideBottom = ParamsString.Value("CodePointCurbInsideBottom")
            Catch ex As Exception
                _codePointCurbInsideBottom = CodePointCurbInsideBottomDefault
            End Try
            Return _codePointCurbInsideBottom
        End Get
        Set(ByVal value As String)
            Try
                ParamsString.Add("CodePointCurbInsideBottom", value)
            Catch ex As Exception
                ParamsString.Add("CodePointCurbInsideBottom", CodePointCurbInsideBottomDefault)
            End Try
            _codePointCurbInsideBottom = value
        End Set
    End Property
    Public Property CodePointCurbOutsideBottom As String
        Get
            Try
                _codePointCurbOutsideBottom = ParamsString.Value("CodePointCurbOutsideBottom")
            Catch ex As Exception
                _codePointCurbOutsideBottom = CodePointCurbOutsideBottomDefault
            End Try
            Return _codePointCurbOutsideBottom
        End Get
        Set(ByVal value As String)
            Try
                ParamsString.Add("CodePointCurbOutsideBottom", value)
            Catch ex As Exception
                ParamsString.Add("CodePointCurbOutsideBottom", CodePointCurbOutsideBottomDefault)
            End Try
            _codePointCurbOutsideBottom = value
        End Set
    End Property
    Public Property CodePointBaseInsideBottom As String
        Get
            Try
                _codePointBaseInsideBottom = ParamsString.Value("CodePointBaseInsideBottom")
            Catch ex As Exception
                _codePointBaseInsideBottom = CodePointBaseInsideBottomDefault
            End Try
            Return _codePointBaseInsideBottom
        End Get
        Set(ByVal value As String)
            Try
                ParamsString.Add("CodePointBaseInsideBottom", value)
            Catch ex As Exception
                ParamsString.Add("CodePointBaseInsideBottom", CodePointBaseInsideBottomDefault)
            End Try
            _codePointBaseInsideBottom = value
        End Set
    End Property
    Public Property CodePointBaseOutsideBottom As String
        Get
            Try
                _codePointBaseOutsideBottom = ParamsString.Value("CodePointBaseOutsideBottom")
            Catch ex As Exception
                _codePointBaseOutsideBottom = CodePointBaseOutsideBottomDefault
            End Try
            Return _codePointBaseOutsideBottom
        End Get
        Set(ByVal value As String)
            Try
                ParamsString.Add("CodePointBaseOutsideBottom", value)
            Catch ex As Exception
                ParamsString.Add("CodePointBaseOutsideBottom", CodePointBaseOutsideBottomDefault)
            End Try
            _codePointBaseOutsideBottom = value
        End Set
    End Property

    ''' <summary>
    ''' CodeLinkCurbTop tags the three top links of the curb. CodeLinkDatum tags the curb's bottom
    ''' link and the base extension link.
    ''' </summary>
    Public Property CodeLinkCurbTop As String
        Get
            Try
                _codeLinkCurbTop = ParamsString.Value("CodeLinkCurbTop")
            Catch ex As Exception
                _codeLinkCurbTop = CodeLinkCurbTopDefault
            End Try
            Return _codeLinkCurbTop
        End Get
        Set(ByVal value As String)
            Try
                ParamsString.Add("CodeLinkCurbTop", value)
            Catch ex As Exception
                ParamsString.Add("CodeLinkCurbTop", CodeLinkCurbTopDefault)
            End Try
            _codeLinkCurbTop = value
        End Set
    End Property
    Public Property CodeLinkDatum As String
        Get
            Try
                _codeLinkDatum = ParamsString.Value("CodeLinkDatum")
            Catch ex As Exception
                _codeLinkDatum = CodeLinkDatumDefault
            End Try
            Return _codeLinkDatum
        End Get
        Set(ByVal value As String)
            Try
                ParamsString.Add("CodeLinkDatum", value)
            Catch ex As Exception
                ParamsString.Add("CodeLinkDatum", CodeLinkDatumDefault)
            End Try
            _codeLinkDatum = value
        End Set
    End Property
    ''' <summary>
    ''' Shape codes are handed to the shape collection as they are, unlike the point and link codes,
    ''' which pass through FDOTSAUtilities.FormatCodes with a comma separator.
    ''' </summary>
    Public Property CodeShapeCurb As String
        Get
            Try
                _codeShapeCurb = ParamsString.Value("CodeShapeCurb")
            Catch ex As Exception
                _codeShapeCurb = CodeShapeCurbDefault
            End Try
            Return _codeShapeCurb
        End Get
        Set(ByVal value As String)
            Try
                ParamsString.Add("CodeShapeCurb", value)
            Catch ex As Exception
                ParamsString.Add("CodeShapeCurb", CodeShapeCurbDefault)
            End Try
            _codeShapeCurb = value
        End Set
    End Property
    Public Property CodeShapeBase As String
        Get
            Try
                _codeShapeBase = ParamsString.Value("CodeShapeBase")
            Catch ex As Exception
                _codeShapeBase = CodeShapeBaseDefault
            End Try
            Return _codeShapeBase
        End Get
        Set(ByVal value As String)
            Try
                ParamsString.Add("CodeShapeBase", value)
            Catch ex As Exception
                ParamsString.Add("CodeShapeBase", CodeShapeBaseDefault)
            End Try
            _codeShapeBase = value
        End Set
    End Property

    ''' <summary>
    ''' Registers every parameter with its starting value. It assigns the host's collections to the
    ''' Params properties first, but each later read of those properties comes from MyCorridorState
    ''' instead. SuperElevationType is registered with the current property value, which itself
    ''' falls back to 0. Side and AdjLaneSlope are registered with literal zeros.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)
        'point this objects parameter collections at the current corridorstate collections
        ParamsLong = corridorState.ParamsLong
        ParamsDouble = corridorState.ParamsDouble
        ParamsString = corridorState.ParamsString

        ParamsLong.Add("Side", 0)
        ParamsLong.Add("InsertionPoint", InsertionPointDefault)
        ParamsLong.Add("SuperElevationType", SuperElevationType)
        ParamsDouble.Add("AdjLaneSlope", 0.0)
        ParamsDouble.Add("BaseDepth", BaseDepthDefault)
        ParamsDouble.Add("BaseExtension", BaseExtensionDefault)
        ParamsString.Add("CodePointCurbLip", CodePointCurbLipDefault)
        ParamsString.Add("CodePointCurbFlowlineGutter", CodePointCurbFlowlineGutterDefault)
        ParamsString.Add("CodePointCurbFace", CodePointCurbFaceDefault)
        ParamsString.Add("CodePointCurbBack", CodePointCurbBackDefault)
        ParamsString.Add("CodePointCurbInsideBottom", CodePointCurbInsideBottomDefault)
        ParamsString.Add("CodePointCurbOutsideBottom", CodePointCurbOutsideBottomDefault)
        ParamsString.Add("CodePointBaseInsideBottom", CodePointBaseInsideBottomDefault)
        ParamsString.Add("CodePointBaseOutsideBottom", CodePointBaseOutsideBottomDefault)
        ParamsString.Add("CodeLinkCurbTop", CodeLinkCurbTopDefault)
        ParamsString.Add("CodeLinkDatum", CodeLinkDatumDefault)
        ParamsString.Add("CodeShapeCurb", CodeShapeCurbDefault)
        ParamsString.Add("CodeShapeBase", CodeShapeBaseDefault)

    End Sub
    ''' <summary>
    ''' Runs the base class's output step first. It then adds AdjLaneSlope again with the current
    ''' property value, which after a successful superelevation lookup in DrawImplement is the
    ''' computed slope.
    ''' </summary>
    Protected Overrides Sub GetOutputParametersImplement(ByVal corridorState As CorridorState)
        MyBase.GetOutputParametersImplement(corridorState)

        '------------ Codes ------------
        Dim p As IParam
        ' Add returns the parameter object, whose display label and read-only access are then set
        ' so the slope appears as a result rather than an input.
        p = ParamsDouble.Add("AdjLaneSlope", AdjacentLaneSlope)
        p.DisplayName = "Adjacent Lane Slope"
        If p IsNot Nothing Then p.Access = ParamAccessType.ReadOnly
    End Sub

    ''' <summary>
    ''' Reads all parameters and settles the slope. It then builds six curb points and, when
    ''' BaseDepth is positive, five base points. Each set is linked into a closed loop and each loop
    ''' becomes a shape. Points must be added in this order because later points are computed from
    ''' the Offset and Elevation of earlier ones.
    ''' </summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)
        '--- Setup Working Variables ---
        Dim lngps As ParamLongCollection = corridorState.ParamsLong
        Dim dblps As ParamDoubleCollection = corridorState.ParamsDouble
        Dim strps As ParamStringCollection = corridorState.ParamsString
        Dim pts As PointCollection = corridorState.Points
        Dim lks As LinkCollection = corridorState.Links
        Dim shps As ShapeCollection = corridorState.Shapes

        ' cP holds the six curb vertices and dP the five base vertices. bCp is the rise from the
        ' inside curb bottom to the lip, and tCp is the rise from the outside bottom to the back
        ' of curb.
        Dim cP(5) As Point
        Dim dP(4) As Point
        Dim bCp As Double = 0.75
        Dim tCp As Double = 1.0

        Dim lnkCl As New List(Of Link)
        Dim shpC As Shape
        Dim lnkBl As New List(Of Link)
        Dim shpB As Shape
        ' Small horizontal nudge applied where one point sits directly above or below another, so
        ' those links are never exactly vertical; its sign follows sideMpl.
        Dim bOffset As Double = 0.001
        Dim sideMpl As Integer

        '--- Get Input Parameter Values ---
        Try
            ' Each read falls back to the same value its property would use on failure; the
            ' literals 0.667 and 0.333 below equal BaseDepthDefault and BaseExtensionDefault.
            InsertionPoint = lngps.Value("InsertionPoint")
        Catch ex As Exception
            InsertionPoint = 0
        End Try

        Try
            Side = lngps.Value("Side")
        Catch ex As Exception
            Side = 0
        End Try

        Try
            BaseDepth = dblps.Value("BaseDepth")
        Catch ex As Exception
            BaseDepth = 0.667
        End Try

        Try
            BaseExtension = dblps.Value("BaseExtension")
        Catch ex As Exception
            BaseExtension = 0.333
        End Try

        Try
            SuperElevationType = lngps.Value("SuperElevationType")
        Catch ex As Exception
            SuperElevationType = 0
        End Try

        Try
            AdjacentLaneSlope = dblps.Value("AdjLaneSlope")
        Catch ex As Exception
            AdjacentLaneSlope = 0.0
        End Try

        '-------------- Codes --------------
        Try
            ' Code reads fall back to the Codes table defaults, and each assignment also stores
            ' the code back through its property setter.
            CodePointCurbLip = strps.Value("CodePointCurbLip")
        Catch ex As Exception
            CodePointCurbLip = CodePointCurbLipDefault
        End Try

        Try
            CodePointCurbFlowlineGutter = strps.Value("CodePointCurbFlowlineGutter")
        Catch ex As Exception
            CodePointCurbFlowlineGutter = CodePointCurbFlowlineGutterDefault
        End Try

        Try
            CodePointCurbFace = strps.Value("CodePointCurbFace")
        Catch ex As Exception
            CodePointCurbFace = CodePointCurbFaceDefault
        End Try

        Try
            CodePointCurbBack = strps.Value("CodePointCurbBack")
        Catch ex As Exception
            CodePointCurbBack = CodePointCurbBackDefault
        End Try

        Try
            CodePointCurbInsideBottom = strps.Value("CodePointCurbInsideBottom")
        Catch ex As Exception
            CodePointCurbInsideBottom = CodePointCurbInsideBottomDefault
        End Try

        Try
            CodePointCurbOutsideBottom = strps.Value("CodePointCurbOutsideBottom")
        Catch ex As Exception
            CodePointCurbOutsideBottom = CodePointCurbOutsideBottomDefault
        End Try

        Try
            CodePointBaseInsideBottom = strps.Value("CodePointBaseInsideBottom")
        Catch ex As Exception
            CodePointBaseInsideBottom = CodePointBaseInsideBottomDefault
        End Try

        Try
            CodePointBaseOutsideBottom = strps.Value("CodePointBaseOutsideBottom")
        Catch ex As Exception
            CodePointBaseOutsideBottom = CodePointBaseOutsideBottomDefault
        End Try

        Try
            CodeLinkCurbTop = strps.Value("CodeLinkCurbTop")
        Catch ex As Exception
            CodeLinkCurbTop = CodeLinkCurbTopDefault
        End Try

        Try
            CodeLinkDatum = strps.Value("CodeLinkDatum")
        Catch ex As Exception
            CodeLinkDatum = CodeLinkDatumDefault
        End Try

        Try
            CodeShapeCurb = strps.Value("CodeShapeCurb")
        Catch ex As Exception
            CodeShapeCurb = CodeShapeCurbDefault
        End Try

        Try
            CodeShapeBase = strps.Value("CodeShapeBase")
        Catch ex As Exception
            CodeShapeBase = CodeShapeBaseDefault
        End Try

        '------------------------------------


        '--- PELTELIN Customization ---
        Dim db As Database = HostApplicationServices.WorkingDatabase
        ' The transaction manager of the working database is used only to open the alignment
        ' below.
        Dim tm As TransactionManager = db.TransactionManager

        '--- General ---
        If Side = 1 Then
            sideMpl = -1
        Else
            sideMpl = 1
        End If

        '--- Alignment Information Recovery ---
        Dim alignmentId As ObjectId
        ' Alignment lookups are skipped in Preview mode, so there the slope stays at the input
        ' AdjLaneSlope even when a superelevation type is set.
        If Not corridorState.Mode = CorridorMode.Preview Then
            Dim origin As New PointInMem
            FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, alignmentId, origin)
            Dim alignment As Alignment
            alignment = tm.GetObject(alignmentId, OpenMode.ForRead, False)
            If Not SuperElevationType = 0 Then
                ' If the superelevation lookup throws, the exception is discarded and the slope
                ' read from the parameters is kept.
                Try
                    AdjacentLaneSlope = FDOTSAUtilities.GetSuperElevation(corridorState, alignment, Side, SuperElevationType)
                Catch ex As Exception
                End Try
            End If
        End If

        ' The slope is negated together with every length, so the rise is the same on both sides.
        ' For example, with slope 0.02 and length 2.25, Side 0 gives a step of about (+2.2496,
        ' +0.0450). On Side 1, length -2.25 and slope -0.02 give about (-2.2496, +0.0450).
        Dim adjSlope = AdjacentLaneSlope * sideMpl

        'Define curb ptlist  
        If InsertionPoint = 0 Then
            'Curb flowline pt01
            cP(0) = pts.Add(0.0, 0.0, FDOTSAUtilities.FormatCodes(CodePointCurbLip, ","))
            'Curb bottom inside pt02
            cP(1) = pts.Add(0.0 + (-bOffset * sideMpl), -bCp, FDOTSAUtilities.FormatCodes(CodePointCurbInsideBottom, ","))
            'Curb bottom outside pt03
            Dim pnt As CurbPoint = CalculatePointBySlopeAndLength(cP(1).Offset, cP(1).Elevation, adjSlope, 2.25 * sideMpl)
            ' This branch traces the curb from the lip at the origin down to the inside bottom,
            ' across the bottom along the slope, up the back, back over the top to the face, and
            ' down to the flowline. With slope 0 and Side 0 the six points are (0,0),
            ' (-0.001,-0.75), (2.249,-0.75), (2.248,0.25), (1.498,0.1667) and (1.497,0).
            cP(2) = pts.Add(pnt.x, pnt.y, FDOTSAUtilities.FormatCodes(CodePointCurbOutsideBottom, ","))
            'Curb back pt04
            cP(3) = pts.Add(cP(2).Offset + (-bOffset * sideMpl), cP(2).Elevation + tCp, FDOTSAUtilities.FormatCodes(CodePointCurbBack, ","))
            'Curb face pt05
            pnt = CalculatePointBySlopeAndLength(cP(3).Offset, cP(3).Elevation, adjSlope, -0.75 * sideMpl)
            ' The face point is placed 0.75 back toward the lip along the slope and then dropped
            ' 0.0833. The flowline below it drops a further 0.1667, which with zero slope returns
            ' it to the lip's elevation.
            cP(4) = pts.Add(pnt.x, pnt.y - 0.0833, FDOTSAUtilities.FormatCodes(CodePointCurbFace, ","))
            'Curb flowline/gutter
            cP(5) = pts.Add(cP(4).Offset + (-bOffset * sideMpl), cP(4).Elevation - 0.1667, FDOTSAUtilities.FormatCodes(CodePointCurbFlowlineGutter, ","))
            'Datum pts        
            If BaseDepth > 0 Then
                'b0
                dP(0) = pts.Add(cP(1).Offset, cP(1).Elevation, FDOTSAUtilities.FormatCodes(Codes.Datum.Code, ","))
                'b1
                dP(1) = pts.Add(cP(2).Offset, cP(2).Elevation, FDOTSAUtilities.FormatCodes(Codes.Datum.Code, ","))
                'b2
                pnt = CalculatePointBySlopeAndLength(dP(1).Offset, dP(1).Elevation, adjSlope, BaseExtension * sideMpl) '0.333*slope
                ' dP(0) and dP(1) copy the curb's inside and outside bottom points, and dP(2)
                ' continues the bottom along the slope by BaseExtension past the outside bottom.
                ' dP(3) and dP(4) sit BaseDepth below dP(2) and dP(0). Every base point is coded
                ' with Codes.Datum.Code directly, not with an input code. With defaults, zero
                ' slope and Side 0, the base spans offsets -0.002 to 2.583 and elevations -0.75
                ' down to -1.417.
                dP(2) = pts.Add(pnt.x, pnt.y, FDOTSAUtilities.FormatCodes(Codes.Datum.Code, ","))
                'b3
                dP(3) = pts.Add(dP(2).Offset + (bOffset * sideMpl), dP(2).Elevation - BaseDepth, FDOTSAUtilities.FormatCodes(Codes.Datum.Code, ","))
                'b4
                dP(4) = pts.Add(dP(0).Offset - (bOffset * sideMpl), dP(0).Elevation - BaseDepth, FDOTSAUtilities.FormatCodes(Codes.Datum.Code, ","))
            End If

            'Curb Link list
            lnkCl.Add(lks.Add(cP(0), cP(1), ""))
            ' Links follow point order, closing the loop from cP(0) through cP(5) and back to
            ' cP(0), as the shape requires. The bottom link carries CodeLinkDatum and the three
            ' top links carry CodeLinkCurbTop; the two near-vertical sides have no code.
            lnkCl.Add(lks.Add(cP(1), cP(2), FDOTSAUtilities.FormatCodes(CodeLinkDatum, ",")))
            lnkCl.Add(lks.Add(cP(2), cP(3), ""))
            lnkCl.Add(lks.Add(cP(3), cP(4), FDOTSAUtilities.FormatCodes(CodeLinkCurbTop, ",")))
            lnkCl.Add(lks.Add(cP(4), cP(5), FDOTSAUtilities.FormatCodes(CodeLinkCurbTop, ",")))
            lnkCl.Add(lks.Add(cP(5), cP(0), FDOTSAUtilities.FormatCodes(CodeLinkCurbTop, ",")))
        Else
            'Curb back pt01
            cP(0) = pts.Add(0.0, 0.0, FDOTSAUtilities.FormatCodes(CodePointCurbBack, ","))
            'Curb bottom outside pt02
            cP(1) = pts.Add(cP(0).Offset - (bOffset * sideMpl), cP(0).Elevation - tCp, FDOTSAUtilities.FormatCodes(CodePointCurbOutsideBottom, ","))
            'Curb bottom inside pt03
            Dim pnt = CalculatePointBySlopeAndLength(cP(1).Offset, cP(1).Elevation, adjSlope, 2.25 * sideMpl)
            ' Any non-zero InsertionPoint instead starts at the back of curb and traces down the
            ' back, across the bottom along the slope, up to the lip, back along the top to the
            ' flowline, and up to the face. With slope 0 and Side 0 the points are (0,0),
            ' (-0.001,-1), (2.249,-1), (2.248,-0.25), (0.749,-0.25) and (0.748,-0.0833).
            cP(2) = pts.Add(pnt.x, pnt.y, FDOTSAUtilities.FormatCodes(CodePointCurbInsideBottom, ","))
            'Curb flange pt04
            cP(3) = pts.Add(cP(2).Offset - (bOffset * sideMpl), cP(2).Elevation + bCp, FDOTSAUtilities.FormatCodes(CodePointCurbLip, ","))
            'Curb flowline/gutter pt05
            pnt = CalculatePointBySlopeAndLength(cP(3).Offset, cP(3).Elevation, adjSlope, -(1.5 - bOffset) * sideMpl)
            ' The top step runs 1.499 back toward the origin along the slope; its negative sign
            ' turns it against the direction of the bottom step.
            cP(4) = pts.Add(pnt.x, pnt.y, FDOTSAUtilities.FormatCodes(CodePointCurbFlowlineGutter, ","))
            'Curb face pt06
            cP(5) = pts.Add(cP(4).Offset - (bOffset * sideMpl), cP(4).Elevation + 0.1667, FDOTSAUtilities.FormatCodes(CodePointCurbFace, ","))
            'Datum pts        
            If BaseDepth > 0 Then
                'b0
                dP(0) = pts.Add(cP(2).Offset, cP(2).Elevation, FDOTSAUtilities.FormatCodes(Codes.Datum.Code, ","))
                'b1
                dP(1) = pts.Add(cP(1).Offset, cP(1).Elevation, FDOTSAUtilities.FormatCodes(Codes.Datum.Code, ","))
                'b2
                pnt = CalculatePointBySlopeAndLength(dP(1).Offset, dP(1).Elevation, adjSlope, BaseExtension * (-sideMpl)) '0.333*slope
                ' Here the base is anchored on the inside and outside bottoms and extends
                ' BaseExtension behind the back of curb, hence the -sideMpl factor. With defaults,
                ' zero slope and Side 0, it spans offsets -0.335 to 2.250 and elevations -1 down
                ' to -1.667.
                dP(2) = pts.Add(pnt.x, pnt.y, FDOTSAUtilities.FormatCodes(Codes.Datum.Code, ","))
                'b3
                dP(3) = pts.Add(dP(2).Offset - (bOffset * sideMpl), dP(2).Elevation - BaseDepth, FDOTSAUtilities.FormatCodes(Codes.Datum.Code, ","))
                'b4
                dP(4) = pts.Add(dP(0).Offset + (bOffset * sideMpl), dP(0).Elevation - BaseDepth, FDOTSAUtilities.FormatCodes(Codes.Datum.Code, ","))
            End If

            'Curb link list
            lnkCl.Add(lks.Add(cP(0), cP(1), ""))
            ' Uses the same link coding as the other branch; the curb loop closes from the face
            ' point back to the back-of-curb point at the origin.
            lnkCl.Add(lks.Add(cP(1), cP(2), FDOTSAUtilities.FormatCodes(CodeLinkDatum, ",")))
            lnkCl.Add(lks.Add(cP(2), cP(3), ""))
            lnkCl.Add(lks.Add(cP(3), cP(4), FDOTSAUtilities.FormatCodes(CodeLinkCurbTop, ",")))
            lnkCl.Add(lks.Add(cP(4), cP(5), FDOTSAUtilities.FormatCodes(CodeLinkCurbTop, ",")))
            lnkCl.Add(lks.Add(cP(5), cP(0), FDOTSAUtilities.FormatCodes(CodeLinkCurbTop, ",")))
        End If

        'Curb shape
        shpC = shps.Add(lnkCl.ToArray, CodeShapeCurb)

        ' Guarded by the same test as the base points, so dP is read only after it was filled. A
        ' BaseDepth of 0 or less leaves only the curb shape.
        If BaseDepth > 0 Then

            'Base link list
            lnkBl.Add(lks.Add(dP(0), dP(1), ""))
            ' The loop runs from dP(0) through dP(4) and back to dP(0). The edge shared with the
            ' curb bottom, dP(0) to dP(1), has no code, while the curb's own bottom link carries
            ' CodeLinkDatum. Only the extension from dP(1) to dP(2) is coded here.
            lnkBl.Add(lks.Add(dP(1), dP(2), FDOTSAUtilities.FormatCodes(CodeLinkDatum, ",")))
            lnkBl.Add(lks.Add(dP(2), dP(3), ""))
            lnkBl.Add(lks.Add(dP(3), dP(4), ""))
            lnkBl.Add(lks.Add(dP(4), dP(0), ""))

            'Base area shape

            shpB = shps.Add(lnkBl.ToArray, CodeShapeBase)
        End If
    End Sub

    '----------- Additional Methods ------------
    Private Function CalculatePointBySlopeAndLength(ByVal startingPoint As CurbPoint, _
                                                         ByVal slope As Double, _
                                                         ByVal length As Double) As CurbPoint
        ' Overload taking a CurbPoint as its start, with the same arithmetic as the offset and
        ' elevation overload below. Length is measured along the sloped line, not horizontally:
        ' the angle is the arc tangent of the slope ratio, so x moves by length times cosine and y
        ' by length times sine.
        Dim endPoint As New CurbPoint
        Dim Xo As Double = startingPoint.x
        Dim Yo As Double = startingPoint.y
        Dim angle As Double = 0.0       'radians
        angle = ATan(slope)
        Dim slopeFrac As Double = 0.0   'Length per circumfrence
        slopeFrac = slope / 100.0 / 6.2832
        endPoint.x = Xo + (length * Cos(angle))
        endPoint.y = Yo + (length * Sin(angle))

        Return endPoint

    End Function

    ''' <summary>
    ''' Used by DrawImplement. Example: offset 0, elevation -0.75, slope 0.02 and length 2.25 give
    ''' an angle of about 0.019997 rad and an end point of about (2.2496, -0.705). A negative length
    ''' walks back down the same line, and zero slope gives a purely horizontal step.
    ''' </summary>
    Private Function CalculatePointBySlopeAndLength(ByVal offset As Double, ByVal elevation As Double, _
                                                         ByVal slope As Double, _
                                                         ByVal length As Double) As CurbPoint
        Dim endPoint As New CurbPoint
        Dim Xo As Double = offset
        Dim Yo As Double = elevation
        Dim angle As Double = 0.0       'radians
        angle = ATan(slope)
        Dim slopeFrac As Double = 0.0   'Length per circumfrence
        slopeFrac = slope / 100.0 / 6.2832
        endPoint.x = Xo + (length * Cos(angle))
        endPoint.y = Yo + (length * Sin(angle))

        Return endPoint

    End Function

    ''' <summary>
    ''' Plain value pair in which x is the offset and y the elevation within the section.
    ''' </summary>
    Structure CurbPoint
        Dim x As Double
        Dim y As Double
    End Structure

End Class
