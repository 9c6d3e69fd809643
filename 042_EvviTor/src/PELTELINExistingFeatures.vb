Imports System
Imports Microsoft.VisualBasic
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.Settings
Imports System.IO

Imports System.Collections
Imports System.Reflection

Imports PELTELINSubAssemblyUtilities.FDOTSAUtilities
Imports Exception = System.Exception
Imports OpenMode = Autodesk.AutoCAD.DatabaseServices.OpenMode
Imports Assembly = System.Reflection.Assembly

''' <summary>
''' Corridor subassembly that draws existing features at each section. Inputs are registered in
''' GetInputParametersImplement and read back by the same names in DrawImplement. The defaults
''' below serve both as registered values and as fallbacks when a read fails.
''' </summary>
Public Class PELTELINExistingFeatures
    Inherits PELTELINSubAssemblyUtilities.SATemplate

#Region " Defaults "

    ''' <summary>
    ''' Layer inputs are comma-separated lists of layer names.
    ''' </summary>
    Private Const CGBackLayerDefault As String = "CGBack_ep"
    ''' <summary>
    ''' As with every layer input, DrawImplement splits this string at commas and trims spaces from
    ''' each piece. A space after a comma therefore does no harm. These are the layers that a
    ''' back-of-curb crossing may be paired with in DrawExistingCurbAndGutter. The default includes
    ''' pavement, sidewalk and driveway layers, so a curb can close against any of them.
    ''' </summary>
    Private Const CurbConnectorLayerDefault As String = "TopoMisc_ep,PavtAsph_ep,SidewalkFront_ep,SidewalkBack_ep,Driveway_ep"
    ''' <summary>
    ''' Although declared Integer, this is registered through ParamsDouble, so the corridor holds it
    ''' as 3.0. DrawImplement passes it to DrawExistingCurbAndGutter, where it is the upper
    ''' plan-distance limit used when pairing each back-of-curb point with a connector point.
    ''' </summary>
    Private Const CurbSearchDistanceDefault As Integer = 3
    ''' <summary>
    ''' This is the depth of the curb and gutter box. A value of zero or less makes DrawImplement
    ''' skip the whole curb step, including both the back-of-curb scan and the connector scan, so
    ''' nothing is searched for curbs.
    ''' </summary>
    Private Const CurbThicknessDefault As Double = 0.5
    ''' <summary>
    ''' There are two pavement layers, and the trim in DrawImplement removes the space after the
    ''' comma. Crossings found on these layers are read as left and right edge pairs, both by
    ''' DrawExistingPavement and by the pavement-pair tests in the separator, misc pavement,
    ''' guardrail and shoulder steps.
    ''' </summary>
    Private Const ExistPavementLayerDefault As String = "PavtAsph_ep, PavtConc_ep"
    Private Const ExistPavementSearchDistanceDefault As Double = 24.0#
    Private Const ExistPavementMinSearchDistanceDefault As Double = 0.0#
    ''' <summary>
    ''' 2.0 / 3 is about 0.667 and 1.0 / 3 about 0.333, in drawing units.
    ''' </summary>
    Private Const ExistPavementThicknessDefault As Double = 2.0 / 3
    Private Const GuardrailLayerDefault As String = "GuardrailDbl_ep,GuardrailLt_ep,GuardrailRt_ep"
    ''' <summary>
    ''' This is the search width to the left of the alignment, given as a positive distance. Every
    ''' Scan call receives it as its left width. With search limits on, DrawImplement may replace it
    ''' with the absolute offset of the nearest limit line found on the left side.
    ''' </summary>
    Private Const LeftSearchDefault As Double = 100.0
    Private Const MiscPavementLayerDefault As String = "TopoMisc_ep"
    Private Const MiscPavementSearchDistanceDefault As Integer = 12
    Private Const MiscPavementThicknessDefault As Double = 1.0 / 3
    ''' <summary>
    ''' This is the right-hand counterpart of LeftSearchDefault. A limit line found on the right
    ''' already comes back from findClosestPoint as a non-negative offset, so it replaces
    ''' RightSearch directly.
    ''' </summary>
    Private Const RightSearchDefault As Double = 100.0
    ''' <summary>
    ''' Entity type names handed to Scan to choose which linework is searched.
    ''' </summary>
    Private Const SearchEntitiesDefault As String = "LINE,LWPOLYLINE,POLYLINE,ARC,AEC_SVFIGURE"
    ''' <summary>
    ''' This names the layer or layers whose lines bound the search. DrawImplement reads it on every
    ''' call but acts on it only when UseSearchLimits is nonzero and the first name in the split
    ''' list is not empty.
    ''' </summary>
    Private Const SearchLimitLayerDefault As String = "SearchLimit"
    ''' <summary>
    ''' Shoulder crossings on this layer are not paired with each other. DrawExistingShoulder joins
    ''' them to pavement edges, which DrawImplement gets from a separate scan of the pavement
    ''' layers.
    ''' </summary>
    Private Const ShoulderLayerDefault As String = "ShldrPaved_ep"
    ''' <summary>
    ''' DrawExistingShoulder uses this as the largest offset gap between a shoulder crossing and the
    ''' pavement edge it is joined to. At the outer edges and for a lone point in a span, the test
    ''' is "at most": with 15, a point exactly 15 units out is still used. For two or more points in
    ''' a span, the test is "less than".
    ''' </summary>
    Private Const ShoulderSearchDistanceDefault As Integer = 15
    Private Const ShoulderThicknessDefault As Double = 1.0 / 3
    Private Const SidewalkBackLayerDefault As String = "SidewalkBack_ep"
    ''' <summary>
    ''' These are fallback layers for a back-of-sidewalk edge that has no front edge in range.
    ''' sidewalkConnectorFound picks the nearest crossing on them that lies beyond the minimum and
    ''' within the maximum search distance.
    ''' </summary>
    Private Const SidewalkConnectorLayerDefault As String = "CGBack_ep,Building_ep"
    ''' <summary>
    ''' Back and front sidewalk edges sit on separate layers. This lets DrawExistingSidewalk pair
    ''' each back edge with a front edge within range, and afterwards pair any leftover front edges
    ''' with each other.
    ''' </summary>
    Private Const SidewalkFrontLayerDefault As String = "SidewalkFront_ep"
    ''' <summary>
    ''' With 10, a front sidewalk edge must lie less than 10 units in plan from the back edge to be
    ''' paired with it. The same limit bounds the connector fallback and the pairing of leftover
    ''' front edges.
    ''' </summary>
    Private Const SidewalkSearchDistanceDefault As Integer = 10
    ''' <summary>
    ''' Only the connector fallback in sidewalkConnectorFound uses this lower bound. Every
    ''' connectorFound call in the sidewalk routine passes 0.0 as its minimum instead.
    ''' </summary>
    Private Const SidewalkSearchDistanceMinimumDefault As Integer = 1
    Private Const SidewalkThicknessDefault As Double = 1.0 / 3
    ''' <summary>
    ''' A nonzero value sets IncludeXRefEntities to True, and DrawImplement passes that flag
    ''' unchanged to every one of its Scan calls. With the default of 1, the flag is True for all of
    ''' them.
    ''' </summary>
    Private Const TargetXRefEntitiesDefault As Integer = 1
    Private Const TrafficSeparatorLayerDefault As String = "TrafSeparator_ep"
    ''' <summary>
    ''' This is the depth of the separator box. Separators are drawn through DrawHorizontalLinks
    ''' with side "", so with the default 2/3 the flat bottom lies about 0.667 below the lower of
    ''' the two top ends.
    ''' </summary>
    Private Const TrafficSeparatorThicknessDefault As Double = 2.0 / 3

    ''' <summary>
    ''' Registered default for the UseSearchLimits input; 0 leaves search limits off.
    ''' </summary>
    Private Const UseSearchLimits As Integer = 0

#End Region

#Region " Existing Fence "
    ''' <summary>
    ''' DrawImplement reads the fence layer under the key "Existing Fence". Fence crossings are
    ''' marked by DrawROWObjects with ExistingFenceCode. Unlike the other ROW-style lines, they are
    ''' drawn whatever DrawROWFeatures holds. Only an empty list, or the word none, leaves them out.
    ''' </summary>
    Private Const ExistingFenceLayerDefault As String = "Fence_ex"
#End Region

#Region " ROW Features "

    ''' <summary>
    ''' 1 is the only value that draws ROW features.
    ''' </summary>
    Private Const DrawROWFeaturesDefault As Integer = 1
    ''' <summary>
    ''' XSectionLineHeight only decides whether ROW crossings get a vertical link;
    ''' XSectionLineOffset is that link's length.
    ''' </summary>
    Private Const XSectionLineHeightDefault As Integer = 10
    ''' <summary>
    ''' With 1, each ROW crossing gets a vertical link from 0.5 below to 0.5 above its surface
    ''' point. DrawROWObjects places lineOffset / 2 on each side of the marker elevation.
    ''' </summary>
    Private Const XSectionLineOffsetDefault As Integer = 1

    ''' <summary>
    ''' PGL layers are scanned only inside the ROW features step. Their crossings are marked with
    ''' PGLLeftCode or PGLRightCode, the same codes this class publishes through the global string
    ''' parameters for later subassemblies.
    ''' </summary>
    Private Const PGLLeftLayerDefault As String = "GradeLineLt_dp"
    Private Const PGLRightLayerDefault As String = "GradeLineRt_dp"
    ''' <summary>
    ''' Each proposed layer list is scanned on its own and coded with its matching Proposed...Code
    ''' field. A category that finds no crossing adds nothing to the section.
    ''' </summary>
    Private Const ProposedFenceLineLayerDefault As String = "Fence"
    Private Const ProposedPerpetualEaseLineLayerDefault As String = "EasePerpLine"
    Private Const ProposedROWLALineLayerDefault As String = "LARWLine"
    Private Const ProposedROWLineLayerDefault As String = "RWLine"
    Private Const ProposedTempEasementLineLayerDefault As String = "EaseTempLine"
    Private Const LicenseAgreementLineLayerDefault As String = "EaseLicLine"

    ''' <summary>
    ''' Each existing ROW-style layer below gets its own Scan and DrawROWObjects call, with its own
    ''' code, provided its list is not empty and DrawROWFeatures is 1.
    ''' </summary>
    Private Const ExistingEasementLineLayerDefault As String = "EaseLine_ep"
    Private Const ExistingPropertyLineLayerDefault As String = "PropertyLine_ep"
    Private Const ExistingROWLALineLayerDefault As String = "LARWLine_ep"
    Private Const ExistingROWLineLayerDefault As String = "RWLine_ep"
    Private Const ExistingWetlandLineLayerDefault As String = "Wetland_ep"

    ''' <summary>
    ''' Centerline and baseline survey crossings are marked like ROW lines. The one difference is
    ''' that DrawImplement draws baseline survey crossings with a lineOffset of 0.
    ''' </summary>
    Private Const CLMajorLineLayerDefault As String = "CLMajor"
    Private Const BLSurveyLineLayerDefault As String = "BaselineSurvey"

#End Region

    ''' <summary>
    ''' Point, link and feature codes. DrawImplement overwrites these from the .ini file or the
    ''' global string parameters, and the initial values stand only when neither supplies them.
    ''' </summary>
    Public PGLLeftCode As String = "PGLLeft"
    ''' <summary>
    ''' Every code here is a public instance field. A value assigned during one call therefore stays
    ''' on this object into the next call until something replaces it.
    ''' </summary>
    Public PGLRightCode As String = "PGLRight"
    Public ProposedFenceCode As String = "Proposed Fence"
    Public ProposedPerpetualEasementCode As String = "Proposed Perpetual Easement"
    Public ProposedLAROWCode As String = "Proposed Limited Access ROW"
    Public ProposedROWCode As String = "Proposed ROW"
    Public ProposedTempEasementCode As String = "Proposed Temporary Easement"
    Public LicenseAgreementCode As String = "License Agreement"
    ''' <summary>
    ''' The spelling "Easment" is used by this field, by the .ini key and by the global parameter
    ''' key. All three must stay identical for the code to carry from the start station to later
    ''' stations.
    ''' </summary>
    Public ExistingEasmentCode As String = "Existing Easement"
    Public ExistingPropertyLineCode As String = "Existing Property Line"
    Public ExistingLAROWCode As String = "Existing Limited Access ROW"
    Public ExistingROWCode As String = "Existing ROW"
    Public WetlandCode As String = "Existing Wetland"
    Public CenterlineCode As String = "Centerline"
    Public BaselineSurveyCode As String = "Baseline Survey"
    ''' <summary>
    ''' DrawExistingPavement puts EOPCode on both top end points of every pavement layer it draws,
    ''' so the left and right edges share one code.
    ''' </summary>
    Public EOPCode As String = "Existing Edge of Pavement"
    Public MiscPavementCode As String = "Existing Miscellaneous Pavement"
    Public ShoulderCode As String = "Existing Shoulder"
    Public FrontSWCode As String = "Existing Sidewalk"
    ''' <summary>
    ''' FrontSWCode and BackSWCode start equal, so without the .ini file both sidewalk edges
    ''' carry the same code.
    ''' </summary>
    Public BackSWCode As String = "Existing Sidewalk"
    ''' <summary>
    ''' BackCurbCode goes only on the curb end of each curb and gutter box. The connector end is
    ''' added with an empty point code.
    ''' </summary>
    Public BackCurbCode As String = "Back of Curb"
    ''' <summary>
    ''' GuardRailCode goes on exactly one point of each guardrail symbol: FCPoints(1), the lower
    ''' left corner of the rail outline, half a rail width left of the crossing.
    ''' </summary>
    Public GuardRailCode As String = "Existing Guardrail"
    ''' <summary>
    ''' TrafficSeparatorCode goes on both top end points. In the simple pairing branch of
    ''' DrawExistingTrafficSeparators it is also the link code, while the pavement-based branches
    ''' use ExistingTrafficSeparatorLinkCode for the links.
    ''' </summary>
    Public TrafficSeparatorCode As String = "Existing Traffic Separator"
    ''' <summary>
    ''' DrawROWObjects uses this both as the point code of each fence marker and as the code of the
    ''' short vertical link drawn with it.
    ''' </summary>
    Public ExistingFenceCode As String = "Existing Fence"

    ''' <summary>
    ''' Each link code is given to every link of its layer: both end links and the whole bottom
    ''' chain. The point codes above mark only the top end points.
    ''' </summary>
    Public ExistingCurbAndGutterLinkCode As String = "Existing Curb And Gutter"
    Public ExistingMiscPavementLinkCode As String = "Existing Misc Pavement"
    Public ExistingPavementLinkCode As String = "Existing Pavement"
    Public ExistingTrafficSeparatorLinkCode As String = "Existing Traffic Separator"
    Public ExistingShoulderLinkCode As String = "Existing Shoulder"
    ''' <summary>
    ''' This link code shares the text "Existing Sidewalk" with the initial FrontSWCode and
    ''' BackSWCode. Before any .ini file is read, sidewalk points and links therefore carry the same
    ''' text.
    ''' </summary>
    Public ExistingSidewalkLinkCode As String = "Existing Sidewalk"
    Public ExistingGuardrailLinkCode As String = "Existing Guardrail"

    ''<summary> Generates the Logical Names for the Target Objects. </summary>
    Protected Overrides Sub GetLogicalNamesImplement(corridorState As Autodesk.Civil.Runtime.CorridorState)
        ' TargetSurface is the name DrawImplement reads from ParamsSurface, so both must
        ' change together.
        MyBase.GetLogicalNamesImplement(corridorState)
        ' The base implementation runs first, so any logical names it registers come before
        ' TargetSurface. DrawImplement later reads the chosen surface from ParamsSurface under the
        ' same name.
        Dim longInputs As ParamLongCollection = corridorState.ParamsLong
        Dim targetSurn As ParamLong = longInputs.Add("TargetSurface", ParamLogicalNameType.Surface)
        targetSurn.DisplayName = "7990"
    End Sub 'GetLogicalNamesImplement

    ''<summary> Generates input parameters for the subassembly. </summary>
    Protected Overrides Sub GetInputParametersImplement(corridorState As Autodesk.Civil.Runtime.CorridorState)
        ' Every name added here is read back by the same string in DrawImplement; a name that
        ' differs there falls back to the default.
        MyBase.GetInputParametersImplement(corridorState)
        ' Each collection receives a name and default here. They are read back as dblInputs,
        ' lonInputs and strInputs in DrawImplement, and each type must match there, since a double
        ' read from ParamsLong would not find the name.
        Dim dblInputs As ParamDoubleCollection = corridorState.ParamsDouble
        Dim longInputs As ParamLongCollection = corridorState.ParamsLong
        Dim strInputs As ParamStringCollection = corridorState.ParamsString

        ' Integer constants such as the search distances widen to Double when they are added here.
        ' For example, 12 is stored as 12.0.
        dblInputs.Add("RightSearch", RightSearchDefault)
        dblInputs.Add("LeftSearch", LeftSearchDefault)
        dblInputs.Add("ExistPavementThickness", ExistPavementThicknessDefault)
        dblInputs.Add("MiscPavementThickness", MiscPavementThicknessDefault)
        dblInputs.Add("MiscPavementSearchDistance", MiscPavementSearchDistanceDefault)
        dblInputs.Add("ShoulderThickness", ShoulderThicknessDefault)
        dblInputs.Add("ShoulderSearchDistance", ShoulderSearchDistanceDefault)
        dblInputs.Add("SidewalkThickness", SidewalkThicknessDefault)
        dblInputs.Add("SidewalkSearchDistance", SidewalkSearchDistanceDefault)
        dblInputs.Add("SidewalkSearchDistanceMinimum", SidewalkSearchDistanceMinimumDefault)
        dblInputs.Add("CurbThickness", CurbThicknessDefault)
        dblInputs.Add("CurbSearchDistance", CurbSearchDistanceDefault)
        dblInputs.Add("TrafficSeparatorThickness", TrafficSeparatorThicknessDefault)

        ' This registers the class constant UseSearchLimits, whose value is 0, so search limits
        ' start switched off until a user changes the input.
        longInputs.Add("UseSearchLimits", UseSearchLimits)
        longInputs.Add("TargetXRefEntities", TargetXRefEntitiesDefault)

        ' The string inputs start here. Each one may name several layers separated by commas.
        ' DrawImplement splits and trims each list, and treats an empty string or none as no
        ' layers at all.
        strInputs.Add("SearchLimitLayer", SearchLimitLayerDefault)
        strInputs.Add("ExistPavementLayer", ExistPavementLayerDefault)
        strInputs.Add("SearchEntities", SearchEntitiesDefault)
        strInputs.Add("MiscPavementLayer", MiscPavementLayerDefault)
        strInputs.Add("ShoulderLayer", ShoulderLayerDefault)
        strInputs.Add("SidewalkFrontLayer", SidewalkFrontLayerDefault)
        strInputs.Add("SidewalkBackLayer", SidewalkBackLayerDefault)
        strInputs.Add("SidewalkConnectorLayer", SidewalkConnectorLayerDefault)
        strInputs.Add("CGBackLayer", CGBackLayerDefault)
        strInputs.Add("CurbConnectorLayer", CurbConnectorLayerDefault)
        strInputs.Add("GuardrailLayer", GuardrailLayerDefault)
        strInputs.Add("TrafficSeparatorLayer", TrafficSeparatorLayerDefault)

        ' This key contains a space, unlike the others, and DrawImplement reads it with the
        ' same spelling.
        strInputs.Add("Existing Fence", ExistingFenceLayerDefault)

        ' DrawROWFeatures is a long input. DrawImplement draws the ROW group only when it equals
        ' exactly 1.
        longInputs.Add("DrawROWFeatures", DrawROWFeaturesDefault)
        ' XSectionLineHeight and XSectionLineOffset are declared Integer but registered as
        ' doubles, so a user can give fractional values through the corridor.
        dblInputs.Add("XSectionLineHeight", XSectionLineHeightDefault)
        dblInputs.Add("XSectionLineOffset", XSectionLineOffsetDefault)

        ' These are the existing ROW layer inputs. DrawImplement reads each one back, but scans it
        ' only when DrawROWFeatures is 1.
        strInputs.Add("ExistingEasementLineLayer", ExistingEasementLineLayerDefault)
        strInputs.Add("ExistingPropertyLineLayer", ExistingPropertyLineLayerDefault)
        strInputs.Add("ExistingROWLineLayer", ExistingROWLineLayerDefault)
        strInputs.Add("ExistingROWLALineLayer", ExistingROWLALineLayerDefault)
        strInputs.Add("ExistingWetlandLineLayer", ExistingWetlandLineLayerDefault)

        strInputs.Add("ProposedTempEasementLineLayer", ProposedTempEasementLineLayerDefault)
        strInputs.Add("ProposedPerpetualEaseLineLayer", ProposedPerpetualEaseLineLayerDefault)
        strInputs.Add("ProposedROWLineLayer", ProposedROWLineLayerDefault)
        strInputs.Add("ProposedROWLALineLayer", ProposedROWLALineLayerDefault)
        strInputs.Add("ProposedFenceLineLayer", ProposedFenceLineLayerDefault)
        strInputs.Add("LicenseAgreementLineLayer", LicenseAgreementLineLayerDefault)


        ' The keys BaselineSurveyLayer and CenterlineMajorLayer differ from the names of their
        ' default constants. DrawImplement reads them by these keys, not by the constant names.
        strInputs.Add("PGLLeftLayer", PGLLeftLayerDefault)
        strInputs.Add("PGLRightLayer", PGLRightLayerDefault)
        strInputs.Add("BaselineSurveyLayer", BLSurveyLineLayerDefault)
        strInputs.Add("CenterlineMajorLayer", CLMajorLineLayerDefault)

    End Sub 'GetInputParametersImplement


    ''' <summary>
    ''' Runs once per corridor section. It reads every input, falling back to its default, then
    ''' loads the point and link codes. Next it scans each kind of linework within LeftSearch
    ''' and RightSearch and draws what it finds. The pavement edges found first are handed on to
    ''' the separator, misc pavement and guardrail steps.
    ''' </summary>
    Protected Overrides Sub DrawImplement(corridorState As Autodesk.Civil.Runtime.CorridorState)

        ' Any exception escaping the steps below ends the drawing for this station without a
        ' recorded error.
        Try
            ' Only TargetSurface is read from this collection. It is read once into
            ' sTargetSurfaceID and again into DrawSurfaceID in the ROW step.
            Dim surfaceInputs As ParamSurfaceCollection = corridorState.ParamsSurface
            Dim dblInputs As ParamDoubleCollection = corridorState.ParamsDouble
            Dim lonInputs As ParamLongCollection = corridorState.ParamsLong
            Dim otgInputs As ParamOffsetTargetCollection = corridorState.ParamsOffsetTarget
            ' pts and lns serve only the layout placeholder below. Each drawing routine fetches
            ' corridorState.Points and corridorState.Links for itself.
            Dim pts As Autodesk.Civil.DatabaseServices.PointCollection = corridorState.Points
            Dim lns As Autodesk.Civil.DatabaseServices.LinkCollection = corridorState.Links
            Dim shp As Autodesk.Civil.DatabaseServices.ShapeCollection = corridorState.Shapes
            Dim strInputs As ParamStringCollection = corridorState.ParamsString
            ' The working database supplies the transaction manager used at the end of the
            ' parameter block to open the alignment. Each drawing routine starts its own
            ' transaction from the same database.
            Dim acDb As Autodesk.AutoCAD.DatabaseServices.Database = _
                    Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase()
            Dim tm As Autodesk.AutoCAD.DatabaseServices.TransactionManager = acDb.TransactionManager

#Region " Get Parameters "

            ' This is a positive width to the right of the alignment. Every Scan call below
            ' receives it, unless the search limit step first narrows it.
            Dim RightSearch As Double
            ' Every input read falls back to its default when the lookup throws.
            Try
                RightSearch = dblInputs.Value("RightSearch")
            Catch
                RightSearch = RightSearchDefault
            End Try
            Dim LeftSearch As Double
            Try
                LeftSearch = dblInputs.Value("LeftSearch")
            Catch
                LeftSearch = LeftSearchDefault
            End Try

            Dim SearchLimitLayer As String
            Try
                SearchLimitLayer = strInputs.Value("SearchLimitLayer")
            Catch ex As Exception
                SearchLimitLayer = ExistPavementLayerDefault
            End Try
            Dim SearchLimits() As String = New String() {}
            ' The list becomes an array of trimmed names. For example, "SearchLimit, EdgeLimit"
            ' gives "SearchLimit" and "EdgeLimit". An empty input leaves the array empty, and the
            ' limit step then does nothing.
            If SearchLimitLayer.Length > 0 Then
                If SearchLimitLayer <> "" Then
                    SearchLimits = SearchLimitLayer.Split(New [Char]() {","c})
                    For k As Integer = 0 To SearchLimits.Length - 1
                        ' Trim is given only the space character, so other whitespace such as a
                        ' tab stays part of a layer name.
                        SearchLimits(k) = SearchLimits(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            ' This local hides the class constant of the same name; the constant only supplies
            ' the registered default.
            Dim UseSearchLimits As Long
            Try
                UseSearchLimits = lonInputs.Value("UseSearchLimits")
            Catch ex As Exception
                UseSearchLimits = 0
            End Try
            ' LimitOutput gates the whole search limit step at the start of the Pavement region.
            Dim LimitOutput As Boolean
            ' Any nonzero value turns search limits on; TargetXRefEntities below follows the
            ' same rule.
            If UseSearchLimits = 0 Then
                LimitOutput = False
            Else
                LimitOutput = True
            End If

            Dim ExistPavementLayer As String
            Try
                ExistPavementLayer = strInputs.Value("ExistPavementLayer")
            Catch ex As Exception
                ExistPavementLayer = ExistPavementLayerDefault
            End Try

            Dim SearchEntities As String
            Try
                SearchEntities = strInputs.Value("SearchEntities")
            Catch ex As Exception
                SearchEntities = SearchEntitiesDefault
            End Try
            ' The entity list is split at commas, but its pieces are not trimmed. In "LINE, ARC",
            ' the second name keeps its leading space. An empty input or none leaves searchEnts
            ' empty, and every Scan call then receives that empty array.
            Dim searchEnts() As String = New String() {}
            If SearchEntities.Length > 0 Then
                ' "none", in any case, leaves the entity type list empty.
                If (SearchEntities.ToLower <> "none") Then searchEnts = SearchEntities.Split(New [Char]() {","c})
            End If


            Dim ExistPavementThickness As Double
            Try
                ' ExistPavementThickness also works as a switch. At zero or less, pavement is
                ' neither drawn nor warned about. The pavement scan still runs, though, because
                ' its result feeds the separator, misc pavement and guardrail steps.
                ExistPavementThickness = dblInputs.Value("ExistPavementThickness")
            Catch ex As Exception
                ExistPavementThickness = ExistPavementThicknessDefault
            End Try

            Dim ExistPavementSearchDistance As Double
            Try
                ExistPavementSearchDistance = dblInputs.Value("ExistPavementSearchDistance")
            Catch ex As Exception
                ExistPavementSearchDistance = ExistPavementSearchDistanceDefault
            End Try
            Dim srchPtArray As String() = New String() {}
            Dim pavementArray As String() = New String() {}
            ' "none" in any case, or an empty string, leaves the layer list empty. Every step
            ' below skips a category whose list is empty, which Scan would take as any layer.
            If ExistPavementLayer.Length > 0 Then
                If (ExistPavementLayer.ToLower <> "none") Then
                    ' The default "PavtAsph_ep, PavtConc_ep" becomes "PavtAsph_ep" and
                    ' "PavtConc_ep". Its order decides the order in which Scan is given the
                    ' layers.
                    pavementArray = ExistPavementLayer.Split(New [Char]() {","c})
                    For k As Integer = 0 To pavementArray.Length - 1
                        pavementArray(k) = pavementArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim MiscPavementLayer As String
            Try
                MiscPavementLayer = strInputs.Value("MiscPavementLayer")
            Catch ex As Exception
                MiscPavementLayer = MiscPavementLayerDefault
            End Try

            Dim MiscPavementThickness As Double
            Try
                MiscPavementThickness = dblInputs.Value("MiscPavementThickness")
            Catch ex As Exception
                MiscPavementThickness = MiscPavementThicknessDefault
            End Try

            Dim MiscPavementSearchDistance As Double
            Try
                MiscPavementSearchDistance = dblInputs.Value("MiscPavementSearchDistance")
            Catch ex As Exception
                MiscPavementSearchDistance = MiscPavementSearchDistanceDefault
            End Try
            Dim MiscPtArray As String() = New String() {}
            Dim miscArray As String() = New String() {}
            ' The misc pavement list follows the same rule as the pavement list. For none or an
            ' empty string, miscArray stays empty and the misc step skips its scan.
            If MiscPavementLayer.Length > 0 Then
                If (MiscPavementLayer.ToLower <> "none") Then
                    miscArray = MiscPavementLayer.Split(New [Char]() {","c})
                    For k As Integer = 0 To miscArray.Length - 1
                        miscArray(k) = miscArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim ExistingFenceLayer As String
            Try
                ExistingFenceLayer = strInputs.Value("Existing Fence")
            Catch ex As Exception
                ExistingFenceLayer = ExistingFenceLayerDefault
            End Try
            Dim fenceArray As String() = New String() {}
            If ExistingFenceLayer.Length > 0 Then
                If (New String(ExistingFenceLayer.ToCharArray) <> "none") Then
                    ' The Fence region runs whenever this array holds at least one name.
                    fenceArray = ExistingFenceLayer.Split(New [Char]() {","c})
                    For k As Integer = 0 To fenceArray.Length - 1
                        fenceArray(k) = fenceArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim ShoulderLayer As String
            Try
                ShoulderLayer = strInputs.Value("ShoulderLayer")
            Catch ex As Exception
                ShoulderLayer = ShoulderLayerDefault
            End Try

            Dim ShoulderThickness As Double
            Try
                ShoulderThickness = dblInputs.Value("ShoulderThickness")
            Catch ex As Exception
                ShoulderThickness = ShoulderThicknessDefault
            End Try

            Dim ShoulderSearchDistance As Double
            Try
                ShoulderSearchDistance = dblInputs.Value("ShoulderSearchDistance")
            Catch ex As Exception
                ShoulderSearchDistance = ShoulderSearchDistanceDefault
            End Try
            Dim ShoulderPtArray As String() = New String() {}
            Dim ShoulderArray As String() = New String() {}
            ' ShoulderArray holds the shoulder layers. They are scanned only after at least two
            ' pavement edges are found, and those edges come from pavementArray, not from this
            ' list.
            If ShoulderLayer.Length > 0 Then
                If (ShoulderLayer.ToLower <> "none") Then
                    ShoulderArray = ShoulderLayer.Split(New [Char]() {","c})
                    For k As Integer = 0 To ShoulderArray.Length - 1
                        ShoulderArray(k) = ShoulderArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim SidewalkFrontLayer As String
            Try
                SidewalkFrontLayer = strInputs.Value("SidewalkFrontLayer")
            Catch ex As Exception
                SidewalkFrontLayer = SidewalkFrontLayerDefault
            End Try
            Dim SidewalkFrontArray As String() = New String() {}
            Dim forArray As String() = New String() {}
            If SidewalkFrontLayer.Length > 0 Then
                If (SidewalkFrontLayer.ToLower <> "none") Then
                    ' Front sidewalk crossings are the preferred partner for each back-of-sidewalk
                    ' crossing in DrawExistingSidewalk.
                    SidewalkFrontArray = SidewalkFrontLayer.Split(New [Char]() {","c})
                    For k As Integer = 0 To SidewalkFrontArray.Length - 1
                        SidewalkFrontArray(k) = SidewalkFrontArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim SidewalkBackLayer As String
            Try
                SidewalkBackLayer = strInputs.Value("SidewalkBackLayer")
            Catch ex As Exception
                SidewalkBackLayer = SidewalkBackLayerDefault
            End Try
            Dim SidewalkBackArray As String() = New String() {}
            Dim backArray As String() = New String() {}
            If SidewalkBackLayer.Length > 0 Then
                If (SidewalkBackLayer.ToLower <> "none") Then
                    ' Back sidewalk crossings drive DrawExistingSidewalk. The routine works
                    ' through them one at a time and removes each one once it is handled.
                    SidewalkBackArray = SidewalkBackLayer.Split(New [Char]() {","c})
                    For k As Integer = 0 To SidewalkBackArray.Length - 1
                        SidewalkBackArray(k) = SidewalkBackArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim SidewalkConnectorLayer As String
            Try
                SidewalkConnectorLayer = strInputs.Value("SidewalkConnectorLayer")
            Catch ex As Exception
                SidewalkConnectorLayer = SidewalkConnectorLayerDefault
            End Try
            Dim connectorArray As String() = New String() {}
            If SidewalkConnectorLayer.Length > 0 Then
                ' These names are used only as the fallback partners in DrawExistingSidewalk, when
                ' a back edge has no front edge within range.
                connectorArray = SidewalkConnectorLayer.Split(New [Char]() {","c})
                For k As Integer = 0 To connectorArray.Length - 1
                    connectorArray(k) = connectorArray(k).Trim(New [Char]() {" "c})
                Next
            End If

            Dim SidewalkThickness As Double
            Try
                SidewalkThickness = dblInputs.Value("SidewalkThickness")
            Catch ex As Exception
                SidewalkThickness = SidewalkThickness
            End Try
            Dim SidewalkSearchDistance As Double
            Try
                SidewalkSearchDistance = dblInputs.Value("SidewalkSearchDistance")
            Catch ex As Exception
                SidewalkSearchDistance = SidewalkSearchDistanceDefault
            End Try
            Dim SidewalkSearchDistanceMinimum As Double
            Try
                SidewalkSearchDistanceMinimum = dblInputs.Value("SidewalkSearchDistanceMinimum")
            Catch ex As Exception
                SidewalkSearchDistanceMinimum = SidewalkSearchDistanceMinimumDefault
            End Try

            Dim CGBackLayer As String
            Try
                CGBackLayer = strInputs.Value("CGBackLayer")
            Catch ex As Exception
                CGBackLayer = CGBackLayerDefault
            End Try
            Dim CurbBackArray As String() = New String() {}
            Dim cgArray As String() = New String() {}
            If CGBackLayer.Length > 0 Then
                If (CGBackLayer.ToLower <> "none") Then
                    ' cgArray holds the back-of-curb layers. Each crossing on them becomes the
                    ' coded end of one curb and gutter box.
                    cgArray = CGBackLayer.Split(New [Char]() {","c})
                    For k As Integer = 0 To cgArray.Length - 1
                        cgArray(k) = cgArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim CurbConnectorLayer As String
            Try
                CurbConnectorLayer = strInputs.Value("CurbConnectorLayer")
            Catch ex As Exception
                CurbConnectorLayer = CurbConnectorLayerDefault
            End Try
            Dim CurbPtArray As String() = New String() {}
            Dim curbArray As String() = New String() {}
            If CurbConnectorLayer.Length > 0 Then
                If (CurbConnectorLayer.ToLower <> "none") Then
                    ' curbArray holds the layers a curb may close against. The default mixes
                    ' pavement, sidewalk and driveway layers, so the nearest of any of these
                    ' within range becomes the second end.
                    curbArray = CurbConnectorLayer.Split(New [Char]() {","c})
                    For k As Integer = 0 To curbArray.Length - 1
                        curbArray(k) = curbArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim CurbThickness As Double
            Try
                CurbThickness = dblInputs.Value("CurbThickness")
            Catch ex As Exception
                CurbThickness = CurbThickness
            End Try
            Dim CurbSearchDistance As Double
            Try
                CurbSearchDistance = dblInputs.Value("CurbSearchDistance")
            Catch ex As Exception
                CurbSearchDistance = CurbSearchDistanceDefault
            End Try

            Dim GuardrailLayer As String
            Try
                GuardrailLayer = strInputs.Value("GuardrailLayer")
            Catch ex As Exception
                GuardrailLayer = GuardrailLayerDefault
            End Try
            Dim guardrailArray As String() = New String() {}
            Dim guardrails As String() = New String() {}
            If GuardrailLayer.Length > 0 Then
                If (GuardrailLayer.ToLower <> "none") Then
                    ' guardrails holds the layer names that are scanned. The layer name of each
                    ' entity found also decides the symbol drawn, depending on whether it contains
                    ' "rt", "lt" or "dbl".
                    guardrails = GuardrailLayer.Split(New [Char]() {","c})
                    For k As Integer = 0 To guardrails.Length - 1
                        guardrails(k) = guardrails(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim TrafficSeparatorLayer As String
            Try
                TrafficSeparatorLayer = strInputs.Value("TrafficSeparatorLayer")
            Catch ex As Exception
                TrafficSeparatorLayer = TrafficSeparatorLayerDefault
            End Try

            Dim TrafficSeparatorThickness As Double
            Try
                TrafficSeparatorThickness = dblInputs.Value("TrafficSeparatorThickness")
            Catch ex As Exception
                TrafficSeparatorThickness = TrafficSeparatorThicknessDefault
            End Try

            Dim separatorArray As String() = New String() {}
            If TrafficSeparatorLayer.Length > 0 Then
                If (TrafficSeparatorLayer.ToLower <> "none") Then
                    ' separatorArray feeds the Traffic Separators region. Like the others, it
                    ' stays empty for none or an empty input.
                    separatorArray = TrafficSeparatorLayer.Split(New [Char]() {","c})
                    For k As Integer = 0 To separatorArray.Length - 1
                        separatorArray(k) = separatorArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim TargetXRefEntities As Long
            Try
                TargetXRefEntities = lonInputs.Value("TargetXRefEntities")
            Catch ex As Exception
                TargetXRefEntities = TargetXRefEntitiesDefault
            End Try
            Dim IncludeXRefEntities As Boolean
            ' For example, 0 gives False, while 1 or -1 give True.
            If TargetXRefEntities = 0 Then
                IncludeXRefEntities = False
            Else
                IncludeXRefEntities = True
            End If

            ' DrawROWFeatures is compared to exactly 1 below, so any other value, 2 included,
            ' turns ROW drawing off.
            Dim ROWFeatures As Long
            Try
                ROWFeatures = lonInputs.Value("DrawROWFeatures")
            Catch ex As Exception
                ROWFeatures = DrawROWFeaturesDefault

            End Try
            Dim baselineSurveyArray As String() = New String() {}
            Dim baselineSurveys As String
            Try
                ' The key is "BaselineSurveyLayer", matching the registration.
                ' BLSurveyLineLayerDefault supplies the fallback.
                baselineSurveys = strInputs.Value("BaselineSurveyLayer")
            Catch ex As Exception
                baselineSurveys = BLSurveyLineLayerDefault
            End Try
            If baselineSurveys.Length > 0 Then
                If (baselineSurveys.ToLower <> "none") Then
                    baselineSurveyArray = baselineSurveys.Split(New [Char]() {","c})
                    For k As Integer = 0 To baselineSurveyArray.Length - 1
                        baselineSurveyArray(k) = baselineSurveyArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim centerlineArray As String() = New String() {}
            Dim centerlines As String
            Try
                centerlines = strInputs.Value("CenterlineMajorLayer")
            Catch ex As Exception
                centerlines = CLMajorLineLayerDefault
            End Try
            If centerlines.Length > 0 Then
                If (centerlines.ToLower <> "none") Then
                    centerlineArray = centerlines.Split(New [Char]() {","c})
                    For k As Integer = 0 To centerlineArray.Length - 1
                        centerlineArray(k) = centerlineArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim easementLineArray As String() = New String() {}
            Dim easementLines As String
            Try
                easementLines = strInputs.Value("ExistingEasementLineLayer")
            Catch ex As Exception
                easementLines = ExistingEasementLineLayerDefault
            End Try
            If easementLines.Length > 0 Then
                If (easementLines.ToLower <> "none") Then
                    ' Each ROW-style list from here on is split and trimmed the same way. Its
                    ' array is tested for length before its category is scanned.
                    easementLineArray = easementLines.Split(New [Char]() {","c})
                    For k As Integer = 0 To easementLineArray.Length - 1
                        easementLineArray(k) = easementLineArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim propertyLineArray As String() = New String() {}
            Dim propertyLines As String
            Try
                propertyLines = strInputs.Value("ExistingPropertyLineLayer")
            Catch ex As Exception
                propertyLines = ExistingPropertyLineLayerDefault
            End Try
            If propertyLines.Length > 0 Then
                If (propertyLines.ToLower <> "none") Then
                    propertyLineArray = propertyLines.Split(New [Char]() {","c})
                    For k As Integer = 0 To propertyLineArray.Length - 1
                        propertyLineArray(k) = propertyLineArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim ROWLineArray As String() = New String() {}
            Dim ROWLines As String
            Try
                ROWLines = strInputs.Value("ExistingROWLineLayer")
            Catch ex As Exception
                ROWLines = ExistingROWLineLayerDefault
            End Try
            If ROWLines.Length > 0 Then
                If (ROWLines.ToLower <> "none") Then
                    ' ROWLineArray feeds the Existing ROW category, marked with ExistingROWCode.
                    ROWLineArray = ROWLines.Split(New [Char]() {","c})
                    For k As Integer = 0 To ROWLineArray.Length - 1
                        ROWLineArray(k) = ROWLineArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim ROWLALineArray As String() = New String() {}
            Dim ROWLALines As String
            Try
                ROWLALines = strInputs.Value("ExistingROWLALineLayer")
            Catch ex As Exception
                ROWLALines = ExistingROWLALineLayerDefault
            End Try
            If ROWLALines.Length > 0 Then
                If (ROWLALines.ToLower <> "none") Then
                    ROWLALineArray = ROWLALines.Split(New [Char]() {","c})
                    For k As Integer = 0 To ROWLALineArray.Length - 1
                        ROWLALineArray(k) = ROWLALineArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim wetlandsLineArray As String() = New String() {}
            Dim wetlandsLines As String
            Try
                wetlandsLines = strInputs.Value("ExistingWetlandLineLayer")
            Catch ex As Exception
                wetlandsLines = ExistingWetlandLineLayerDefault
            End Try
            If wetlandsLines.Length > 0 Then
                If (wetlandsLines.ToLower <> "none") Then
                    wetlandsLineArray = wetlandsLines.Split(New [Char]() {","c})
                    For k As Integer = 0 To wetlandsLineArray.Length - 1
                        wetlandsLineArray(k) = wetlandsLineArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim proposedTempEaseLineArray As String() = New String() {}
            Dim proposedTempEaseLines As String
            Try
                proposedTempEaseLines = strInputs.Value("ProposedTempEasementLineLayer")
            Catch ex As Exception
                proposedTempEaseLines = ProposedTempEasementLineLayerDefault
            End Try
            If proposedTempEaseLines.Length > 0 Then
                If (proposedTempEaseLines.ToLower <> "none") Then
                    ' The proposed lists are read the same way as the existing ones. They are
                    ' scanned in the ROW group with their Proposed...Code fields.
                    proposedTempEaseLineArray = proposedTempEaseLines.Split(New [Char]() {","c})
                    For k As Integer = 0 To proposedTempEaseLineArray.Length - 1
                        proposedTempEaseLineArray(k) = proposedTempEaseLineArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim proposedPerpEaseLineArray As String() = New String() {}
            Dim proposedPerpEaseLines As String
            Try
                proposedPerpEaseLines = strInputs.Value("ProposedPerpetualEaseLineLayer")
            Catch ex As Exception
                proposedPerpEaseLines = ProposedPerpetualEaseLineLayerDefault
            End Try
            If proposedPerpEaseLines.Length > 0 Then
                If (proposedPerpEaseLines.ToLower <> "none") Then
                    proposedPerpEaseLineArray = proposedPerpEaseLines.Split(New [Char]() {","c})
                    For k As Integer = 0 To proposedPerpEaseLineArray.Length - 1
                        proposedPerpEaseLineArray(k) = proposedPerpEaseLineArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim proposedFenceLineArray As String() = New String() {}
            Dim proposedFenceLines As String
            Try
                proposedFenceLines = strInputs.Value("ProposedFenceLineLayer")
            Catch ex As Exception
                proposedFenceLines = ProposedFenceLineLayerDefault
            End Try
            If proposedFenceLines.Length > 0 Then
                If (proposedFenceLines.ToLower <> "none") Then
                    proposedFenceLineArray = proposedFenceLines.Split(New [Char]() {","c})
                    For k As Integer = 0 To proposedFenceLineArray.Length - 1
                        proposedFenceLineArray(k) = proposedFenceLineArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim proposedROWLineArray As String() = New String() {}
            Dim proposedROWLines As String
            Try
                proposedROWLines = strInputs.Value("ProposedROWLineLayer")
            Catch ex As Exception
                proposedROWLines = ProposedROWLineLayerDefault
            End Try
            If proposedROWLines.Length > 0 Then
                If (proposedROWLines.ToLower <> "none") Then
                    proposedROWLineArray = proposedROWLines.Split(New [Char]() {","c})
                    For k As Integer = 0 To proposedROWLineArray.Length - 1
                        proposedROWLineArray(k) = proposedROWLineArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim proposedROWLAArray As String() = New String() {}
            Dim proposedROWLALines As String
            Try
                proposedROWLALines = strInputs.Value("ProposedROWLALineLayer")
            Catch ex As Exception
                proposedROWLALines = ProposedROWLALineLayerDefault
            End Try
            If proposedROWLALines.Length > 0 Then
                If (proposedROWLALines.ToLower <> "none") Then
                    proposedROWLAArray = proposedROWLALines.Split(New [Char]() {","c})
                    For k As Integer = 0 To proposedROWLAArray.Length - 1
                        proposedROWLAArray(k) = proposedROWLAArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim licenseLineArray As String() = New String() {}
            Dim licenseLines As String
            Try
                licenseLines = strInputs.Value("LicenseAgreementLineLayer")
            Catch ex As Exception
                licenseLines = LicenseAgreementLineLayerDefault
            End Try
            If licenseLines.Length > 0 Then
                If (licenseLines.ToLower <> "none") Then
                    licenseLineArray = licenseLines.Split(New [Char]() {","c})
                    For k As Integer = 0 To licenseLineArray.Length - 1
                        licenseLineArray(k) = licenseLineArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim pglLeftArray As String() = New String() {}
            Dim pglLeftLines As String
            Try
                pglLeftLines = strInputs.Value("PGLLeftLayer")
            Catch ex As Exception
                pglLeftLines = PGLLeftLayerDefault
            End Try
            If pglLeftLines.Length > 0 Then
                If (pglLeftLines.ToLower <> "none") Then
                    ' PGL layers are split into separate left and right arrays, so that their
                    ' crossings get different codes.
                    pglLeftArray = pglLeftLines.Split(New [Char]() {","c})
                    For k As Integer = 0 To pglLeftArray.Length - 1
                        pglLeftArray(k) = pglLeftArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim pglRightArray As String() = New String() {}
            Dim pglRightLines As String
            Try
                pglRightLines = strInputs.Value("PGLRightLayer")
            Catch ex As Exception
                pglRightLines = PGLRightLayerDefault
            End Try
            If pglRightLines.Length > 0 Then
                If (pglRightLines.ToLower <> "none") Then
                    pglRightArray = pglRightLines.Split(New [Char]() {","c})
                    For k As Integer = 0 To pglRightArray.Length - 1
                        pglRightArray(k) = pglRightArray(k).Trim(New [Char]() {" "c})
                    Next
                End If
            End If

            Dim XSectionLineHeight As Double
            Try
                ' DrawROWObjects only compares this with zero. Any nonzero value, whether 10 or 1,
                ' therefore gives the same vertical-link form.
                XSectionLineHeight = dblInputs.Value("XSectionLineHeight")
            Catch ex As Exception
                XSectionLineHeight = XSectionLineHeightDefault
            End Try

            Dim XSectionLineOffset As Double
            Try
                ' This is the link length for every ROW category except the baseline survey, which
                ' DrawImplement calls with 0 instead.
                XSectionLineOffset = dblInputs.Value("XSectionLineOffset")
            Catch ex As Exception
                XSectionLineOffset = XSectionLineOffsetDefault
            End Try

            ' sTargetSurfaceID drives all existing-feature drawing, and DrawSurfaceID, read from
            ' the same input, drives the ROW group. oAlignmentID is given its value by the
            ' GetAlignmentAndOrigin call further down.
            Dim sTargetSurfaceID As ObjectId
            Dim oAlignmentID As ObjectId
            Dim DrawSurfaceID As ObjectId
            ' In layout mode only a placeholder link from offset 5 to -5 is drawn, and the sub
            ' returns before any surface or linework is read.
            If corridorState.Mode = Autodesk.Civil.Runtime.CorridorMode.Layout Then
                ' The points are added in this order, so pts(0) is the one at offset 5 and pts(1)
                ' the one at -5, and the link joins them.
                pts.Add(5.0, 0.0, "")
                pts.Add(-5.0, 0.0, "")
                lns.Add(pts(0), pts(1), "")
                Exit Sub
            End If

            ' ParamsStringGlobal is where the codes are stored at a region's start station and
            ' read back at the stations that follow.
            Dim globParamStrings As ParamStringCollection = corridorState.ParamsStringGlobal
            ' Codes are loaded once per region. At the region's first station they are read
            ' from an .ini file named after the assembly, with .dll replaced by .ini, and
            ' stored in the global string parameters. At every later station they are read
            ' back from there. If the file is missing at the start station nothing is stored,
            ' the later reads fail inside their Try, and the field values stay in force.
            If corridorState.CurrentStation = corridorState.CurrentRegionStartStation Then
                ' Location is the full path of the assembly that contains this class, so the .ini
                ' file is looked for beside it.
                Dim strDLLname As String = Assembly.GetExecutingAssembly().Location
                ' Replace acts on every ".dll" in the path. A path ending in "Features.dll", for
                ' example, becomes one ending in "Features.ini".
                Dim strINIname As String = strDLLname.Replace(".dll", ".ini")
                Dim fileINI As FileInfo = New FileInfo(strINIname)
                ' The codes are reread and published only when this file exists. Otherwise the
                ' start station keeps the current field values and adds nothing to the global
                ' parameters.
                If fileINI.Exists Then
                    ' Some fallback strings passed to GetString differ from the field
                    ' initializers. MiscPavementCode falls back to "Miscellaneous Pavement"
                    ' but starts as "Existing Miscellaneous Pavement". FrontSWCode and
                    ' BackSWCode fall back to "Front of Sidewalk" and "Back of Sidewalk" but
                    ' both start as "Existing Sidewalk". GuardRailCode and
                    ' TrafficSeparatorCode also drop the word "Existing". The codes drawn
                    ' therefore depend on whether the .ini file exists.
                    Dim sUtil As IniFile = New IniFile(strINIname)

                    'These are the codes that are written to the output line work and alignments 
                    'for use in following subassemblies. If any of these codes are changed 
                    'then they MUST be also changed in the other Generic parameter files.  

                    ' Alignment codes for OBA and other subassemblies
                    PGLLeftCode = sUtil.GetString("Codes", "PGLLeftCode", "PGLLeft")
                    PGLRightCode = sUtil.GetString("Codes", "PGLRightCode", "PGLRight")

                    'Proposed Roadway ROW Feature Codes
                    ProposedFenceCode = sUtil.GetString("Codes", "ProposedFenceCode", "Proposed Fence")
                    ' All keys sit in the single section "Codes", and each key is spelled exactly
                    ' like the field it sets.
                    ProposedPerpetualEasementCode = sUtil.GetString("Codes", "ProposedPerpetualEasementCode", "Proposed Perpetual Easement")
                    ProposedLAROWCode = sUtil.GetString("Codes", "ProposedLAROWCode", "Proposed Limited Access ROW")
                    ProposedROWCode = sUtil.GetString("Codes", "ProposedROWCode", "Proposed ROW")
                    ProposedTempEasementCode = sUtil.GetString("Codes", "ProposedTempEasementCode", "Proposed Temporary Easement")
                    LicenseAgreementCode = sUtil.GetString("Codes", "LicenseAgreementCode", "License Agreement")

                    'Existing ROW Feature Codes
                    ExistingEasmentCode = sUtil.GetString("Codes", "ExistingEasmentCode", "Existing Easement")
                    ExistingPropertyLineCode = sUtil.GetString("Codes", "ExistingPropertyLineCode", "Existing Property Line")
                    ExistingLAROWCode = sUtil.GetString("Codes", "ExistingLAROWCode", "Existing Limited Access ROW")
                    ExistingROWCode = sUtil.GetString("Codes", "ExistingROWCode", "Existing ROW")
                    WetlandCode = sUtil.GetString("Codes", "WetlandCode", "Existing Wetland")
                    CenterlineCode = sUtil.GetString("Codes", "CenterlineCode", "Centerline")
                    BaselineSurveyCode = sUtil.GetString("Codes", "BaselineSurveyCode", "Baseline Survey")

                    'Existing Features Codes
                    EOPCode = sUtil.GetString("Codes", "EOPCode", "Existing Edge of Pavement")
                    MiscPavementCode = sUtil.GetString("Codes", "MiscPavementCode", "Miscellaneous Pavement")
                    ShoulderCode = sUtil.GetString("Codes", "ShoulderCode", "Existing Shoulder")
                    FrontSWCode = sUtil.GetString("Codes", "FrontSWCode", "Front of Sidewalk")
                    BackSWCode = sUtil.GetString("Codes", "BackSWCode", "Back of Sidewalk")
                    BackCurbCode = sUtil.GetString("Codes", "BackCurbCode", "Back of Curb")
                    GuardRailCode = sUtil.GetString("Codes", "GuardRailCode", "Guardrail")
                    TrafficSeparatorCode = sUtil.GetString("Codes", "TrafficSeparatorCode", "Traffic Separator")
                    ExistingFenceCode = sUtil.GetString("Codes", "ExistingFenceCode", "Existing Fence")
                    'Feature Line Codes
                    ExistingCurbAndGutterLinkCode = sUtil.GetString("Codes", "ExistingCurbAndGutterLinkCode", "Existing Curb And Gutter")
                    ExistingMiscPavementLinkCode = sUtil.GetString("Codes", "ExistingMiscPavementLinkCode", "Existing Misc Pavement")
                    ExistingPavementLinkCode = sUtil.GetString("Codes", "ExistingPavementLinkCode", "Existing Pavement")
                    ExistingTrafficSeparatorLinkCode = sUtil.GetString("Codes", "ExistingTrafficSeparatorLinkCode", "Existing Traffic Separator")
                    ExistingShoulderLinkCode = sUtil.GetString("Codes", "ExistingShoulderLinkCode", "Existing Shoulder")
                    ExistingSidewalkLinkCode = sUtil.GetString("Codes", "ExistingSidewalkLinkCode", "Existing Sidewalk")
                    ExistingGuardrailLinkCode = sUtil.GetString("Codes", "ExistingGuardrailLinkCode", "Existing Guardrail")

                    'save to global!!
                    'Alignment codes for OBA and other subassemblies 
                    globParamStrings.Add("PGLLeftCode", PGLLeftCode)
                    ' These global keys must match the names read back at later stations, and
                    ' the codes published here are what following subassemblies read.
                    globParamStrings.Add("PGLRightCode", PGLRightCode)

                    'ROW Feature codes
                    globParamStrings.Add("ProposedFenceCode", ProposedFenceCode)
                    ' These Add calls run only at a region's start station, and only when the .ini
                    ' file was found there.
                    globParamStrings.Add("ProposedPerpetualEasementCode", ProposedPerpetualEasementCode)
                    globParamStrings.Add("ProposedLAROWCode", ProposedLAROWCode)
                    globParamStrings.Add("ProposedROWCode", ProposedROWCode)
                    globParamStrings.Add("ProposedTempEasementCode", ProposedTempEasementCode)
                    globParamStrings.Add("LicenseAgreementCode", LicenseAgreementCode)

                    globParamStrings.Add("ExistingEasmentCode", ExistingEasmentCode)
                    globParamStrings.Add("ExistingPropertyLineCode", ExistingPropertyLineCode)
                    globParamStrings.Add("ExistingLAROWCode", ExistingLAROWCode)
                    globParamStrings.Add("ExistingROWCode", ExistingROWCode)
                    globParamStrings.Add("WetlandCode", WetlandCode)
                    globParamStrings.Add("CenterlineCode", CenterlineCode)
                    globParamStrings.Add("BaselineSurveyCode", BaselineSurveyCode)

                    'Existing Feature codes
                    globParamStrings.Add("EOPCode", EOPCode)
                    ' The values stored here are the ones just read from the file. At later
                    ' stations, the codes therefore match what the .ini file gave at the start
                    ' station.
                    globParamStrings.Add("MiscPavementCode", MiscPavementCode)
                    globParamStrings.Add("ShoulderCode", ShoulderCode)
                    globParamStrings.Add("FrontSWCode", FrontSWCode)
                    globParamStrings.Add("BackSWCode", BackSWCode)
                    globParamStrings.Add("BackCurbCode", BackCurbCode)
                    globParamStrings.Add("GuardRailCode", GuardRailCode)
                    globParamStrings.Add("TrafficSeparatorCode", TrafficSeparatorCode)
                    globParamStrings.Add("ExistingFenceCode", ExistingFenceCode)

                    'Feature Links
                    globParamStrings.Add("ExistingCurbAndGutterLinkCode", ExistingCurbAndGutterLinkCode)
                    globParamStrings.Add("ExistingMiscPavementLinkCode", ExistingMiscPavementLinkCode)
                    globParamStrings.Add("ExistingPavementLinkCode", ExistingPavementLinkCode)
                    globParamStrings.Add("ExistingTrafficSeparatorLinkCode", ExistingTrafficSeparatorLinkCode)
                    globParamStrings.Add("ExistingShoulderLinkCode", ExistingShoulderLinkCode)
                    globParamStrings.Add("ExistingSidewalkLinkCode", ExistingSidewalkLinkCode)
                    globParamStrings.Add("ExistingGuardrailLinkCode", ExistingGuardrailLinkCode)
                End If
            Else
                'get from global!!
                Try
                    'Alignment codes for OBA and other subassemblies 
                    PGLLeftCode = globParamStrings.Value("PGLLeftCode")
                    ' All read-backs share one Try. If a key is missing, that code and every
                    ' code read after it keep their current field values.
                    PGLRightCode = globParamStrings.Value("PGLRightCode")

                    'ROW Feature codes
                    ProposedFenceCode = globParamStrings.Value("ProposedFenceCode")
                    ProposedPerpetualEasementCode = globParamStrings.Value("ProposedPerpetualEasementCode")
                    ProposedLAROWCode = globParamStrings.Value("ProposedLAROWCode")
                    ProposedROWCode = globParamStrings.Value("ProposedROWCode")
                    ProposedTempEasementCode = globParamStrings.Value("ProposedTempEasementCode")
                    LicenseAgreementCode = globParamStrings.Value("LicenseAgreementCode")

                    ExistingEasmentCode = globParamStrings.Value("ExistingEasmentCode")
                    ExistingPropertyLineCode = globParamStrings.Value("ExistingPropertyLineCode")
                    ExistingLAROWCode = globParamStrings.Value("ExistingLAROWCode")
                    ExistingROWCode = globParamStrings.Value("ExistingROWCode")
                    WetlandCode = globParamStrings.Value("WetlandCode")
                    CenterlineCode = globParamStrings.Value("CenterlineCode")
                    BaselineSurveyCode = globParamStrings.Value("BaselineSurveyCode")

                    'Existing Feature codes
                    EOPCode = globParamStrings.Value("EOPCode")
                    ' At later stations, these assignments replace the field initializers with
                    ' what the start station stored. This includes the fallback strings that
                    ' differ from the initial field values.
                    MiscPavementCode = globParamStrings.Value("MiscPavementCode")
                    ShoulderCode = globParamStrings.Value("ShoulderCode")
                    FrontSWCode = globParamStrings.Value("FrontSWCode")
                    BackSWCode = globParamStrings.Value("BackSWCode")
                    BackCurbCode = globParamStrings.Value("BackCurbCode")
                    GuardRailCode = globParamStrings.Value("GuardRailCode")
                    TrafficSeparatorCode = globParamStrings.Value("TrafficSeparatorCode")
                    ExistingFenceCode = globParamStrings.Value("ExistingFenceCode")

                    'Feature Links
                    ExistingCurbAndGutterLinkCode = globParamStrings.Value("ExistingCurbAndGutterLinkCode")
                    ExistingMiscPavementLinkCode = globParamStrings.Value("ExistingMiscPavementLinkCode")
                    ExistingPavementLinkCode = globParamStrings.Value("ExistingPavementLinkCode")
                    ExistingTrafficSeparatorLinkCode = globParamStrings.Value("ExistingTrafficSeparatorLinkCode")
                    ExistingShoulderLinkCode = globParamStrings.Value("ExistingShoulderLinkCode")
                    ExistingSidewalkLinkCode = globParamStrings.Value("ExistingSidewalkLinkCode")
                    ExistingGuardrailLinkCode = globParamStrings.Value("ExistingGuardrailLinkCode")

                Catch ex As Exception
                End Try
            End If

            ' lnAr is created empty and never filled. The same empty array is passed to every Scan
            ' call in this method.
            Dim lnAr As String() = New String() {}
            Try
                ' The name read here is the logical name registered in GetLogicalNamesImplement.
                sTargetSurfaceID = surfaceInputs.Value("TargetSurface")
            Catch
                ' Without a target surface the error is recorded and nothing is drawn at this
                ' station.
                PELTELINSubAssemblyUtilities.FDOTSAUtilities.RecordError(corridorState, _
                    CType(-2147221500, Autodesk.Civil.Runtime.CorridorError), _
                    "TargetSurface", "PELTELINExistingFeatures")

                Exit Sub
            End Try

            ' Nothing earlier assigns oAlignmentID, so the alignment opened next depends on what
            ' this call does with its arguments.
            Dim oLeftTopOfGrindOffsetElev As New Autodesk.Civil.DatabaseServices.PointInMem
            PELTELINSubAssemblyUtilities.FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, oAlignmentID, oLeftTopOfGrindOffsetElev)
            ' The alignment is opened for read, with erased objects refused and locked layers
            ' allowed. It is the object every Scan call below measures stations and offsets
            ' against.
            Dim oAlignment As Autodesk.Civil.DatabaseServices.Alignment = _
                    tm.GetObject(oAlignmentID, _
                    Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead, _
                        False, True)


#End Region

#Region " Pavement "
            ' With search limits on and a limit layer given, LeftSearch and RightSearch shrink
            ' to the nearest limit line on each side, so every scan below stops there.
            ' Example: limit lines at offsets -40 and -25 narrow LeftSearch from 100 to 25. A
            ' side with no limit line found keeps its full width.
            If LimitOutput = True Then
                ' The limit step needs at least one name, and it checks only the first entry for
                ' emptiness.
                If SearchLimits.Length > 0 Then
                    If SearchLimits(0) <> "" Then
                        Dim targetObjIds As New ObjectIdCollection
                        Dim targetPoints As New Point3dCollection
                        ' closestDistance receives the signed offset from findClosestPoint and is
                        ' reused for the right side.
                        Dim closestDistance As Double
                        ' Scans the left half only; the right width passed is 0.
                        Scan(oAlignment, corridorState.CurrentStation, _
                                  LeftSearch, 0, _
                                  SearchLimits, searchEnts, lnAr, _
                                  targetPoints, targetObjIds, _
                                  IncludeXRefEntities, "")
                        If Not targetPoints Is Nothing Then
                            If targetPoints.Count > 0 Then
                                If findClosestPoint(corridorState, oAlignmentID, targetPoints, LeftSearch, _
                                                    closestDistance, "left") Then
                                    LeftSearch = Math.Abs(closestDistance)
                                End If
                            End If
                        End If
                        ' The same targetPoints and targetObjIds collections are passed again for
                        ' the right side. Any left points still in them are ignored, because the
                        ' "right" test accepts only offsets at or above zero.
                        Scan(oAlignment, corridorState.CurrentStation, _
                                  0, RightSearch, _
                                  SearchLimits, searchEnts, lnAr, _
                                  targetPoints, targetObjIds, _
                                  IncludeXRefEntities, "")
                        If Not targetPoints Is Nothing Then
                            If targetPoints.Count > 0 Then
                                If findClosestPoint(corridorState, oAlignmentID, targetPoints, RightSearch, _
                                                    closestDistance, "right") Then
                                    ' findClosestPoint accepts only offsets at or above zero
                                    ' for "right", so no absolute value is needed here.
                                    RightSearch = closestDistance
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' These are declared outside the If, so they exist, empty, even when the pavement list
            ' is empty. The later steps then see zero edges and fall back to pairing their own
            ' points.
            Dim paveObjs As New ObjectIdCollection
            Dim pavePts3d As New Point3dCollection
            ' This scan result is kept and passed to the separator, misc pavement and
            ' guardrail steps, which treat pavePts as edge pairs. Those steps run whatever
            ' count this scan gives.
            If pavementArray.Length > 0 Then Scan(oAlignment, corridorState.CurrentStation, _
                     LeftSearch, RightSearch, _
                     pavementArray, searchEnts, lnAr, _
                     pavePts3d, paveObjs, _
                     IncludeXRefEntities, "")

            If Not paveObjs Is Nothing Then
                ' Pavement is drawn only when the edge count is even and nonzero, so the
                ' points pair up as left and right edges. A thickness of zero or less skips
                ' both the drawing and the warning.
                If ((paveObjs.Count Mod 2 <> 0) Or (paveObjs.Count <= 0)) And _
                    (ExistPavementThickness > 0) Then
                    Dim sMessage As String = "Odd number of pavement lines " _
                            & "detected (" & paveObjs.Count.ToString & "), "
                    ' The message includes the count found. For example, three edges give "Odd
                    ' number of pavement lines detected (3), ".
                    corridorState.RecordError(CorridorError.Informational, _
                                                CorridorErrorLevel.Warning, _
                                                sMessage, _
                                                "Existing Features", True)
                Else
                    ' This branch is also reached when the thickness is zero or less, and the
                    ' inner test keeps that case from drawing. For example, four edges and a
                    ' thickness of 0.667 draw two pavement layers, for pairs (0,1) and (2,3).
                    If ExistPavementThickness > 0 Then
                        DrawExistingPavement(corridorState, oAlignmentID, sTargetSurfaceID, paveObjs, pavePts3d, _
                                                                      ExistPavementThickness)
                    End If
                End If
            End If
#End Region

#Region " Traffic Separators "

            ' A thickness of zero or less turns the whole separator step off, scan included.
            ' The misc pavement, curb, sidewalk and shoulder steps use the same switch.
            If TrafficSeparatorThickness > 0 Then
                Dim trafficObjIDs As New ObjectIdCollection
                Dim trafficPts3d As New Point3dCollection
                If separatorArray.Length > 0 Then Scan(oAlignment, corridorState.CurrentStation, _
                     LeftSearch, RightSearch, _
                     separatorArray, searchEnts, lnAr, trafficPts3d, _
                     trafficObjIDs, IncludeXRefEntities, "")
                ' Separators are drawn only when at least one crossing is found.
                ' DrawExistingTrafficSeparators then chooses between plain pairing and
                ' pavement-based placement, depending on how many pavement edges it was given.
                If Not trafficObjIDs Is Nothing Then
                    'New simplified code for drawing traffic separators
                    If trafficObjIDs.Count > 0 Then
                        DrawExistingTrafficSeparators(corridorState, oAlignmentID, sTargetSurfaceID, _
                                    trafficObjIDs, trafficPts3d, TrafficSeparatorThickness, paveObjs, pavePts3d)
                    End If
                End If
            End If

#End Region

#Region " Miscellaneous Pavement "

            If MiscPavementThickness > 0 Then
                Dim miscObjs As New ObjectIdCollection
                Dim miscPts As New Point3dCollection
                If miscArray.Length > 0 Then Scan(oAlignment, corridorState.CurrentStation, _
                         LeftSearch, RightSearch, _
                         miscArray, searchEnts, lnAr, _
                         miscPts, miscObjs, _
                         IncludeXRefEntities, "")
                If Not miscObjs Is Nothing Then
                    ' DrawExistingMiscPavement receives the pavement edges, so that misc pavement
                    ' lying in a gap between pavements spans the whole gap.
                    If miscObjs.Count > 0 Then
                        DrawExistingMiscPavement(corridorState, oAlignmentID, sTargetSurfaceID, _
                                                                      miscObjs, miscPts, MiscPavementThickness, _
                                                                      paveObjs, pavePts3d)
                    End If
                End If
            End If

#End Region

#Region "Guardrail "
            ' Guardrail has no thickness switch; only an empty layer list turns it off.
            Dim guardObjs As New ObjectIdCollection
            Dim guardPts As New Point3dCollection
            If guardrails.Length > 0 Then Scan(oAlignment, corridorState.CurrentStation, _
                 LeftSearch, RightSearch, _
                 guardrails, searchEnts, lnAr, _
                 guardPts, guardObjs, _
                 IncludeXRefEntities, "")
            ' pavePts3d is passed so that DrawGuardrail can flag a rail inside a pavement pair.
            ' With no pavement found, nothing is flagged.
            If Not guardObjs Is Nothing Then
                If guardObjs.Count > 0 Then 'Incorporation of Legacy code to re-draw guardrails
                    DrawGuardrail(corridorState, oAlignmentID, sTargetSurfaceID, _
                                guardObjs, guardPts, pavePts3d)

                End If
            End If

#End Region

#Region " Fence "

            'adds ROW features for fences (and characteristic points).  
            'Fences will become feature lines in the design file
            'Modifications of Legacy code - Does not add duplicate point to link
            If fenceArray.Length > 0 Then
                ' These collections are local to the fence block. The fence step runs before the
                ' ROW group and does not depend on DrawROWFeatures.
                Dim fenceObjs As New ObjectIdCollection
                Dim fencePts As New Point3dCollection

                Scan(oAlignment, corridorState.CurrentStation, _
                         LeftSearch, RightSearch, _
                         fenceArray, searchEnts, lnAr, _
                         fencePts, fenceObjs, _
                         IncludeXRefEntities, "")

                If fencePts.Count > 0 Then
                    ' Fence marks use corridorState.CurrentAlignmentId and sTargetSurfaceID
                    ' directly, not oAlignmentID.
                    DrawROWObjects(corridorState, corridorState.CurrentAlignmentId, _
                                   sTargetSurfaceID, fenceObjs, _
                                   fencePts, ExistingFenceCode, _
                                   XSectionLineHeight, XSectionLineOffset)
                End If

            End If
#End Region

#Region " Curb and Gutter "

            If CurbThickness > 0 Then
                Dim cgObjs As New ObjectIdCollection
                Dim cgPts As New Point3dCollection
                'object ids and points for the connector layer(s)
                Dim connectorObjs As New ObjectIdCollection
                Dim connectorPts As New Point3dCollection

                ' cgPts gathers the back-of-curb crossings that DrawExistingCurbAndGutter walks
                ' one by one.
                If cgArray.Length > 0 Then Scan(oAlignment, corridorState.CurrentStation, _
                    LeftSearch, RightSearch, _
                    cgArray, searchEnts, lnAr, _
                    cgPts, cgObjs, _
                    IncludeXRefEntities, "")
                'scans for objects on the connector layer(s) to be utilized in Draw Existing Curb and Gutter
                If curbArray.Length > 0 Then Scan(oAlignment, corridorState.CurrentStation, _
                    LeftSearch, RightSearch, _
                    curbArray, searchEnts, lnAr, _
                    connectorPts, connectorObjs, _
                    IncludeXRefEntities, "")
                ' Curb and gutter needs both back-of-curb and connector crossings; without a
                ' connector there is no second end to draw to.
                If Not cgObjs Is Nothing AndAlso cgObjs.Count > 0 AndAlso _
                    Not connectorObjs Is Nothing AndAlso connectorObjs.Count > 0 Then
                    ' The routine walks the back-of-curb points, not the connector points. A
                    ' connector with no curb nearby therefore draws nothing.
                    DrawExistingCurbAndGutter(corridorState, oAlignmentID, sTargetSurfaceID, _
                                                                                cgObjs, cgPts, _
                                                                                CurbThickness, _
                                                                                connectorObjs, connectorPts, _
                                                                                CurbSearchDistance)
                End If
            End If

#End Region

#Region " Sidewalk "
            'added sidewalk < only front and back
            If SidewalkThickness > 0 Then
                'Get front and back sidewalk points from profile
                Dim swBackObjs As New ObjectIdCollection
                ' There is one collection pair per list. An empty list leaves its pair empty, and
                ' DrawExistingSidewalk then treats that kind of edge as absent.
                Dim swBackPts As New Point3dCollection
                Dim swFrontObjs As New ObjectIdCollection
                Dim swFrontPts As New Point3dCollection
                Dim swConnectorObjs As New ObjectIdCollection
                Dim swConnectorPts As New Point3dCollection
                If SidewalkBackArray.Length > 0 Then Scan(oAlignment, corridorState.CurrentStation, _
                     LeftSearch, RightSearch, _
                     SidewalkBackArray, searchEnts, lnAr, _
                     swBackPts, swBackObjs, _
                     IncludeXRefEntities, "")
                If SidewalkFrontArray.Length > 0 Then Scan(oAlignment, corridorState.CurrentStation, _
                     LeftSearch, RightSearch, _
                     SidewalkFrontArray, searchEnts, lnAr, _
                     swFrontPts, swFrontObjs, _
                     IncludeXRefEntities, "")
                If connectorArray.Length > 0 Then Scan(oAlignment, corridorState.CurrentStation, _
                     LeftSearch, RightSearch, _
                     connectorArray, searchEnts, lnAr, _
                     swConnectorPts, swConnectorObjs, _
                     IncludeXRefEntities, "")

                ' Any one of the three lists is enough to call the drawing routine. With no
                ' back points, it goes straight to pairing the front points.
                If ((Not swBackObjs Is Nothing AndAlso swBackObjs.Count > 0) Or _
                    (Not swFrontObjs Is Nothing AndAlso swFrontObjs.Count > 0) Or _
                    (Not swConnectorObjs Is Nothing AndAlso swConnectorObjs.Count > 0)) Then

                    ' DrawExistingSidewalk empties swBackPts and removes matched front points from
                    ' swFrontPts and swFrontObjs. These collections are therefore not fit for
                    ' reuse after the call.
                    DrawExistingSidewalk(corridorState, oAlignmentID, sTargetSurfaceID, _
                                                                               swBackObjs, swBackPts, _
                                                                               SidewalkThickness, _
                                                                               swFrontObjs, swFrontPts, _
                                                                               swConnectorObjs, swConnectorPts, _
                                                                               SidewalkSearchDistance, _
                                                                               SidewalkSearchDistanceMinimum)
                End If
            End If

#End Region

#Region " Shoulder "
            'adds shoulder modified to look for connector object (Edge of Pavement layer) 
            'search within the specified distance (ShoulderSearchDistance) - skips if no connector found
            If ShoulderThickness > 0 Then
                Dim shoulderObjs As New ObjectIdCollection
                Dim shoulderPts As New Point3dCollection
                ' Shoulders are placed against pavement edges, so this scan reads the pavement
                ' layers; the shoulder layers are scanned below.
                If pavementArray.Length > 0 Then Scan(oAlignment, corridorState.CurrentStation, _
                     LeftSearch, RightSearch, _
                     pavementArray, searchEnts, lnAr, _
                     shoulderPts, shoulderObjs, _
                     IncludeXRefEntities, "")

                ' At least two pavement edges are needed before shoulders are looked for.
                If shoulderObjs.Count >= 2 Then
                    ' keepObjIDs and keepPts3d hold the shoulder-layer crossings. shoulderObjs and
                    ' shoulderPts hold the pavement edges they are joined to.
                    Dim keepObjIDs As New ObjectIdCollection
                    Dim keepPts3d As New Point3dCollection
                    If Not shoulderObjs Is Nothing AndAlso shoulderObjs.Count > 0 Then
                        If ShoulderArray.Length > 0 Then Scan(oAlignment, corridorState.CurrentStation, _
                             LeftSearch, RightSearch, _
                             ShoulderArray, searchEnts, lnAr, _
                             keepPts3d, keepObjIDs, _
                             IncludeXRefEntities, "")
                        ' The test checks that keepObjIDs exists, not that it has entries.
                        ' DrawExistingShoulder therefore also runs with no shoulder crossings, and
                        ' then finds nothing to join.
                        If Not keepObjIDs Is Nothing AndAlso shoulderObjs.Count > 0 Then
                            ' The argument order matters: pavement edges come first and shoulder
                            ' crossings second, matching the parameter order of
                            ' DrawExistingShoulder.
                            DrawExistingShoulder(corridorState, oAlignmentID, sTargetSurfaceID,
                                                              shoulderObjs, shoulderPts,
                                                              keepObjIDs, keepPts3d,
                                                              ShoulderThickness, ShoulderSearchDistance)
                        End If
                    End If

                End If
            End If

#End Region

#Region " ROW Features "
            ' ROW lines are marked with points and short links, not drawn as layers. Each
            ' category below scans into fresh collections, so one category's crossings never
            ' reach another's call.
            If ROWFeatures = 1 Then

                'Target Surface
                Try
                    ' This reads the same input as sTargetSurfaceID above, which has already
                    ' succeeded or ended the station.
                    DrawSurfaceID = surfaceInputs.Value("TargetSurface")
                Catch ex As System.Exception
                    ' A failure here is recorded, but the ROW categories below still run, with
                    ' DrawSurfaceID left as it was.
                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.RecordError(corridorState, _
                            CType(-2147221500, Autodesk.Civil.Runtime.CorridorError), _
                            "TargetSurface", "PELTELINExistingFeatures")

                End Try

                Dim ROWObjs As New ObjectIdCollection
                Dim ROWPts As New Point3dCollection

                '    '****************** Draw Existing Easements *****************************
                If easementLineArray.Length > 0 Then
                    ROWObjs = New ObjectIdCollection
                    ROWPts = New Point3dCollection

                    Scan(oAlignment, corridorState.CurrentStation, _
                         LeftSearch, RightSearch, _
                         easementLineArray, searchEnts, lnAr, _
                         ROWPts, ROWObjs, _
                         IncludeXRefEntities, "")

                    ' Marks are added only where a crossing point was found. An empty scan draws
                    ' nothing for this category.
                    If ROWPts.Count > 0 Then
                        ' The ROW group passes corridorState.CurrentAlignmentId and DrawSurfaceID.
                        ' It does not use the oAlignmentID and sTargetSurfaceID of the feature
                        ' steps.
                        DrawROWObjects(corridorState, corridorState.CurrentAlignmentId, _
                                       DrawSurfaceID, ROWObjs, _
                                       ROWPts, ExistingEasmentCode, _
                                       XSectionLineHeight, XSectionLineOffset)
                    End If
                End If

                '    '****************** Draw Property Lines *****************************
                If propertyLineArray.Length > 0 Then
                    ROWObjs = New ObjectIdCollection
                    ROWPts = New Point3dCollection
                    ' Property line crossings are coded ExistingPropertyLineCode, on the marker
                    ' point and on its link.
                    Scan(oAlignment, corridorState.CurrentStation, _
                         LeftSearch, RightSearch, _
                         propertyLineArray, searchEnts, lnAr, _
                         ROWPts, ROWObjs, _
                         IncludeXRefEntities, "")

                    If ROWPts.Count > 0 Then
                        DrawROWObjects(corridorState, corridorState.CurrentAlignmentId, _
                                       DrawSurfaceID, ROWObjs, _
                                       ROWPts, ExistingPropertyLineCode, _
                                       XSectionLineHeight, XSectionLineOffset)
                    End If
                End If

                '    '****************** Draw Existing ROW LA Lines *****************************
                If ROWLALineArray.Length > 0 Then
                    ROWObjs = New ObjectIdCollection
                    ROWPts = New Point3dCollection
                    ' Existing limited access ROW lines are scanned into fresh collections and
                    ' coded ExistingLAROWCode.
                    Scan(oAlignment, corridorState.CurrentStation, _
                         LeftSearch, RightSearch, _
                         ROWLALineArray, searchEnts, lnAr, _
                         ROWPts, ROWObjs, _
                         IncludeXRefEntities, "")

                    If ROWPts.Count > 0 Then
                        DrawROWObjects(corridorState, corridorState.CurrentAlignmentId, _
                                       DrawSurfaceID, ROWObjs, _
                                       ROWPts, ExistingLAROWCode, _
                                       XSectionLineHeight, XSectionLineOffset)
                    End If
                End If

                '    '****************** Draw Existing ROW Lines *****************************
                If ROWLineArray.Length > 0 Then
                    ROWObjs = New ObjectIdCollection
                    ROWPts = New Point3dCollection
                    ' Existing ROW lines follow the same pattern, with ExistingROWCode.
                    Scan(oAlignment, corridorState.CurrentStation, _
                         LeftSearch, RightSearch, _
                         ROWLineArray, searchEnts, lnAr, _
                         ROWPts, ROWObjs, _
                         IncludeXRefEntities, "")

                    If ROWPts.Count > 0 Then
                        DrawROWObjects(corridorState, corridorState.CurrentAlignmentId, _
                                       DrawSurfaceID, ROWObjs, _
                                       ROWPts, ExistingROWCode, _
                                       XSectionLineHeight, XSectionLineOffset)
                    End If
                End If

                '    '****************** Draw Wetland Lines *****************************
                If wetlandsLineArray.Length > 0 Then
                    ROWObjs = New ObjectIdCollection
                    ROWPts = New Point3dCollection
                    ' Wetland boundary crossings get WetlandCode, which starts as "Existing
                    ' Wetland".
                    Scan(oAlignment, corridorState.CurrentStation, _
                         LeftSearch, RightSearch, _
                         wetlandsLineArray, searchEnts, lnAr, _
                         ROWPts, ROWObjs, _
                         IncludeXRefEntities, "")

                    If ROWPts.Count > 0 Then
                        DrawROWObjects(corridorState, corridorState.CurrentAlignmentId, _
                                       DrawSurfaceID, ROWObjs, _
                                       ROWPts, WetlandCode, _
                                       XSectionLineHeight, XSectionLineOffset)
                    End If
                End If


                '    '****************** Draw License Agreement Lines *****************************
                If licenseLineArray.Length > 0 Then
                    ROWObjs = New ObjectIdCollection
                    ROWPts = New Point3dCollection
                    ' License agreement lines are marked with LicenseAgreementCode.
                    Scan(oAlignment, corridorState.CurrentStation, _
                         LeftSearch, RightSearch, _
                         licenseLineArray, searchEnts, lnAr, _
                         ROWPts, ROWObjs, _
                         IncludeXRefEntities, "")

                    If ROWPts.Count > 0 Then
                        DrawROWObjects(corridorState, corridorState.CurrentAlignmentId, _
                                       DrawSurfaceID, ROWObjs, _
                                       ROWPts, LicenseAgreementCode, _
                                       XSectionLineHeight, XSectionLineOffset)
                    End If
                End If

                '    '****************** Draw Proposed Perp Ease Lines *****************************
                If proposedPerpEaseLineArray.Length > 0 Then
                    ROWObjs = New ObjectIdCollection
                    ROWPts = New Point3dCollection
                    ' Proposed perpetual easement lines are marked with
                    ' ProposedPerpetualEasementCode.
                    Scan(oAlignment, corridorState.CurrentStation, _
                         LeftSearch, RightSearch, _
                         proposedPerpEaseLineArray, searchEnts, lnAr, _
                         ROWPts, ROWObjs, _
                         IncludeXRefEntities, "")

                    If ROWPts.Count > 0 Then
                        DrawROWObjects(corridorState, corridorState.CurrentAlignmentId, _
                                       DrawSurfaceID, ROWObjs, _
                                       ROWPts, ProposedPerpetualEasementCode, _
                                       XSectionLineHeight, XSectionLineOffset)
                    End If
                End If

                '    '****************** Draw Proposed Temp Ease Lines *****************************
                If proposedTempEaseLineArray.Length > 0 Then
                    ROWObjs = New ObjectIdCollection
                    ROWPts = New Point3dCollection
                    ' Proposed temporary easement lines are marked with ProposedTempEasementCode.
                    Scan(oAlignment, corridorState.CurrentStation, _
                         LeftSearch, RightSearch, _
                         proposedTempEaseLineArray, searchEnts, lnAr, _
                         ROWPts, ROWObjs, _
                         IncludeXRefEntities, "")

                    If ROWPts.Count > 0 Then
                        DrawROWObjects(corridorState, corridorState.CurrentAlignmentId, _
                                       DrawSurfaceID, ROWObjs, _
                                       ROWPts, ProposedTempEasementCode, _
                                       XSectionLineHeight, XSectionLineOffset)
                    End If
                End If

                '    '****************** Draw Proposed ROW Lines *****************************
                If proposedROWLineArray.Length > 0 Then
                    ' This category has its own Try, unlike the other ROW categories. An exception
                    ' while scanning or marking proposed ROW lines ends only this category, and
                    ' the later ones still run.
                    Try
                        ROWObjs = New ObjectIdCollection
                        ROWPts = New Point3dCollection
                        Scan(oAlignment, corridorState.CurrentStation, _
                             LeftSearch, RightSearch, _
                             proposedROWLineArray, searchEnts, lnAr, _
                             ROWPts, ROWObjs, _
                             IncludeXRefEntities, "")

                        If ROWPts.Count > 0 Then
                            DrawROWObjects(corridorState, corridorState.CurrentAlignmentId, _
                                           DrawSurfaceID, ROWObjs, _
                                           ROWPts, ProposedROWCode, _
                                           XSectionLineHeight, XSectionLineOffset)
                        End If
                    Catch ex As Exception
                        Dim y As Integer = 0
                    End Try
                End If

                '    '****************** Draw Proposed ROW LA Lines *****************************
                If proposedROWLAArray.Length > 0 Then
                    ROWObjs = New ObjectIdCollection
                    ROWPts = New Point3dCollection
                    ' Proposed limited access ROW lines are marked with ProposedLAROWCode.
                    Scan(oAlignment, corridorState.CurrentStation, _
                         LeftSearch, RightSearch, _
                         proposedROWLAArray, searchEnts, lnAr, _
                         ROWPts, ROWObjs, _
                         IncludeXRefEntities, "")

                    If ROWPts.Count > 0 Then
                        DrawROWObjects(corridorState, corridorState.CurrentAlignmentId, _
                                       DrawSurfaceID, ROWObjs, _
                                       ROWPts, ProposedLAROWCode, _
                                       XSectionLineHeight, XSectionLineOffset)
                    End If
                End If

                '    '****************** Draw Proposed Fence Lines *****************************
                If proposedFenceLineArray.Length > 0 Then
                    ROWObjs = New ObjectIdCollection
                    ROWPts = New Point3dCollection
                    ' Proposed fence lines are marked here, separately from the existing fence
                    ' drawn in the Fence region.
                    Scan(oAlignment, corridorState.CurrentStation, _
                         LeftSearch, RightSearch, _
                         proposedFenceLineArray, searchEnts, lnAr, _
                         ROWPts, ROWObjs, _
                         IncludeXRefEntities, "")

                    If ROWPts.Count > 0 Then
                        DrawROWObjects(corridorState, corridorState.CurrentAlignmentId, _
                                       DrawSurfaceID, ROWObjs, _
                                       ROWPts, ProposedFenceCode, _
                                       XSectionLineHeight, XSectionLineOffset)
                    End If
                End If

                '    '****************** Draw Alignment Lines *****************************
                If centerlineArray.Length > 0 Then
                    ROWObjs = New ObjectIdCollection
                    ROWPts = New Point3dCollection
                    ' Centerline crossings get CenterlineCode with the normal link length.
                    Scan(oAlignment, corridorState.CurrentStation, _
                         LeftSearch, RightSearch, _
                         centerlineArray, searchEnts, lnAr, _
                         ROWPts, ROWObjs, _
                         IncludeXRefEntities, "")

                    If ROWPts.Count > 0 Then
                        DrawROWObjects(corridorState, corridorState.CurrentAlignmentId, _
                                       DrawSurfaceID, ROWObjs, _
                                       ROWPts, CenterlineCode, _
                                       XSectionLineHeight, XSectionLineOffset)
                    End If
                End If
                If baselineSurveyArray.Length > 0 Then
                    ROWObjs = New ObjectIdCollection
                    ROWPts = New Point3dCollection
                    ' Baseline survey lines are scanned like the others; only the DrawROWObjects
                    ' call below differs.
                    Scan(oAlignment, corridorState.CurrentStation, _
                         LeftSearch, RightSearch, _
                         baselineSurveyArray, searchEnts, lnAr, _
                         ROWPts, ROWObjs, _
                         IncludeXRefEntities, "")

                    If ROWPts.Count > 0 Then
                        ' lineOffset is 0 here, so a baseline survey crossing gets a link with
                        ' both ends at the surface point.
                        DrawROWObjects(corridorState, corridorState.CurrentAlignmentId, _
                                       DrawSurfaceID, ROWObjs, _
                                       ROWPts, BaselineSurveyCode, _
                                       XSectionLineHeight, 0)
                    End If
                End If

                '    '****************** Draw PGL Lines *****************************

                ''' left side pgl
                If pglLeftArray.Length > 0 Then
                    ROWObjs = New ObjectIdCollection
                    ROWPts = New Point3dCollection
                    ' Left PGL crossings get PGLLeftCode. This is the code published for later
                    ' subassemblies, so the crossing marks them where they expect it.
                    Scan(oAlignment, corridorState.CurrentStation, _
                         LeftSearch, RightSearch, _
                         pglLeftArray, searchEnts, lnAr, _
                         ROWPts, ROWObjs, _
                         IncludeXRefEntities, "")

                    If ROWPts.Count > 0 Then
                        DrawROWObjects(corridorState, corridorState.CurrentAlignmentId, _
                                       DrawSurfaceID, ROWObjs, _
                                       ROWPts, PGLLeftCode, _
                                       XSectionLineHeight, XSectionLineOffset)
                    End If

                End If


                ' Right side pgl
                If pglRightArray.Length > 0 Then
                    ROWObjs = New ObjectIdCollection
                    ROWPts = New Point3dCollection
                    ' Right PGL crossings get PGLRightCode, the right-hand counterpart of the left
                    ' PGL marks.
                    Scan(oAlignment, corridorState.CurrentStation, _
                         LeftSearch, RightSearch, _
                         pglRightArray, searchEnts, lnAr, _
                         ROWPts, ROWObjs, _
                         IncludeXRefEntities, "")

                    If ROWPts.Count > 0 Then
                        DrawROWObjects(corridorState, corridorState.CurrentAlignmentId, _
                                       DrawSurfaceID, ROWObjs, _
                                       ROWPts, PGLRightCode, _
                                       XSectionLineHeight, XSectionLineOffset)
                    End If

                End If
            End If
#End Region

        Catch ex As Exception
            Dim x As Integer = 0
        End Try
    End Sub

#Region " Accessory Routines "

#Region " Drawing Procedures "
    ''' <summary>
    ''' Draws one surface-following pavement layer per pair of edge points (0,1), (2,3) and so
    ''' on, with EOPCode at both ends. DrawImplement calls it only with an even, nonzero object
    ''' count.
    ''' </summary>
    Sub DrawExistingPavement(ByVal corridorstate As Autodesk.Civil.Runtime.CorridorState,
                             ByRef oAlignmentId As ObjectId, _
                             ByVal oTargetSurfaceID As ObjectId, _
                             ByVal objIDs As ObjectIdCollection, _
                             ByVal pts As Point3dCollection, _
                             ByVal pavementDepth As Double)

        ' Each drawing routine gets its own transaction manager from the working database, rather
        ' than sharing the one in DrawImplement.
        Dim tm As TransactionManager = _
                HostApplicationServices.WorkingDatabase.TransactionManager
        Dim CorridorPoints As PointCollection = corridorState.Points
        Dim CorridorLinks As LinkCollection = corridorState.Links

        ' These hold absolute offsets from StationOffset. DrawSurfaceFollowingLinks later
        ' subtracts the origin offset.
        Dim leftOffset As Double
        Dim rightOffset As Double

        Dim oLeftTopOfGrindOffsetElev As New PointInMem
        Dim oLeftOffsetElev As New PointInMem
        Dim oRightOffsetElev As New PointInMem
        PELTELINSubAssemblyUtilities.FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, oAlignmentId, oLeftTopOfGrindOffsetElev)
        ' The transaction only serves to read the alignment. It ends at End Using without a
        ' Commit.
        Using acTr As Transaction = tm.StartTransaction()
            Dim alignment As Alignment = DirectCast(acTr.GetObject(oAlignmentId, OpenMode.ForRead, False, True), Alignment)

            ' Step 2 makes each pass take one left edge and one right edge, so pts.Count must
            ' be even.
            For i As Integer = 0 To pts.Count - 1 Step 2

                ' Only the offset that StationOffset gives is kept. The PointInMem station is then
                ' set to the corridor's current station, so both ends lie on this section.
                alignment.StationOffset(pts(i).X, pts(i).Y, 0.0, corridorState.CurrentStation, leftOffset)
                oLeftOffsetElev.Station = corridorState.CurrentStation
                oLeftOffsetElev.Offset = leftOffset
                ' Elevation is seeded with the corridor's current elevation.
                ' CalcElevationOnSurface is then called with the same station, offset and
                ' elevation members for the target surface.
                oLeftOffsetElev.Elevation = corridorState.CurrentElevation
                PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                        oLeftOffsetElev.Station, oLeftOffsetElev.Offset, oLeftOffsetElev.Elevation)

                alignment.StationOffset(pts(i + 1).X, pts(i + 1).Y, 0.0, corridorState.CurrentStation, rightOffset)
                oRightOffsetElev.Station = corridorState.CurrentStation
                oRightOffsetElev.Offset = rightOffset
                oRightOffsetElev.Elevation = corridorState.CurrentElevation
                PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                        oRightOffsetElev.Station, oRightOffsetElev.Offset, oRightOffsetElev.Elevation)

                ' For example, edges at offsets -12 and 12 give one layer from -12 to 12. It has
                ' EOPCode at both top ends and ExistingPavementLinkCode on every link.
                DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElev, oRightOffsetElev, _
                        EOPCode, EOPCode, _
                        ExistingPavementLinkCode, pavementDepth)

            Next i

        End Using

    End Sub
    ''' <summary>
    ''' Draws traffic separators as flat-bottomed boxes through DrawHorizontalLinks. With fewer than
    ''' two pavement objects, it pairs the separator points in order. Otherwise it places each pair
    ''' against the pavement edges in pavePts: across a whole gap between pavements, or between its
    ''' own points when both lie outside every gap. A point inside a pavement pair is flagged.
    ''' </summary>
    Sub DrawExistingTrafficSeparators(ByVal corridorstate As Autodesk.Civil.Runtime.CorridorState,
                             ByRef oAlignmentId As ObjectId, _
                             ByVal oTargetSurfaceID As ObjectId, _
                             ByVal objIDs As ObjectIdCollection, _
                             ByVal pts As Point3dCollection,
                             ByVal trafficSeparatorDepth As Double,
                             ByVal paveObjs As ObjectIdCollection,
                             ByVal pavePts As Point3dCollection)

        Dim tm As TransactionManager = _
                HostApplicationServices.WorkingDatabase.TransactionManager
        Dim CorridorPoints As PointCollection = corridorState.Points
        Dim CorridorLinks As LinkCollection = corridorState.Links

        Dim leftOffset As Double
        Dim rightOffset As Double

        Dim oLeftTopOfGrindOffsetElev As New PointInMem
        Dim oLeftOffsetElev As New PointInMem
        Dim oRightOffsetElev As New PointInMem
        PELTELINSubAssemblyUtilities.FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, oAlignmentId, oLeftTopOfGrindOffsetElev)

        ' pieceLeftOffset and pieceRightOffset hold the end offsets chosen in the pavement-based
        ' branch. errorOffset holds the offset of a flagged point.
        Dim pieceLeftOffset As Double
        Dim pieceRightOffset As Double
        Dim errorOffset As Double
        Using acTr As Transaction = tm.StartTransaction()
            Dim alignment As Alignment = DirectCast(acTr.GetObject(oAlignmentId, OpenMode.ForRead, False, True), Alignment)
            ' With fewer than two pavement objects, separator points are taken as left and
            ' right pairs (0,1), (2,3) and so on; an odd last point is left out.
            If paveObjs Is Nothing Or paveObjs.Count < 2 Then
                ' For example, five points give the pairs (0,1) and (2,3) and leave point 4
                ' undrawn, while a single point gives no pass at all.
                For i As Integer = 0 To pts.Count - 2 Step 2

                    alignment.StationOffset(pts(i).X, pts(i).Y, 0.0, corridorState.CurrentStation, leftOffset)
                    oLeftOffsetElev.Station = corridorState.CurrentStation
                    oLeftOffsetElev.Offset = leftOffset
                    oLeftOffsetElev.Elevation = corridorState.CurrentElevation
                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                            oLeftOffsetElev.Station, oLeftOffsetElev.Offset, oLeftOffsetElev.Elevation)

                    alignment.StationOffset(pts(i + 1).X, pts(i + 1).Y, 0.0, corridorState.CurrentStation, rightOffset)
                    oRightOffsetElev.Station = corridorState.CurrentStation
                    oRightOffsetElev.Offset = rightOffset
                    oRightOffsetElev.Elevation = corridorState.CurrentElevation
                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                            oRightOffsetElev.Station, oRightOffsetElev.Offset, oRightOffsetElev.Elevation)

                    ' Side "" hangs the box bottom trafficSeparatorDepth below the lower of
                    ' the two ends.
                    DrawHorizontalLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElev, oRightOffsetElev, _
                            TrafficSeparatorCode, TrafficSeparatorCode, _
                            TrafficSeparatorCode, trafficSeparatorDepth, "")

                Next i
            Else
                ' With at least two pavement edges, separator points are placed against the
                ' pavement. Each pass examines pts(i) and pts(i + 1).
                For i As Integer = 0 To pts.Count - 2
                    ' After a drawn pair, the body also advances the loop variable, so that pair's
                    ' second point is not examined again. Both sides of the And are evaluated, so
                    ' both points are always tested.
                    If pointInsidePavementStructure(corridorState, oAlignmentId, pts(i), pavePts) = False And _
                        pointInsidePavementStructure(corridorState, oAlignmentId, pts(i + 1), pavePts) = False Then


                        Dim leftPavIndex As Integer
                        Dim rightPavIndex As Integer
                        Dim insidePavement As Boolean
                        ' This finds the neighbouring pair of pavement edges whose offsets bracket
                        ' the first point. leftPavIndex and rightPavIndex are meaningful only when
                        ' insidePavement comes back True.
                        returnSurroundingPavementPoints(corridorState, oAlignmentId, pavePts, pts(i), leftPavIndex, rightPavIndex, insidePavement)
                        Dim leftPavIndex2 As Integer
                        Dim rightPavIndex2 As Integer
                        Dim insidePavement2 As Boolean

                        returnSurroundingPavementPoints(corridorState, oAlignmentId, pavePts, pts(i + 1), leftPavIndex2, rightPavIndex2, insidePavement2)
                        ' Both points lie in the same gap between neighbouring pavement edges.
                        ' The separator is then drawn across the whole gap, from pavement
                        ' point leftPavIndex to rightPavIndex, not between its own two points.
                        ' Example: edges -24, -12, 12, 24 and separator points at -4 and 4
                        ' give a separator from -12 to 12.
                        If insidePavement = True AndAlso insidePavement2 = True AndAlso leftPavIndex = leftPavIndex2 AndAlso rightPavIndex = rightPavIndex2 Then

                            ' Both ends come from pavePts, the pavement edges, and not from the
                            ' separator's own points.
                            alignment.StationOffset(pavePts(leftPavIndex).X, pavePts(leftPavIndex).Y, 0.0, corridorState.CurrentStation, pieceLeftOffset)
                            oLeftOffsetElev.Station = corridorState.CurrentStation
                            oLeftOffsetElev.Offset = pieceLeftOffset
                            oLeftOffsetElev.Elevation = corridorState.CurrentElevation
                            PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                    oLeftOffsetElev.Station, oLeftOffsetElev.Offset, oLeftOffsetElev.Elevation)

                            alignment.StationOffset(pavePts(rightPavIndex).X, pavePts(rightPavIndex).Y, 0.0, corridorState.CurrentStation, pieceRightOffset)
                            oRightOffsetElev.Station = corridorState.CurrentStation
                            oRightOffsetElev.Offset = pieceRightOffset
                            oRightOffsetElev.Elevation = corridorState.CurrentElevation
                            PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                    oRightOffsetElev.Station, oRightOffsetElev.Offset, oRightOffsetElev.Elevation)

                            ' The pavement-based branches give their links
                            ' ExistingTrafficSeparatorLinkCode, while the simple pairing branch
                            ' gives them TrafficSeparatorCode.
                            DrawHorizontalLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElev, oRightOffsetElev, _
                                                                                       TrafficSeparatorCode, TrafficSeparatorCode, _
                                                                                       ExistingTrafficSeparatorLinkCode, trafficSeparatorDepth, "")
                            ' Together with the For step, this moves on two points. After pts(0)
                            ' and pts(1) are drawn, the next pass starts at pts(2).
                            i = i + 1
                        ElseIf insidePavement = False And insidePavement2 = False Then
                            ' Here both points lie outside every span between neighbouring edges,
                            ' such as beyond the outermost edge. With edges -24, -12, 12, 24 and
                            ' points 26 and 30, the separator runs from 26 to 30. If one point is
                            ' in a gap and the other is not, or they sit in different gaps,
                            ' nothing is drawn and the loop advances by one point.
                            alignment.StationOffset(pts(i).X, pts(i).Y, 0.0, corridorState.CurrentStation, pieceLeftOffset)
                            oLeftOffsetElev.Station = corridorState.CurrentStation
                            oLeftOffsetElev.Offset = pieceLeftOffset

                            oLeftOffsetElev.Elevation = corridorState.CurrentElevation
                            PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                    oLeftOffsetElev.Station, oLeftOffsetElev.Offset, oLeftOffsetElev.Elevation)

                            alignment.StationOffset(pts(i + 1).X, pts(i + 1).Y, 0.0, corridorState.CurrentStation, pieceRightOffset)
                            oRightOffsetElev.Station = corridorState.CurrentStation
                            oRightOffsetElev.Offset = pieceRightOffset
                            oRightOffsetElev.Elevation = corridorState.CurrentElevation
                            PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                    oRightOffsetElev.Station, oRightOffsetElev.Offset, oRightOffsetElev.Elevation)

                            DrawHorizontalLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElev, oRightOffsetElev, _
                                                TrafficSeparatorCode, TrafficSeparatorCode, _
                                                ExistingTrafficSeparatorLinkCode, trafficSeparatorDepth, "")
                            ' The loop again skips the partner point, as in the gap branch.
                            i = i + 1
                        End If
                    Else
                        ' A point inside a pavement pair gets no separator. Instead, a 5-unit
                        ' vertical link coded Error is added at its offset, so the clash shows
                        ' in the section.
                        Dim oLeftOffsetElevTmp As New PointInMem
                        ' The marker is placed at pts(i). Because the loop then advances by one,
                        ' each later point is tested again when it becomes pts(i) on its own pass.
                        alignment.StationOffset(pts(i).X, pts(i).Y, 0.0, corridorState.CurrentStation, errorOffset)
                        oLeftOffsetElevTmp.Station = corridorState.CurrentStation
                        oLeftOffsetElevTmp.Offset = errorOffset

                        oLeftOffsetElevTmp.Elevation = corridorState.CurrentElevation
                        PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                oLeftOffsetElevTmp.Station, oLeftOffsetElevTmp.Offset, oLeftOffsetElevTmp.Elevation)

                        Dim p1 As Autodesk.Civil.DatabaseServices.Point = CorridorPoints.Add(oLeftOffsetElevTmp.Offset, oLeftOffsetElevTmp.Elevation, "Error")
                        Dim p2 As Autodesk.Civil.DatabaseServices.Point = CorridorPoints.Add(oLeftOffsetElevTmp.Offset, oLeftOffsetElevTmp.Elevation + 5, "Error")
                        CorridorLinks.Add(p1, p2, "Error")
                    End If
                Next
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Uses the same placement rules against pavePts as DrawExistingTrafficSeparators. Misc
    ''' pavement, however, is drawn with DrawSurfaceFollowingLinks, so its bottom follows the
    ''' ground miscPavementDepth below it rather than lying flat.
    ''' </summary>
    Sub DrawExistingMiscPavement(ByVal corridorstate As Autodesk.Civil.Runtime.CorridorState,
                             ByRef oAlignmentId As ObjectId, _
                             ByVal oTargetSurfaceID As ObjectId, _
                             ByVal objIDs As ObjectIdCollection, _
                             ByVal pts As Point3dCollection,
                             ByVal miscPavementDepth As Double, _
                             ByVal paveObjs As ObjectIdCollection,
                             ByVal pavePts As Point3dCollection)

        ' The setup is the same as in the separator routine. The differences are the drawing call,
        ' DrawSurfaceFollowingLinks, and the use of MiscPavementCode throughout.
        Dim tm As TransactionManager = _
                HostApplicationServices.WorkingDatabase.TransactionManager
        Dim CorridorPoints As PointCollection = corridorState.Points
        Dim CorridorLinks As LinkCollection = corridorState.Links

        Dim leftOffset As Double
        Dim rightOffset As Double

        Dim oLeftTopOfGrindOffsetElev As New PointInMem
        Dim oLeftOffsetElev As New PointInMem
        Dim oRightOffsetElev As New PointInMem
        PELTELINSubAssemblyUtilities.FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, oAlignmentId, oLeftTopOfGrindOffsetElev)

        Dim pieceLeftOffset As Double
        Dim pieceRightOffset As Double
        Dim errorOffset As Double
        Using acTr As Transaction = tm.StartTransaction()
            Dim alignment As Alignment = DirectCast(acTr.GetObject(oAlignmentId, OpenMode.ForRead, False, True), Alignment)
            ' With fewer than two pavement objects, misc pavement points are paired (0,1),
            ' (2,3) and so on; an odd last point is left out.
            If paveObjs Is Nothing Or paveObjs.Count < 2 Then
                ' For example, misc points at -30, -26 and -18 give one piece from -30 to -26. The
                ' point at -18 has no partner and is not drawn.
                For i As Integer = 0 To pts.Count - 2 Step 2

                    alignment.StationOffset(pts(i).X, pts(i).Y, 0.0, corridorState.CurrentStation, leftOffset)
                    oLeftOffsetElev.Station = corridorState.CurrentStation
                    oLeftOffsetElev.Offset = leftOffset
                    oLeftOffsetElev.Elevation = corridorState.CurrentElevation
                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                            oLeftOffsetElev.Station, oLeftOffsetElev.Offset, oLeftOffsetElev.Elevation)

                    alignment.StationOffset(pts(i + 1).X, pts(i + 1).Y, 0.0, corridorState.CurrentStation, rightOffset)
                    oRightOffsetElev.Station = corridorState.CurrentStation
                    oRightOffsetElev.Offset = rightOffset
                    oRightOffsetElev.Elevation = corridorState.CurrentElevation
                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                            oRightOffsetElev.Station, oRightOffsetElev.Offset, oRightOffsetElev.Elevation)

                    ' MiscPavementCode serves as both point codes and the link code, in this
                    ' branch and in the pavement-based ones.
                    DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElev, oRightOffsetElev, _
                            MiscPavementCode, MiscPavementCode, _
                            MiscPavementCode, miscPavementDepth)

                Next i
            Else
                ' Each pass looks at pts(i) and pts(i + 1). A drawn pair advances the loop by two,
                ' and any other outcome by one.
                For i As Integer = 0 To pts.Count - 2
                    If pointInsidePavementStructure(corridorState, oAlignmentId, pts(i), pavePts) = False And _
                        pointInsidePavementStructure(corridorState, oAlignmentId, pts(i + 1), pavePts) = False Then


                        Dim leftPavIndex As Integer
                        Dim rightPavIndex As Integer
                        Dim insidePavement As Boolean
                        ' This returns the pavement gap bracketing the first misc point. The call
                        ' for the second point follows, and the two results are compared.
                        returnSurroundingPavementPoints(corridorState, oAlignmentId, pavePts, pts(i), leftPavIndex, rightPavIndex, insidePavement)
                        Dim leftPavIndex2 As Integer
                        Dim rightPavIndex2 As Integer
                        Dim insidePavement2 As Boolean

                        returnSurroundingPavementPoints(corridorState, oAlignmentId, pavePts, pts(i + 1), leftPavIndex2, rightPavIndex2, insidePavement2)
                        ' Both points lie in the same gap between pavement edges, so the misc
                        ' pavement fills that gap from edge to edge, as traffic separators do.
                        If insidePavement = True AndAlso insidePavement2 = True AndAlso leftPavIndex = leftPavIndex2 AndAlso rightPavIndex = rightPavIndex2 Then

                            ' For example, pavement edges -24, -12, 12, 24 and misc points at -5
                            ' and 5 give misc pavement from -12 to 12, with its bottom following
                            ' the ground miscPavementDepth below.
                            alignment.StationOffset(pavePts(leftPavIndex).X, pavePts(leftPavIndex).Y, 0.0, corridorState.CurrentStation, pieceLeftOffset)
                            oLeftOffsetElev.Station = corridorState.CurrentStation
                            oLeftOffsetElev.Offset = pieceLeftOffset
                            oLeftOffsetElev.Elevation = corridorState.CurrentElevation
                            PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                    oLeftOffsetElev.Station, oLeftOffsetElev.Offset, oLeftOffsetElev.Elevation)

                            alignment.StationOffset(pavePts(rightPavIndex).X, pavePts(rightPavIndex).Y, 0.0, corridorState.CurrentStation, pieceRightOffset)
                            oRightOffsetElev.Station = corridorState.CurrentStation
                            oRightOffsetElev.Offset = pieceRightOffset
                            oRightOffsetElev.Elevation = corridorState.CurrentElevation
                            PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                    oRightOffsetElev.Station, oRightOffsetElev.Offset, oRightOffsetElev.Elevation)

                            DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElev, oRightOffsetElev, _
                                                                                       MiscPavementCode, MiscPavementCode, _
                                                                                       MiscPavementCode, miscPavementDepth)
                            i = i + 1
                        ElseIf insidePavement = False And insidePavement2 = False Then
                            ' Both points lie outside every gap, so the piece runs between the
                            ' misc points themselves.
                            alignment.StationOffset(pts(i).X, pts(i).Y, 0.0, corridorState.CurrentStation, pieceLeftOffset)
                            oLeftOffsetElev.Station = corridorState.CurrentStation
                            oLeftOffsetElev.Offset = pieceLeftOffset

                            oLeftOffsetElev.Elevation = corridorState.CurrentElevation
                            PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                    oLeftOffsetElev.Station, oLeftOffsetElev.Offset, oLeftOffsetElev.Elevation)

                            alignment.StationOffset(pts(i + 1).X, pts(i + 1).Y, 0.0, corridorState.CurrentStation, pieceRightOffset)
                            oRightOffsetElev.Station = corridorState.CurrentStation
                            oRightOffsetElev.Offset = pieceRightOffset
                            oRightOffsetElev.Elevation = corridorState.CurrentElevation
                            PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                    oRightOffsetElev.Station, oRightOffsetElev.Offset, oRightOffsetElev.Elevation)

                            DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElev, oRightOffsetElev, _
                                                                                       MiscPavementCode, MiscPavementCode, _
                                                                                                      MiscPavementCode, miscPavementDepth)
                            ' This skips the second point of the drawn pair.
                            i = i + 1
                        End If
                    Else
                        ' A point inside a pavement pair is flagged with a 5-unit vertical
                        ' link coded Error instead of being drawn.
                        Dim oLeftOffsetElevTmp As New PointInMem
                        ' The flag is placed at pts(i) with the same two Error points and Error
                        ' link as in the separator routine.
                        alignment.StationOffset(pts(i).X, pts(i).Y, 0.0, corridorState.CurrentStation, errorOffset)
                        oLeftOffsetElevTmp.Station = corridorState.CurrentStation
                        oLeftOffsetElevTmp.Offset = errorOffset

                        oLeftOffsetElevTmp.Elevation = corridorState.CurrentElevation
                        PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                oLeftOffsetElevTmp.Station, oLeftOffsetElevTmp.Offset, oLeftOffsetElevTmp.Elevation)

                        Dim p1 As Autodesk.Civil.DatabaseServices.Point = CorridorPoints.Add(oLeftOffsetElevTmp.Offset, oLeftOffsetElevTmp.Elevation, "Error")
                        Dim p2 As Autodesk.Civil.DatabaseServices.Point = CorridorPoints.Add(oLeftOffsetElevTmp.Offset, oLeftOffsetElevTmp.Elevation + 5, "Error")
                        CorridorLinks.Add(p1, p2, "Error")
                    End If
                Next
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Walks objIDs as neighbouring pairs and sorts each entity by whether its layer name contains
    ''' "separator". It draws pavement or separator pieces between the matching pts entries, steered
    ''' by keepAdding, endHorizontalLink and oPrevEnt. pts(i) must belong to objIDs(i). Error points
    ''' are added in the branches that cannot close a piece.
    ''' </summary>
    Sub DrawExistingPavementAndTrafficSeparators(ByVal corridorstate As Autodesk.Civil.Runtime.CorridorState,
                             ByRef oAlignmentId As ObjectId, _
                             ByVal oTargetSurfaceID As ObjectId, _
                             ByVal objIDs As ObjectIdCollection, _
                             ByVal pts As Point3dCollection,
                             ByVal pavementDepth As Double, _
                             ByVal trafficSeparatorDepth As Double)

        Dim tm As TransactionManager = _
                HostApplicationServices.WorkingDatabase.TransactionManager
        Dim CorridorPoints As PointCollection = corridorState.Points
        Dim CorridorLinks As LinkCollection = corridorState.Links

        Dim leftOffset As Double
        Dim rightOffset As Double

        Using acTr As Transaction = tm.StartTransaction()
            Dim alignment As Alignment = DirectCast(acTr.GetObject(oAlignmentId, OpenMode.ForRead, False, True), Alignment)

            ' endHorizontalLink True means no separator is open, and keepAdding True means the
            ' next pavement pair may be drawn. oPrevEnt carries an entity that stands in for
            ' oCurrent on the next pass.
            Dim endHorizontalLink As Boolean = True
            Dim keepAdding As Boolean = True
            Dim oPrevEnt As Autodesk.AutoCAD.DatabaseServices.Entity = Nothing
            Dim oLeftOffsetElev As New PointInMem

            ' At least two objects are needed to form a pair; with fewer, nothing is drawn.
            If objIDs.Count >= 2 Then
                For i As Integer = 0 To objIDs.Count - 2
                    Dim oCurrent As Autodesk.AutoCAD.DatabaseServices.Entity = acTr.GetObject(objIDs(i), OpenMode.ForRead, False, True)
                    Dim oNext As Autodesk.AutoCAD.DatabaseServices.Entity = acTr.GetObject(objIDs(i + 1), OpenMode.ForRead, False, True)
                    Dim currentEntLayer As String
                    Dim nextEntLayer As String
                    ' The layer test is a lower-case substring match. "TrafSeparator_ep" counts as
                    ' separator, and every other layer as pavement.
                    If oCurrent.Layer.ToLower.Contains("separator") Then
                        currentEntLayer = "separator"
                    Else
                        currentEntLayer = "pavement"
                    End If

                    ' This replaces oCurrent only after its layer has been classified, so
                    ' currentEntLayer still reflects objIDs(i).
                    If Not oPrevEnt Is Nothing Then
                        oCurrent = oPrevEnt
                    End If

                    If oNext.Layer.ToLower.Contains("separator") Then
                        nextEntLayer = "separator"
                    Else
                        nextEntLayer = "pavement"
                    End If

                    Dim oLeftTopOfGrindOffsetElev As New PointInMem
                    Dim oLeftOffsetElevTmp As New PointInMem
                    Dim oRightOffsetElev As New PointInMem
                    ' The origin is fetched on every pass. Only the separator-to-pavement branch
                    ' uses it, to make its marker offsets relative.
                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, oAlignmentId, oLeftTopOfGrindOffsetElev)
                    alignment.StationOffset(pts(i).X, pts(i).Y, 0.0, corridorState.CurrentStation, leftOffset)
                    oLeftOffsetElevTmp.Station = corridorState.CurrentStation
                    oLeftOffsetElevTmp.Offset = leftOffset

                    oLeftOffsetElevTmp.Elevation = corridorState.CurrentElevation
                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                            oLeftOffsetElevTmp.Station, oLeftOffsetElevTmp.Offset, oLeftOffsetElevTmp.Elevation)

                    alignment.StationOffset(pts(i + 1).X, pts(i + 1).Y, 0.0, corridorState.CurrentStation, rightOffset)
                    oRightOffsetElev.Station = corridorState.CurrentStation
                    oRightOffsetElev.Offset = rightOffset
                    oRightOffsetElev.Elevation = corridorState.CurrentElevation
                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                            oRightOffsetElev.Station, oRightOffsetElev.Offset, oRightOffsetElev.Elevation)

                    ' Pavement followed by pavement draws one pavement layer and sets keepAdding
                    ' to False, so the next pavement pair, the gap between two pavements, is
                    ' skipped. Four pavement edges draw (0,1), skip (1,2), then draw (2,3).
                    If currentEntLayer = "pavement" And keepAdding = True Then
                        If nextEntLayer = "pavement" Then
                            DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElevTmp, oRightOffsetElev, _
                                                                                       EOPCode, EOPCode, _
                                                                                       ExistingPavementLinkCode, pavementDepth)
                            ' *** I do not currently take in to account existing paved shoulders, these should be grinded like traffic separators.
                            keepAdding = False
                            oPrevEnt = oCurrent
                            oLeftOffsetElev = oLeftOffsetElevTmp
                        ElseIf nextEntLayer = "separator" Then
                            ' Closing a separator needs an entity two places on. At the end of the
                            ' list, both ends are marked as Error points instead.
                            If i < objIDs.Count - 2 Then
                                Dim separatorEnd As Autodesk.AutoCAD.DatabaseServices.Entity = _
                                    acTr.GetObject(objIDs(i + 2), OpenMode.ForRead, False, True)
                                If separatorEnd.Layer.ToLower.Contains("separator") Then
                                    DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElevTmp, oRightOffsetElev, _
                                                                                           EOPCode, EOPCode, _
                                                                                           ExistingPavementLinkCode, pavementDepth)
                                    oPrevEnt = oNext
                                    oLeftOffsetElev = oRightOffsetElev
                                    endHorizontalLink = True
                                Else
                                    ' The next entity but one is not a separator, so the start is
                                    ' marked as an Error point and oPrevEnt keeps the current
                                    ' pavement entity.
                                    CorridorPoints.Add(oRightOffsetElev.Offset, oRightOffsetElev.Elevation, "Error")
                                    oPrevEnt = oCurrent
                                    oLeftOffsetElev = oLeftOffsetElevTmp
                                End If
                            Else
                                'End of Alignment
                                CorridorPoints.Add(oLeftOffsetElevTmp.Offset, oLeftOffsetElevTmp.Elevation, "Error")
                                CorridorPoints.Add(oRightOffsetElev.Offset, oRightOffsetElev.Elevation, "Error")
                            End If
                        End If
                    ElseIf currentEntLayer = "pavement" AndAlso keepAdding = False Then
                        'Not sure we want to add pavement just yet, 
                        If nextEntLayer = "pavement" Then
                            ' After a skipped gap, the next pavement pair may be drawn again.
                            keepAdding = True
                            oPrevEnt = oNext
                            oLeftOffsetElev = oRightOffsetElev
                        Else
                            CorridorPoints.Add(oRightOffsetElev.Offset, oRightOffsetElev.Elevation, "Error")
                            oPrevEnt = oCurrent
                            oLeftOffsetElev = oLeftOffsetElevTmp
                        End If
                    ElseIf currentEntLayer = "separator" And endHorizontalLink = True Then
                        ' A separator followed by pavement adds a 5-unit vertical marker link at
                        ' the left point and draws pavement from the saved left point.
                        If nextEntLayer = "pavement" Then
                            ' end current separator - need to add midpoint in pavement.
                            Dim p1 As Autodesk.Civil.DatabaseServices.Point = CorridorPoints.Add(oLeftOffsetElevTmp.Offset - oLeftTopOfGrindOffsetElev.Offset, _
                                                                 oLeftOffsetElevTmp.Elevation - oLeftTopOfGrindOffsetElev.Elevation, "Error")
                            Dim p2 As Autodesk.Civil.DatabaseServices.Point = CorridorPoints.Add(oLeftOffsetElevTmp.Offset - oLeftTopOfGrindOffsetElev.Offset, _
                                                                 oLeftOffsetElevTmp.Elevation - oLeftTopOfGrindOffsetElev.Elevation + 5, _
                                                                 "Error")
                            CorridorLinks.Add(p1, p2, "")
                            DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElev, oRightOffsetElev, _
                                                                                       EOPCode, EOPCode, _
                                                                                       ExistingPavementLinkCode, pavementDepth)
                            oPrevEnt = oCurrent
                            oLeftOffsetElev = oLeftOffsetElevTmp
                        Else
                            ' A separator followed by a separator draws the separator itself, with
                            ' TrafficSeparatorCode and trafficSeparatorDepth, then sets
                            ' endHorizontalLink to False to mark it as open.
                            DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElevTmp, oRightOffsetElev, _
                                                                                       TrafficSeparatorCode, TrafficSeparatorCode, _
                                                                                       ExistingTrafficSeparatorLinkCode, trafficSeparatorDepth)
                            endHorizontalLink = False
                            keepAdding = True
                            oLeftOffsetElev = oRightOffsetElev
                            oPrevEnt = oNext
                        End If
                    ElseIf currentEntLayer = "separator" And endHorizontalLink = False Then
                        ' With a separator open, either kind of next entity draws a pavement layer
                        ' from the current point. Only a separator next closes the open state.
                        If nextEntLayer = "pavement" Then
                            'Add current separator end points, and then begin adding pavement.
                            'Current separator always STARTs
                            DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElevTmp, oRightOffsetElev, _
                                                                                       EOPCode, EOPCode, _
                                                                                       ExistingPavementLinkCode, pavementDepth)
                            oLeftOffsetElev = oRightOffsetElev
                            oPrevEnt = oNext
                        Else
                            DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElevTmp, oRightOffsetElev, _
                                                                                       EOPCode, EOPCode, _
                                                                                       ExistingPavementLinkCode, pavementDepth)
                            endHorizontalLink = True
                            oLeftOffsetElev = oRightOffsetElev
                            oPrevEnt = oNext
                        End If
                    End If

                Next i

            End If
        End Using
    End Sub
    ''' <summary>
    ''' Draws a cross-section symbol at each guardrail crossing. The symbol is a rail rectangle
    ''' railWidth wide and postToPost tall standing on the surface, plus a post block on the
    ''' side given by the layer name: "rt", "lt", or both for "dbl". pts(i) must be the crossing
    ''' of objIDs(i). A crossing inside a pavement pair is still drawn, but it is also marked
    ''' and warned about.
    ''' </summary>
    Sub DrawGuardrail(ByVal corridorstate As Autodesk.Civil.Runtime.CorridorState,
                             ByRef oAlignmentId As ObjectId, _
                             ByVal oTargetSurfaceID As ObjectId, _
                             ByVal objIDs As ObjectIdCollection, _
                             ByVal pts As Point3dCollection, ByVal pavePts As Point3dCollection)


        Dim tm As TransactionManager = _
                HostApplicationServices.WorkingDatabase.TransactionManager
        Dim CorridorPoints As PointCollection = corridorState.Points
        Dim CorridorLinks As LinkCollection = corridorState.Links

        ' Symbol sizes in drawing units. The rail outline uses postToPost as its height. The
        ' post hangs postHeight below the rail top, and its chamfered face drops in three
        ' steps of postHeight / 4 = 0.255.
        Dim railWidth As Double = 0.75
        Dim postToPost As Double = 2.25
        Dim postWidth As Double = 0.667
        Dim chamfer As Double = 0.27
        Dim postHeight As Double = 1.021

        ' guardOffset receives the absolute offset of each crossing from StationOffset.
        Dim guardOffset As Double
        Using acTr As Transaction = tm.StartTransaction()
            Dim alignment As Alignment = DirectCast(acTr.GetObject(oAlignmentId, _
                                            OpenMode.ForRead, False, True), Alignment)

            Dim guardFence As Autodesk.AutoCAD.DatabaseServices.Entity
            Dim FCPoints As Autodesk.Civil.DatabaseServices.Point()
            ' i indexes both pts and objIDs and is advanced at the bottom of the loop.
            Dim i As Integer = 0

            For Each guardId As ObjectId In objIDs
                Dim oLeftTopOfGrindOffsetElev As New PointInMem
                Dim oLeftOffsetElev As New PointInMem
                ' The origin is fetched for each crossing. Point 0 is placed relative to it, and
                ' every other symbol point builds on point 0.
                PELTELINSubAssemblyUtilities.FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, oAlignmentId, oLeftTopOfGrindOffsetElev)

                alignment.StationOffset(pts(i).X, pts(i).Y, 0.0, corridorState.CurrentStation, guardOffset)
                oLeftOffsetElev.Station = corridorState.CurrentStation
                oLeftOffsetElev.Offset = guardOffset
                oLeftOffsetElev.Elevation = corridorState.CurrentElevation
                PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                        oLeftOffsetElev.Station, oLeftOffsetElev.Offset, oLeftOffsetElev.Elevation)

                ' The guardrail is still drawn below; the marker point and the warning only
                ' flag the overlap with pavement.
                If pointInsidePavementStructure(corridorState, oAlignmentId, pts(i), pavePts) Then
                    ' The marker carries the warning text itself as its point code, so it can be
                    ' found in the section by that code.
                    CorridorPoints.Add(oLeftOffsetElev.Offset, oLeftOffsetElev.Elevation, "Error - Guardrail inside pavement structure")
                    corridorState.RecordError(CorridorError.Informational, _
                                              CorridorErrorLevel.Warning, _
                                              "Guardrail found inside existing pavement area", _
                                              "Existing Features", True)
                End If

                ' objIDs(i) is the same id as guardId. It is opened only to read its layer name.
                guardFence = DirectCast(acTr.GetObject(objIDs(i), OpenMode.ForRead, False, True), Autodesk.AutoCAD.DatabaseServices.Entity)
                Dim counter As Integer
                ' counter is the top index for ReDim. 16 gives 17 slots (points 0 to 16) for
                ' the two posts of "dbl"; 10 gives 11 slots for one post.
                If guardFence.Layer.ToLower.Contains("dbl") Then
                    counter = 16
                Else
                    counter = 10
                End If

                ' ReDim sizes the array, and any slot not filled stays Nothing. For "rt" or "lt",
                ' slots 0 to 10 are filled; for "dbl", slots 0 to 16. A layer with none of these
                ' fills only slots 0 to 4.
                ReDim FCPoints(counter)
                ' Point 0 is the crossing at the surface, relative to the point filled by
                ' GetAlignmentAndOrigin, and every other symbol point is placed from it. With
                ' point 0 at (0, 0), rail points 1 to 4 are (-0.375, 0), (-0.375, 2.25),
                ' (0.375, 2.25) and (0.375, 0). Only point 1 carries GuardRailCode.
                FCPoints(0) = CorridorPoints.Add(oLeftOffsetElev.Offset - oLeftTopOfGrindOffsetElev.Offset, _
                                                oLeftOffsetElev.Elevation - oLeftTopOfGrindOffsetElev.Elevation, "")

                ' Post 1
                FCPoints(1) = CorridorPoints.Add(FCPoints(0).Offset - railWidth / 2, _
                                                 FCPoints(0).Elevation, _
                                                 GuardRailCode)
                ' Point 2 lies straight above point 1 by postToPost and forms the rail's top left
                ' corner.
                FCPoints(2) = CorridorPoints.Add(FCPoints(1).Offset, _
                                                 FCPoints(1).Elevation + postToPost, "")
                ' Point 3 lies railWidth to the right at the same height, so the top edge is 0.75
                ' long.
                FCPoints(3) = CorridorPoints.Add(FCPoints(2).Offset + railWidth, _
                                                 FCPoints(2).Elevation, "")
                ' Point 4 drops back to point 0's elevation below point 3, closing the outline's
                ' right side.
                FCPoints(4) = CorridorPoints.Add(FCPoints(3).Offset, FCPoints(0).Elevation, "")


                ' Post 2
                If guardFence.Layer.ToLower.Contains("rt") Then
                    ' Layer names are matched by substring and in this order, so a name
                    ' containing "rt" takes this branch even if it also holds "lt" or "dbl".
                    ' With point 0 at (0, 0): point 5 is at (-1.042, 2.25) and point 6 at
                    ' (-1.042, 1.229). Points 7, 8 and 9 are at (-1.312, 1.995), (-1.042,
                    ' 1.74) and (-1.312, 1.484), and point 10 is at (-0.375, 1.229).
                    FCPoints(5) = CorridorPoints.Add(FCPoints(2).Offset - postWidth, FCPoints(2).Elevation, "")
                    FCPoints(6) = CorridorPoints.Add(FCPoints(5).Offset, _
                                                     FCPoints(2).Elevation - postHeight, "")
                    FCPoints(7) = CorridorPoints.Add(FCPoints(5).Offset - chamfer, _
                                                     FCPoints(5).Elevation - postHeight / 4, "")
                    FCPoints(8) = CorridorPoints.Add(FCPoints(5).Offset, _
                                                     FCPoints(7).Elevation - postHeight / 4, "")
                    FCPoints(9) = CorridorPoints.Add(FCPoints(7).Offset, _
                                                     FCPoints(8).Elevation - postHeight / 4, "")
                    ' Point 10 closes the bottom of the post block at the rail's left side, at
                    ' point 6's elevation.
                    FCPoints(10) = CorridorPoints.Add(FCPoints(2).Offset, _
                                                      FCPoints(6).Elevation, "")
                ElseIf guardFence.Layer.ToLower.Contains("lt") Then
                    ' This is the right-hand post mirrored and hung off point 3: point 5 is at
                    ' (1.042, 2.25), and the chamfer points sit at offset 1.312.
                    FCPoints(5) = CorridorPoints.Add(FCPoints(3).Offset + postWidth, FCPoints(3).Elevation, "")
                    FCPoints(6) = CorridorPoints.Add(FCPoints(5).Offset, _
                                                     FCPoints(2).Elevation - postHeight, "")
                    FCPoints(7) = CorridorPoints.Add(FCPoints(5).Offset + chamfer, _
                                                     FCPoints(5).Elevation - postHeight / 4, "")
                    FCPoints(8) = CorridorPoints.Add(FCPoints(5).Offset, _
                                                     FCPoints(7).Elevation - postHeight / 4, "")
                    FCPoints(9) = CorridorPoints.Add(FCPoints(7).Offset, _
                                                     FCPoints(8).Elevation - postHeight / 4, "")
                    ' For "lt", the block closes at point 3's offset of 0.375, at point 6's
                    ' elevation.
                    FCPoints(10) = CorridorPoints.Add(FCPoints(3).Offset, _
                                                      FCPoints(6).Elevation, "")
                ElseIf guardFence.Layer.ToLower.Contains("dbl") Then
                    ' Draws both posts. Points 5 to 10 follow the "rt" layout off point 2, and
                    ' points 11 to 16 follow the "lt" layout off point 3.
                    FCPoints(5) = CorridorPoints.Add(FCPoints(2).Offset - postWidth, FCPoints(2).Elevation, "")
                    FCPoints(6) = CorridorPoints.Add(FCPoints(5).Offset, _
                                                     FCPoints(2).Elevation - postHeight, "")
                    FCPoints(7) = CorridorPoints.Add(FCPoints(5).Offset - chamfer, _
                                                     FCPoints(5).Elevation - postHeight / 4, "")
                    FCPoints(8) = CorridorPoints.Add(FCPoints(5).Offset, _
                                                     FCPoints(7).Elevation - postHeight / 4, "")
                    FCPoints(9) = CorridorPoints.Add(FCPoints(7).Offset, _
                                                     FCPoints(8).Elevation - postHeight / 4, "")
                    FCPoints(10) = CorridorPoints.Add(FCPoints(2).Offset, _
                                                      FCPoints(6).Elevation, "")

                    ' Points 11 to 16 repeat the "lt" construction. Their offsets are measured
                    ' from point 3, and their heights from point 2.
                    FCPoints(11) = CorridorPoints.Add(FCPoints(3).Offset + postWidth, FCPoints(3).Elevation, "")
                    FCPoints(12) = CorridorPoints.Add(FCPoints(11).Offset, _
                                                     FCPoints(2).Elevation - postHeight, "")
                    FCPoints(13) = CorridorPoints.Add(FCPoints(11).Offset + chamfer, _
                                                     FCPoints(11).Elevation - postHeight / 4, "")
                    FCPoints(14) = CorridorPoints.Add(FCPoints(11).Offset, _
                                                     FCPoints(13).Elevation - postHeight / 4, "")
                    FCPoints(15) = CorridorPoints.Add(FCPoints(13).Offset, _
                                                     FCPoints(14).Elevation - postHeight / 4, "")
                    FCPoints(16) = CorridorPoints.Add(FCPoints(3).Offset, _
                                                      FCPoints(12).Elevation, "")
                End If

                ' Add rail
                CorridorLinks.Add(FCPoints(0), FCPoints(1), ExistingGuardrailLinkCode)
                ' Links 0-1-2-3-4-0 close the rail outline; every layer gets it.
                CorridorLinks.Add(FCPoints(1), FCPoints(2), ExistingGuardrailLinkCode)
                ' The rail outline runs 0, 1, 2, 3, 4 and back to 0. Every guardrail gets it,
                ' whatever its layer.
                CorridorLinks.Add(FCPoints(2), FCPoints(3), ExistingGuardrailLinkCode)
                CorridorLinks.Add(FCPoints(3), FCPoints(4), ExistingGuardrailLinkCode)
                CorridorLinks.Add(FCPoints(4), FCPoints(0), ExistingGuardrailLinkCode)

                ' Links 2-5-6-10 outline the post block, and links 5-7-8-9-6 outline its
                ' chamfered face. A layer holding none of "lt", "rt" or "dbl" skips both
                ' branches and keeps only the rail outline.
                If guardFence.Layer.ToLower.Contains("lt") Or guardFence.Layer.ToLower.Contains("rt") Then
                    ' Add post
                    CorridorLinks.Add(FCPoints(2), FCPoints(5), ExistingGuardrailLinkCode)
                    ' Which points are linked depends only on the layer name, matching the branch
                    ' that created them. "lt" and "rt" use the same indexes, 5 to 10.
                    CorridorLinks.Add(FCPoints(5), FCPoints(6), ExistingGuardrailLinkCode)
                    CorridorLinks.Add(FCPoints(6), FCPoints(10), ExistingGuardrailLinkCode)

                    ' These four links trace the chamfered face from point 5 through 7, 8 and 9,
                    ' back to point 6.
                    CorridorLinks.Add(FCPoints(5), FCPoints(7), ExistingGuardrailLinkCode)
                    CorridorLinks.Add(FCPoints(7), FCPoints(8), ExistingGuardrailLinkCode)
                    CorridorLinks.Add(FCPoints(8), FCPoints(9), ExistingGuardrailLinkCode)
                    CorridorLinks.Add(FCPoints(9), FCPoints(6), ExistingGuardrailLinkCode)
                ElseIf guardFence.Layer.ToLower.Contains("dbl") Then
                    ' Add posts
                    CorridorLinks.Add(FCPoints(2), FCPoints(5), ExistingGuardrailLinkCode)
                    CorridorLinks.Add(FCPoints(5), FCPoints(6), ExistingGuardrailLinkCode)
                    CorridorLinks.Add(FCPoints(6), FCPoints(10), ExistingGuardrailLinkCode)

                    CorridorLinks.Add(FCPoints(5), FCPoints(7), ExistingGuardrailLinkCode)
                    CorridorLinks.Add(FCPoints(7), FCPoints(8), ExistingGuardrailLinkCode)
                    CorridorLinks.Add(FCPoints(8), FCPoints(9), ExistingGuardrailLinkCode)
                    CorridorLinks.Add(FCPoints(9), FCPoints(6), ExistingGuardrailLinkCode)

                    ' Links 3-11, 11-12 and 12-16 outline the second post block. Links
                    ' 11-13-14-15-12 outline its chamfered face.
                    CorridorLinks.Add(FCPoints(3), FCPoints(11), ExistingGuardrailLinkCode)
                    CorridorLinks.Add(FCPoints(11), FCPoints(12), ExistingGuardrailLinkCode)

                    CorridorLinks.Add(FCPoints(11), FCPoints(13), ExistingGuardrailLinkCode)
                    CorridorLinks.Add(FCPoints(13), FCPoints(14), ExistingGuardrailLinkCode)
                    CorridorLinks.Add(FCPoints(14), FCPoints(15), ExistingGuardrailLinkCode)
                    CorridorLinks.Add(FCPoints(15), FCPoints(12), ExistingGuardrailLinkCode)
                    CorridorLinks.Add(FCPoints(12), FCPoints(16), ExistingGuardrailLinkCode)
                End If
                ' i advances once per guardId, so pts(i) and objIDs(i) stay on the same
                ' crossing.
                i = i + 1
            Next guardId
        End Using

    End Sub
    ''' <summary>
    ''' For each back-of-curb point, finds a connector point from the CurbConnectorLayer lines
    ''' within searchDistance and draws the curb and gutter between them as a flat-bottomed box.
    ''' A curb point with no connector in range draws nothing.
    ''' </summary>
    Sub DrawExistingCurbAndGutter(ByVal corridorstate As Autodesk.Civil.Runtime.CorridorState, _
            ByRef oAlignmentId As ObjectId, _
            ByVal oTargetSurfaceID As ObjectId, _
            ByVal objIDs As ObjectIdCollection, _
            ByVal pts As Point3dCollection, _
            ByVal curbDepth As Double, _
            ByVal connectorObjs As ObjectIdCollection, _
            ByVal connectorPts As Point3dCollection, _
            ByVal searchDistance As Double)

        Dim CorridorPoints As PointCollection = corridorState.Points
        Dim CorridorLinks As LinkCollection = corridorState.Links

        ' Matched connectors are not removed, so two curb points may end at the same connector.
        Dim foundIndex As Integer

        Dim tm As TransactionManager = _
                HostApplicationServices.WorkingDatabase.TransactionManager

        Using acTr As Transaction = tm.StartTransaction()

            Dim alignment As Alignment = DirectCast(acTr.GetObject(oAlignmentId, OpenMode.ForRead, False, True), Alignment)
            ' Each back-of-curb point is handled on its own, in the order Scan returned them.
            For Each cgPt As Point3d In pts

                ' connectorPt starts as the origin point and is replaced only when connectorFound
                ' returns True.
                Dim connectorPt As Point3d = New Point3d()
                ' The minimum distance is 0.0, so a connector at the curb point itself
                ' qualifies. The order of connectorPts decides which connector is found; see
                ' connectorFound.
                If connectorFound(cgPt, _
                                  connectorPts, _
                                  searchDistance, 0.0, _
                                  connectorPt, _
                                  foundIndex, True) Then

                    Dim oRightOffsetElev As New PointInMem

                    Dim leftRight As Double
                    ' leftRight holds the curb end's absolute offset. It becomes the first point
                    ' passed to DrawHorizontalLinks, whichever side of the connector it lies on.
                    alignment.StationOffset(cgPt.X, cgPt.Y, 0.0, corridorState.CurrentStation, leftRight)
                    Dim oLeftOffsetElev As New PointInMem
                    oLeftOffsetElev.Station = corridorState.CurrentStation
                    oLeftOffsetElev.Offset = leftRight

                    oLeftOffsetElev.Elevation = corridorState.CurrentElevation
                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                            oLeftOffsetElev.Station, oLeftOffsetElev.Offset, oLeftOffsetElev.Elevation)

                    Dim rightRight As Double
                    alignment.StationOffset(connectorPt.X, connectorPt.Y, 0.0, corridorState.CurrentStation, rightRight)
                    ' This is a new PointInMem for the connector end, with its station set to the
                    ' current section.
                    oRightOffsetElev = New PointInMem
                    oRightOffsetElev.Station = corridorState.CurrentStation
                    oRightOffsetElev.Offset = rightRight

                    oRightOffsetElev.Elevation = corridorState.CurrentElevation
                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                                            oRightOffsetElev.Station, oRightOffsetElev.Offset, oRightOffsetElev.Elevation)



                    ' Side "right" hangs the bottom curbDepth below the connector end.
                    ' Example: a connector surface at 100.4, origin elevation 100 and
                    ' curbDepth 0.5 give a bottom at -0.1. Only the curb end is coded; the
                    ' connector end gets no point code.
                    DrawHorizontalLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElev, oRightOffsetElev, _
                                        BackCurbCode, "", _
                                        ExistingCurbAndGutterLinkCode, curbDepth, "right")
                End If

            Next cgPt
        End Using

    End Sub
    ''' <summary>
    ''' Pairs each back-of-sidewalk point with a front-of-sidewalk point within searchDistance
    ''' and draws a surface-following sidewalk of sidewalkDepth between them. If no front point
    ''' is in range, it uses a connector point between searchDistanceMinimum and searchDistance
    ''' instead. Afterwards, leftover front points are paired with each other. swBackPts is
    ''' emptied, and swFrontPts and swFrontObjIDs shrink, so the caller's collections change.
    ''' Any exception ends the sidewalk drawing at this station with nothing recorded.
    ''' </summary>
    Sub DrawExistingSidewalk(ByVal corridorstate As Autodesk.Civil.Runtime.CorridorState,
            ByRef oAlignmentId As ObjectId, _
            ByVal oTargetSurfaceID As ObjectId, _
            ByVal swBackObjIDs As ObjectIdCollection, _
            ByVal swBackPts As Point3dCollection, _
            ByVal sidewalkDepth As Double, _
            ByVal swFrontObjIDs As ObjectIdCollection, _
            ByVal swFrontPts As Point3dCollection, _
            ByVal swConnectorObjIDs As ObjectIdCollection, _
            ByVal swConnectorPts As Point3dCollection, _
            ByVal searchDistance As Double, _
            ByVal searchDistanceMinimum As Double)
        Dim CorridorPoints As PointCollection = corridorState.Points
        Dim CorridorLinks As LinkCollection = corridorState.Links

        ' All three pairing paths share connectorFrontPt, and each successful match overwrites it.
        Dim connectorFrontPt As Point3d
        Dim foundIndex As Integer


        Try
            Dim tm As TransactionManager = _
                    HostApplicationServices.WorkingDatabase.TransactionManager

            Using acTr As Transaction = tm.StartTransaction()

                Dim alignment As Alignment = DirectCast(acTr.GetObject(oAlignmentId, OpenMode.ForRead, False, True), Alignment)
                ' i is reset to 0 after each pass, so the loop always reads the first remaining
                ' back point.
                Dim i As Integer = 0
                ' Each pass reads index 0 and removes that point at the end, so the loop works
                ' through the back points in order until none are left.
                Do While (Not swBackPts Is Nothing AndAlso Not i < 0) And i <= swBackPts.Count - 1
                    Dim frontFound As Boolean = False
                    Dim backPt As Point3d = swBackPts(i)
                    'If any front sidewalk points are found and less than a given search distance
                    If (Not swFrontPts Is Nothing) And swFrontPts.Count > 0 Then
                        ' On success connectorFound writes foundIndex, which then removes the
                        ' matched entry from both swFrontObjIDs and swFrontPts. The two
                        ' collections must therefore list the same objects in the same order.
                        If connectorFound(backPt, _
                                          swFrontPts, _
                                          searchDistance, 0.0, _
                                          connectorFrontPt, _
                                          foundIndex, True) Then
                            ' A front match takes priority, and the connector fallback below runs
                            ' only when this stays False.
                            frontFound = True
                            Dim oLeftOffset As Double
                            alignment.StationOffset(backPt.X, backPt.Y, 0.0, corridorState.CurrentStation, oLeftOffset)
                            Dim oLeftOffsetElev As New PointInMem
                            oLeftOffsetElev.Station = corridorState.CurrentStation
                            oLeftOffsetElev.Offset = oLeftOffset
                            oLeftOffsetElev.Elevation = corridorState.CurrentElevation
                            PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                        oLeftOffsetElev.Station, oLeftOffsetElev.Offset, oLeftOffsetElev.Elevation)

                            Dim oRightOffset As Double
                            alignment.StationOffset(connectorFrontPt.X, connectorFrontPt.Y, 0.0, corridorState.CurrentStation, oRightOffset)
                            Dim oRightOffsetElev As New PointInMem
                            oRightOffsetElev.Station = corridorState.CurrentStation
                            oRightOffsetElev.Offset = oRightOffset

                            oRightOffsetElev.Elevation = corridorState.CurrentElevation
                            PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                        oRightOffsetElev.Station, oRightOffsetElev.Offset, oRightOffsetElev.Elevation)

                            ' For example, a back edge at offset 20 and a front edge at 14 give a
                            ' sidewalk from 20 to 14, with BackSWCode at 20 and FrontSWCode at 14.
                            ' The back edge is always the left point passed.
                            DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElev, oRightOffsetElev, _
                                                      BackSWCode, FrontSWCode, _
                                                      ExistingSidewalkLinkCode, sidewalkDepth)

                            'remove sidewalk front line worked on as well to avoid repeat!
                            swFrontObjIDs.RemoveAt(foundIndex)
                            ' Removing the matched front point keeps it from being paired with a
                            ' later back edge or with another front edge in the final pass.
                            swFrontPts.RemoveAt(foundIndex)
                        End If
                    End If

                    ' Connector points are never removed, so one connector may close several
                    ' sidewalks.
                    If frontFound = False Then
                        If (Not swConnectorPts Is Nothing) Then
                            If swConnectorPts.Count > 0 Then
                                ' Fallback used only when no front point was in range. The
                                ' connector end of this sidewalk gets no point code.
                                If sidewalkConnectorFound(backPt, _
                                                          swConnectorPts, _
                                                          searchDistance, _
                                                          searchDistanceMinimum, _
                                                          connectorFrontPt, _
                                                          foundIndex, True) Then

                                    Dim oLeftOffset As Double
                                    alignment.StationOffset(backPt.X, backPt.Y, 0.0, corridorState.CurrentStation, oLeftOffset)
                                    Dim oLeftOffsetElev As New PointInMem
                                    oLeftOffsetElev.Station = corridorState.CurrentStation
                                    oLeftOffsetElev.Offset = oLeftOffset
                                    oLeftOffsetElev.Elevation = corridorState.CurrentElevation
                                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                                oLeftOffsetElev.Station, oLeftOffsetElev.Offset, oLeftOffsetElev.Elevation)

                                    Dim oRightOffset As Double
                                    alignment.StationOffset(connectorFrontPt.X, connectorFrontPt.Y, 0.0, corridorState.CurrentStation, oRightOffset)
                                    Dim oRightOffsetElev As New PointInMem
                                    oRightOffsetElev.Station = corridorState.CurrentStation
                                    oRightOffsetElev.Offset = oRightOffset

                                    oRightOffsetElev.Elevation = corridorState.CurrentElevation
                                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                                oRightOffsetElev.Station, oRightOffsetElev.Offset, oRightOffsetElev.Elevation)

                                    ' BackSWCode marks the back edge, and the connector end is
                                    ' added with an empty code.
                                    DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElev, oRightOffsetElev, _
                                                              BackSWCode, "", ExistingSidewalkLinkCode, sidewalkDepth)

                                End If
                            End If
                        End If
                    End If


                    ' Remove by value deletes the first equal point; since backPt was read
                    ' from index 0, that is the point just handled.
                    swBackPts.Remove(backPt)
                    ' Together with the removal above, this makes each pass start on the next back
                    ' point.
                    i = 0
                Loop
                ' catch connector points to building layers if no other points to draw
                If (Not swFrontPts Is Nothing AndAlso swFrontPts.Count >= 2) Then

                    ' k stays 0 on every pass, so each pass takes the first remaining front point.
                    Dim k As Integer = 0
                    ' Runs only when two or more front points remain. Each pass pairs the
                    ' first front point with another front point in range, draws from one to
                    ' the other and removes both. A point with no partner is dropped on its
                    ' own. Every pass removes at least one point, so the loop ends.
                    Do While (Not swFrontPts Is Nothing AndAlso Not k < 0) And k <= swFrontPts.Count - 1
                        ' The search runs against the same collection that holds foundServicePt,
                        ' with a minimum of 0.0 and the sidewalk searchDistance.
                        Dim foundServicePt As Point3d = swFrontPts(k)

                        ' foundServicePt is itself in swFrontPts. allowDuplicatePt False keeps
                        ' a point at its own X from setting the best distance.
                        If connectorFound(foundServicePt, _
                                          swFrontPts, _
                                          searchDistance, 0.0, _
                                          connectorFrontPt, _
                                          foundIndex, False) Then

                            Dim oLeftOffset As Double
                            alignment.StationOffset(foundServicePt.X, foundServicePt.Y, 0.0, corridorState.CurrentStation, oLeftOffset)
                            Dim oLeftOffsetElev As New PointInMem
                            oLeftOffsetElev.Station = corridorState.CurrentStation
                            oLeftOffsetElev.Offset = oLeftOffset
                            oLeftOffsetElev.Elevation = corridorState.CurrentElevation
                            PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                        oLeftOffsetElev.Station, oLeftOffsetElev.Offset, oLeftOffsetElev.Elevation)

                            Dim oRightOffset As Double
                            alignment.StationOffset(connectorFrontPt.X, connectorFrontPt.Y, 0.0, corridorState.CurrentStation, oRightOffset)
                            Dim oRightOffsetElev As New PointInMem
                            oRightOffsetElev.Station = corridorState.CurrentStation
                            oRightOffsetElev.Offset = oRightOffset

                            oRightOffsetElev.Elevation = corridorState.CurrentElevation
                            PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                        oRightOffsetElev.Station, oRightOffsetElev.Offset, oRightOffsetElev.Elevation)

                            ' Both ends get FrontSWCode, since both points come from the front
                            ' layer.
                            DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElev, oRightOffsetElev, _
                                                      FrontSWCode, FrontSWCode, ExistingSidewalkLinkCode, sidewalkDepth)

                            ' Remove by value drops the first point equal to each argument, so the
                            ' partner is removed by its coordinates, not by foundIndex.
                            ' swFrontObjIDs is not trimmed in this pass.
                            swFrontPts.Remove(foundServicePt)
                            swFrontPts.Remove(connectorFrontPt)

                        Else
                            ' A point with no partner within searchDistance is dropped and draws
                            ' nothing.
                            swFrontPts.Remove(foundServicePt)
                        End If
                        ' Restarting at index 0 after every removal means the loop ends once the
                        ' list is empty.
                        k = 0
                    Loop
                End If
            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Follows the same three steps as DrawExistingSidewalk: back points paired with front points,
    ''' then with connector points, then leftover front points paired with each other. The
    ''' difference is that every sidewalk drawn here carries BackSWCode at both ends. It also
    ''' empties swBackPts, shrinks swFrontPts and swFrontObjIDs, and ends silently on any exception.
    ''' </summary>
    Sub DrawExistingSidewalk2(ByVal corridorstate As Autodesk.Civil.Runtime.CorridorState,
            ByRef oAlignmentId As ObjectId, _
            ByVal oTargetSurfaceID As ObjectId, _
            ByVal swBackObjIDs As ObjectIdCollection, _
            ByVal swBackPts As Point3dCollection, _
            ByVal sidewalkDepth As Double, _
            ByVal swFrontObjIDs As ObjectIdCollection, _
            ByVal swFrontPts As Point3dCollection, _
            ByVal swConnectorObjIDs As ObjectIdCollection, _
            ByVal swConnectorPts As Point3dCollection, _
            ByVal searchDistance As Double, _
            ByVal searchDistanceMinimum As Double)
        Dim CorridorPoints As PointCollection = corridorState.Points
        Dim CorridorLinks As LinkCollection = corridorState.Links

        Dim connectorFrontPt As Point3d
        Dim foundIndex As Integer


        Try
            Dim tm As TransactionManager = _
                    HostApplicationServices.WorkingDatabase.TransactionManager

            Using acTr As Transaction = tm.StartTransaction()

                Dim alignment As Alignment = DirectCast(acTr.GetObject(oAlignmentId, OpenMode.ForRead, False, True), Alignment)
                Dim i As Integer = 0
                Do While (Not swBackPts Is Nothing AndAlso Not i < 0) And i <= swBackPts.Count - 1
                    Dim frontFound As Boolean = False
                    Dim backPt As Point3d = swBackPts(i)
                    'If any front sidewalk points are found and less than a given search distance
                    If (Not swFrontPts Is Nothing) And swFrontPts.Count > 0 Then
                        If connectorFound(backPt, _
                                          swFrontPts, _
                                          searchDistance, 0.0, _
                                          connectorFrontPt, _
                                          foundIndex, True) Then
                            frontFound = True
                            Dim oLeftOffset As Double
                            alignment.StationOffset(backPt.X, backPt.Y, 0.0, corridorState.CurrentStation, oLeftOffset)
                            Dim oLeftOffsetElev As New PointInMem
                            oLeftOffsetElev.Station = corridorState.CurrentStation
                            oLeftOffsetElev.Offset = oLeftOffset
                            oLeftOffsetElev.Elevation = corridorState.CurrentElevation
                            PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                        oLeftOffsetElev.Station, oLeftOffsetElev.Offset, oLeftOffsetElev.Elevation)

                            Dim oRightOffset As Double
                            alignment.StationOffset(connectorFrontPt.X, connectorFrontPt.Y, 0.0, corridorState.CurrentStation, oRightOffset)
                            Dim oRightOffsetElev As New PointInMem
                            oRightOffsetElev.Station = corridorState.CurrentStation
                            oRightOffsetElev.Offset = oRightOffset

                            oRightOffsetElev.Elevation = corridorState.CurrentElevation
                            PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                        oRightOffsetElev.Station, oRightOffsetElev.Offset, oRightOffsetElev.Elevation)

                            ' Here both ends get BackSWCode, while DrawExistingSidewalk puts
                            ' FrontSWCode on the front end.
                            DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElev, oRightOffsetElev, _
                                                      BackSWCode, BackSWCode, _
                                                      ExistingSidewalkLinkCode, sidewalkDepth)

                            'remove sidewalk front line worked on as well to avoid repeat!
                            swFrontObjIDs.RemoveAt(foundIndex)
                            swFrontPts.RemoveAt(foundIndex)
                        End If
                    End If

                    If frontFound = False Then
                        If (Not swConnectorPts Is Nothing) Then
                            If swConnectorPts.Count > 0 Then
                                If sidewalkConnectorFound(backPt, _
                                                          swConnectorPts, _
                                                          searchDistance, _
                                                          searchDistanceMinimum, _
                                                          connectorFrontPt, _
                                                          foundIndex, True) Then

                                    Dim oLeftOffset As Double
                                    alignment.StationOffset(backPt.X, backPt.Y, 0.0, corridorState.CurrentStation, oLeftOffset)
                                    Dim oLeftOffsetElev As New PointInMem
                                    oLeftOffsetElev.Station = corridorState.CurrentStation
                                    oLeftOffsetElev.Offset = oLeftOffset
                                    oLeftOffsetElev.Elevation = corridorState.CurrentElevation
                                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                                oLeftOffsetElev.Station, oLeftOffsetElev.Offset, oLeftOffsetElev.Elevation)

                                    Dim oRightOffset As Double
                                    alignment.StationOffset(connectorFrontPt.X, connectorFrontPt.Y, 0.0, corridorState.CurrentStation, oRightOffset)
                                    Dim oRightOffsetElev As New PointInMem
                                    oRightOffsetElev.Station = corridorState.CurrentStation
                                    oRightOffsetElev.Offset = oRightOffset

                                    oRightOffsetElev.Elevation = corridorState.CurrentElevation
                                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                                oRightOffsetElev.Station, oRightOffsetElev.Offset, oRightOffsetElev.Elevation)

                                    ' The connector fallback also codes both ends BackSWCode,
                                    ' including the connector end.
                                    DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElev, oRightOffsetElev, _
                                                             BackSWCode, BackSWCode, ExistingSidewalkLinkCode, sidewalkDepth)

                                End If
                            End If
                        End If
                    End If


                    swBackPts.Remove(backPt)
                    i = 0
                Loop
                ' catch connector points to building layers if no other points to draw
                If (Not swFrontPts Is Nothing AndAlso swFrontPts.Count >= 2) Then

                    Dim k As Integer = 0
                    Do While (Not swFrontPts Is Nothing AndAlso Not k < 0) And k <= swFrontPts.Count - 1
                        Dim foundServicePt As Point3d = swFrontPts(k)

                        If connectorFound(foundServicePt, _
                                          swFrontPts, _
                                          searchDistance, 0.0, _
                                          connectorFrontPt, _
                                          foundIndex, False) Then

                            Dim oLeftOffset As Double
                            alignment.StationOffset(foundServicePt.X, foundServicePt.Y, 0.0, corridorState.CurrentStation, oLeftOffset)
                            Dim oLeftOffsetElev As New PointInMem
                            oLeftOffsetElev.Station = corridorState.CurrentStation
                            oLeftOffsetElev.Offset = oLeftOffset
                            oLeftOffsetElev.Elevation = corridorState.CurrentElevation
                            PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                       oLeftOffsetElev.Station, oLeftOffsetElev.Offset, oLeftOffsetElev.Elevation)

                            Dim oRightOffset As Double
                            alignment.StationOffset(connectorFrontPt.X, connectorFrontPt.Y, 0.0, corridorState.CurrentStation, oRightOffset)
                            Dim oRightOffsetElev As New PointInMem
                            oRightOffsetElev.Station = corridorState.CurrentStation
                            oRightOffsetElev.Offset = oRightOffset

                            oRightOffsetElev.Elevation = corridorState.CurrentElevation
                            PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                       oRightOffsetElev.Station, oRightOffsetElev.Offset, oRightOffsetElev.Elevation)

                            ' Leftover front pairs are coded BackSWCode at both ends as well.
                            DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, oLeftOffsetElev, oRightOffsetElev, _
                                                     BackSWCode, BackSWCode, ExistingSidewalkLinkCode, sidewalkDepth)

                            swFrontPts.Remove(foundServicePt)
                            swFrontPts.Remove(connectorFrontPt)

                        Else
                            swFrontPts.Remove(foundServicePt)
                        End If
                        k = 0
                    Loop
                End If
            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Unlike connectorFound, this scans every point and keeps the overall nearest one whose
    ''' plan distance lies strictly between searchDistanceMinimum and searchDistance. With the
    ''' defaults of 1 and 10, distances 0.5, 4 and 12 give the point at 4; the 0.5 is refused as
    ''' too close.
    ''' </summary>
    Function sidewalkConnectorFound(ByVal pt As Point3d, _
            ByVal pts As Point3dCollection, _
            ByVal searchDistance As Double, _
            ByVal searchDistanceMinimum As Double, _
            ByRef connectorPt As Point3d, _
            ByRef foundIndex As Integer, _
            Optional ByVal allowDuplicatePt As Boolean = True) As Boolean
        ' index records the position of the best point so far, and counter the position of the
        ' current one. Only connectorPt is written out; foundIndex keeps the value it came in
        ' with.
        Dim index As Integer = 0
        Dim counter As Integer = 0
        Dim foundPt As Boolean = False
        ' The large start value lets the first point in range become the best.
        Dim distance As Double = 999999999999999.0#

        ' Z is dropped from both points, so the distance is measured in plan. For example, (0,0,5)
        ' and (3,4,0) are 5 apart.
        Dim pt3 As New Point3d(pt.X, pt.Y, 0.0)
        Dim pt2 As Point3d

        For Each p As Point3d In pts
            pt2 = New Point3d(p.X, p.Y, 0.0)
            Dim d As Double = Math.Abs(pt2.DistanceTo(pt3))
            ' The strict lower bound keeps a connector at pt itself, or within
            ' searchDistanceMinimum of it, from being chosen.
            If d < distance And d > searchDistanceMinimum And d < searchDistance Then
                distance = d
                index = counter
                foundPt = True
            End If
            counter += 1
        Next

        If foundPt = True Then
            ' The point is taken from pts by position, so the original Z survives in connectorPt.
            connectorPt = pts(index)
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Returns the point of pts nearest to pt in plan, with Z dropped, but only along the first
    ''' run of ever-closer points. The walk stops at the first point that is no nearer than the
    ''' best so far, so the order of pts decides the answer. Example: distances 5, 3, 4, 1 stop
    ''' at the 4 and report the 3 at index 1, never the 1. An empty pts leaves bestDist at its
    ''' large start value, and the function returns False.
    ''' </summary>
    Function connectorFound(ByVal pt As Point3d, _
            ByVal pts As Point3dCollection, _
            ByVal searchDistance As Double, _
            ByVal searchDistanceMinimum As Double, _
            ByRef connectorPt As Point3d, _
            ByRef foundIndex As Integer, _
            Optional ByVal allowDuplicatePt As Boolean = True) As Boolean
        Dim foundPt As Boolean = False
        Dim bestDist As Double = 999999999999999.0#
        ' foundIndex2 counts the points the walk accepts before it stops. The answer is the last
        ' accepted one, at foundIndex2 - 1.
        Dim foundIndex2 As Integer = 0


        ' Z is dropped from the search point and from each candidate, so only plan distance
        ' counts.
        Dim pt2 As New Point3d(pt.X, pt.Y, 0.0)
        Dim pt3 As Point3d
        For Each p As Point3d In pts
            pt3 = New Point3d(p.X, p.Y, 0.0)
            Dim distance As Double = Math.Abs(pt3.DistanceTo(pt2))
            ' For example, with distances 5, 3 and 4: 5 sets bestDist to 5 and foundIndex2 to 1,
            ' and 3 sets them to 3 and 2. The 4 is not lower, so the walk ends and index 1 is
            ' reported, provided 3 passes the limits.
            If distance < bestDist Then
                ' A point with the same X as pt is usually pt itself. With allowDuplicatePt
                ' False it does not lower bestDist, but it is still counted in foundIndex2, so
                ' the next nearer point can take its place.
                If p.X = pt.X Then
                    If allowDuplicatePt Then
                        bestDist = distance
                    End If
                Else
                    bestDist = distance
                End If

                foundIndex2 = foundIndex2 + 1

            Else
                ' The first point that is no nearer ends the walk, and later points are never
                ' looked at.
                Exit For
            End If
        Next

        ' Both limits are tested on the best distance found: it must be below searchDistance
        ' and at least searchDistanceMinimum. With the curb default of 3, a connector exactly
        ' 3 units away is rejected. connectorPt and foundIndex are written only when this test
        ' passes.
        If bestDist < searchDistance And bestDist >= searchDistanceMinimum Then
            ' With an empty pts, this line is never reached, because bestDist keeps its large
            ' start value and fails the limit test.
            connectorPt = pts(foundIndex2 - 1)
            foundIndex = foundIndex2 - 1
            Return True
        Else
            Return False
        End If



    End Function
    ''' <summary>
    ''' Among pts, finds the signed alignment offset nearest the alignment on the requested
    ''' side. "left" takes offsets at or below zero, and "right" takes offsets at or above zero.
    ''' foundDistance keeps its sign, so a left result is negative. Example: offsets -40, -25
    ''' and 10 give -25 for "left" and 10 for "right". With no point on that side the function
    ''' returns False.
    ''' </summary>
    Function findClosestPoint(ByVal corridorstate As Autodesk.Civil.Runtime.CorridorState, _
                ByRef oAlignmentId As ObjectId, _
                ByVal pts As Point3dCollection, _
                ByVal searchDistance As Double, _
                ByRef foundDistance As Double, _
                ByRef direction As String, _
                Optional ByVal allowDuplicatePt As Boolean = True) As Boolean
        Dim foundPt As Boolean = False
        ' For "left", the absolute values are compared, so the first point at or below zero always
        ' beats the large start value.
        Dim bestDist As Double = 999999999999999.0#
        Dim foundIndex2 As Integer = 0
        Dim foundDistTmp As Double

        Dim tm As TransactionManager = _
            HostApplicationServices.WorkingDatabase.TransactionManager
        ' The transaction is used only to read the alignment, and ends without a Commit.
        Using acTr As Transaction = tm.StartTransaction()
            Dim alignment As Alignment = _
                DirectCast(acTr.GetObject(oAlignmentId, OpenMode.ForRead, False, True), Alignment)

            For Each pt As Point3d In pts
                ' Each point's signed offset is measured from the alignment at the corridor's
                ' current station.
                alignment.StationOffset(pt.X, pt.Y, 0.0, corridorState.CurrentStation, foundDistTmp)
                If direction.ToLower = "left" Then
                    ' For example, with offsets -40 then -25, -40 is taken first and -25 then
                    ' replaces it, because 25 is less than 40.
                    If Math.Abs(foundDistTmp) < Math.Abs(bestDist) And foundDistTmp <= 0.0 Then
                        bestDist = foundDistTmp
                        foundPt = True
                    End If
                ElseIf direction.ToLower = "right" Then
                    ' For "right", the signed values are compared, which for non-negative offsets
                    ' is the same as comparing distances.
                    If foundDistTmp < bestDist And foundDistTmp >= 0.0 Then
                        bestDist = foundDistTmp
                        foundPt = True
                    End If
                Else
                    If Math.Abs(foundDistTmp) < bestDist Then
                        bestDist = foundDistTmp
                        foundPt = True
                    End If
                End If
            Next
        End Using
        ' foundDistance is written even when nothing was found. It then holds the large start
        ' value, and the caller ignores it because the function returned False.
        foundDistance = bestDist
        Return foundPt
    End Function


    ''' <summary>
    ''' Links shoulder-layer crossings to the pavement edges in pavePts, one pavement edge per
    ''' pass. At the first edge it looks left for shoulder points, at the last edge it looks
    ''' right, and for the edges between it looks at points lying in the span from the previous
    ''' edge. A shoulder point out of range is either left out or added as a point coded Error.
    ''' Offsets here come straight from StationOffset; DrawSurfaceFollowingLinks makes them
    ''' relative.
    ''' </summary>
    Sub DrawExistingShoulder(ByVal corridorstate As Autodesk.Civil.Runtime.CorridorState,
                                ByRef oAlignmentId As ObjectId, _
                                ByVal oTargetSurfaceID As ObjectId, _
                                ByVal paveObjIDs As ObjectIdCollection, _
                                ByVal pavePts As Point3dCollection, _
                                ByVal shoudlerObjIDs As ObjectIdCollection, _
                                ByVal shoulderPts As Point3dCollection, _
                                ByVal shoulderDepth As Double, _
                                ByVal shoulderSearchDistance As Double)
        ' i counts the pavement edges and picks the first-edge, middle or last-edge case for each
        ' one.
        Dim i As Integer = 0
        Dim oOffsetElev As New PointInMem
        Dim oOffsetElev2 As New PointInMem
        Dim oOffset As Double
        ' ShoulderPointsCol is filled in the first-edge case and replaced by a new list in the
        ' other cases.
        Dim ShoulderPointsCol As New List(Of PointInMem)
        Dim CorridorPoints As PointCollection = corridorState.Points
        Dim CorridorLinks As LinkCollection = corridorState.Links

        Dim tm As TransactionManager = _
                    HostApplicationServices.WorkingDatabase.TransactionManager
        Using acTr As Transaction = tm.StartTransaction()
            Dim alignment As Alignment = DirectCast(acTr.GetObject(oAlignmentId, OpenMode.ForRead, False, True), Alignment)
            ' There is one pass per pavement edge. With two edges, only the first and last cases
            ' run; a middle span needs three or more edges.
            For Each pt3d As Point3d In pavePts
                If i = 0 Then
                    ' Walks the shoulder points in list order while each lies left of the
                    ' first pavement edge and within shoulderSearchDistance of it, and stops
                    ' at the first that does not. Example with the edge at -12 and a distance
                    ' of 15: points at -20, -25 and -30 collect -20 and -25, then stop at -30.
                    For j As Integer = 0 To shoulderPts.Count - 1
                        ' Each shoulder crossing is turned into an absolute offset and an
                        ' elevation from CalcElevationOnSurface before it is compared.
                        alignment.StationOffset(shoulderPts(j).X, shoulderPts(j).Y, 0.0, corridorState.CurrentStation, oOffset)
                        oOffsetElev = New PointInMem

                        oOffsetElev.Station = corridorState.CurrentStation
                        oOffsetElev.Offset = oOffset
                        oOffsetElev.Elevation = corridorState.CurrentElevation
                        PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                    oOffsetElev.Station, oOffsetElev.Offset, oOffsetElev.Elevation)

                        ' The first pavement edge is converted again for every shoulder point.
                        ' After the loop, oOffsetElev2 holds it for the drawing.
                        alignment.StationOffset(pavePts(0).X, pavePts(0).Y, 0.0, corridorState.CurrentStation, oOffset)
                        oOffsetElev2.Station = corridorState.CurrentStation
                        oOffsetElev2.Offset = oOffset
                        oOffsetElev2.Elevation = corridorState.CurrentElevation
                        PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                    oOffsetElev2.Station, oOffsetElev2.Offset, oOffsetElev2.Elevation)

                        ' The point must lie strictly left of the first edge. A shoulder point on
                        ' the pavement's side of that edge ends the walk.
                        If oOffsetElev.Offset < oOffsetElev2.Offset AndAlso _
                            Math.Abs(oOffsetElev2.Offset - oOffsetElev.Offset) <= shoulderSearchDistance Then
                            ShoulderPointsCol.Add(oOffsetElev)
                        Else
                            Exit For
                        End If
                    Next j
                    ' Every collected point except the last becomes an Error point; only the
                    ' last is drawn as a shoulder up to the pavement edge. With -20 and -25
                    ' collected, -20 is marked and the shoulder runs from -25 to -12.
                    If Not ShoulderPointsCol Is Nothing AndAlso ShoulderPointsCol.Count > 0 Then
                        ' The list holds more than one point only when several shoulder crossings
                        ' all lie within range left of the edge.
                        If ShoulderPointsCol.Count > 1 Then
                            For j As Integer = 0 To ShoulderPointsCol.Count - 2
                                CorridorPoints.Add(ShoulderPointsCol(j).Offset, ShoulderPointsCol(j).Elevation, "Error")
                            Next
                            ' oOffsetElev2 still holds the first edge here. Without any collected
                            ' point this branch is not reached, so it never draws from a stale
                            ' edge.
                            DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, ShoulderPointsCol(ShoulderPointsCol.Count - 1), oOffsetElev2, _
                                                   ShoulderCode, ShoulderCode, _
                                                   ExistingShoulderLinkCode, shoulderDepth)
                        Else
                            DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, ShoulderPointsCol(ShoulderPointsCol.Count - 1), oOffsetElev2, _
                                                   ShoulderCode, ShoulderCode, _
                                                   ExistingShoulderLinkCode, shoulderDepth)
                        End If


                    End If


                ElseIf i > 0 And i < pavePts.Count - 1 Then

                    ' Covers the span between pavement edges i-1 and i. It collects shoulder
                    ' points whose offsets lie in that span, with both ends included.
                    ShoulderPointsCol = New List(Of PointInMem)
                    ' These two hold the span's left and right pavement edges, edges i-1 and i.
                    Dim oShoulderOffsetElev As New PointInMem
                    Dim oShoulderOffsetElev2 As New PointInMem

                    alignment.StationOffset(pavePts(i - 1).X, pavePts(i - 1).Y, 0.0, corridorState.CurrentStation, oOffset)

                    oShoulderOffsetElev.Station = corridorState.CurrentStation
                    oShoulderOffsetElev.Offset = oOffset
                    oShoulderOffsetElev.Elevation = corridorState.CurrentElevation
                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                oShoulderOffsetElev.Station, oShoulderOffsetElev.Offset, oShoulderOffsetElev.Elevation)

                    alignment.StationOffset(pavePts(i).X, pavePts(i).Y, 0.0, corridorState.CurrentStation, oOffset)
                    oShoulderOffsetElev2.Station = corridorState.CurrentStation
                    oShoulderOffsetElev2.Offset = oOffset
                    oShoulderOffsetElev2.Elevation = corridorState.CurrentElevation
                    PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                oShoulderOffsetElev2.Station, oShoulderOffsetElev2.Offset, oShoulderOffsetElev2.Elevation)

                    ' Every shoulder point is tested against the span, not just a run of them as
                    ' in the end cases.
                    For j As Integer = 0 To shoulderPts.Count - 1
                        alignment.StationOffset(shoulderPts(j).X, shoulderPts(j).Y, 0.0, corridorState.CurrentStation, oOffset)
                        oOffsetElev = New PointInMem

                        oOffsetElev.Station = corridorState.CurrentStation
                        oOffsetElev.Offset = oOffset
                        oOffsetElev.Elevation = corridorState.CurrentElevation
                        PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                    oOffsetElev.Station, oOffsetElev.Offset, oOffsetElev.Elevation)

                        ' For example, with edges 12 and 40 and shoulder points at 20 and 45, only
                        ' 20 is collected for this span.
                        If oOffsetElev.Offset >= oShoulderOffsetElev.Offset AndAlso oOffsetElev.Offset <= oShoulderOffsetElev2.Offset Then
                            ShoulderPointsCol.Add(oOffsetElev)

                        End If
                    Next j
                    ' For the span between the first two edges, shoulder points found inside
                    ' it are only marked as Error points and never drawn.
                    If i - 1 = 0 Then
                        If ShoulderPointsCol.Count > 0 Then
                            For Each pt1 As PointInMem In ShoulderPointsCol
                                CorridorPoints.Add(pt1.Offset, pt1.Elevation, "Error")
                            Next
                        End If


                    Else
                        ' Each point collected here decides the drawing in the cases below.
                        If Not ShoulderPointsCol Is Nothing Then
                            If ShoulderPointsCol.Count > 0 Then
                                If ShoulderPointsCol.Count = 1 Then
                                    Dim oShoulderOffsetElev3 As New PointInMem
                                    oShoulderOffsetElev3.Station = corridorState.CurrentStation
                                    ' The midpoint of the span decides which edge a lone shoulder
                                    ' point is joined to. With edges 12 and 40, the midpoint is
                                    ' 26: a point at 20 is joined to 12, and a point at 30 to 40.
                                    oShoulderOffsetElev3.Offset = (oShoulderOffsetElev2.Offset + oShoulderOffsetElev.Offset) / 2
                                    oShoulderOffsetElev3.Elevation = corridorState.CurrentElevation

                                    ' A point exactly at the midpoint counts as belonging to the
                                    ' left edge.
                                    If ShoulderPointsCol(0).Offset <= oShoulderOffsetElev3.Offset Then
                                        ' In the single-point case the range test is
                                        ' inclusive, so a point exactly shoulderSearchDistance
                                        ' from the edge is drawn.
                                        If Math.Abs(oShoulderOffsetElev.Offset - ShoulderPointsCol(0).Offset) <= shoulderSearchDistance Then
                                            DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, oShoulderOffsetElev, ShoulderPointsCol(0), _
                                                                     ShoulderCode, ShoulderCode, _
                                                                     ExistingShoulderLinkCode, shoulderDepth)
                                        End If

                                    Else
                                        ' This draws from the shoulder point to the right edge,
                                        ' only when the point lies within shoulderSearchDistance
                                        ' of that edge.
                                        If Math.Abs(oShoulderOffsetElev2.Offset - ShoulderPointsCol(0).Offset) <= shoulderSearchDistance Then
                                            DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, ShoulderPointsCol(0), oShoulderOffsetElev2, _
                                                                                ShoulderCode, ShoulderCode, ExistingShoulderLinkCode, shoulderDepth)
                                        End If
                                    End If
                                ElseIf ShoulderPointsCol.Count >= 2 Then
                                    ' With two or more points, the first is drawn from the
                                    ' left edge and the last to the right edge, each only when
                                    ' strictly closer than shoulderSearchDistance. Points
                                    ' between them, and end points out of range, become Error
                                    ' points. Example: edges at 12 and 40, a distance of 15
                                    ' and points at 20, 30 and 38 give shoulders 12 to 20 and
                                    ' 38 to 40, and 30 is marked.
                                    For k As Integer = 0 To ShoulderPointsCol.Count - 1
                                        ' Only the first point is tried against the left edge.
                                        If k = 0 Then
                                            If Math.Abs(oShoulderOffsetElev.Offset - ShoulderPointsCol(k).Offset) < shoulderSearchDistance Then
                                                DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, oShoulderOffsetElev, ShoulderPointsCol(k), _
                                                                         ShoulderCode, ShoulderCode, ExistingShoulderLinkCode, shoulderDepth)
                                            Else
                                                CorridorPoints.Add(ShoulderPointsCol(k).Offset, ShoulderPointsCol(k).Elevation, "Error")

                                            End If

                                        ElseIf (k > 0 And k < ShoulderPointsCol.Count - 1) Then
                                            ' Points between the first and the last are always
                                            ' marked, never drawn.
                                            CorridorPoints.Add(ShoulderPointsCol(k).Offset, ShoulderPointsCol(k).Elevation, "Error")
                                        ElseIf k = ShoulderPointsCol.Count - 1 Then
                                            If Math.Abs(oShoulderOffsetElev2.Offset - ShoulderPointsCol(k).Offset) < shoulderSearchDistance Then
                                                DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, ShoulderPointsCol(k), oShoulderOffsetElev2, _
                                                                                    ShoulderCode, ShoulderCode, ExistingShoulderLinkCode, shoulderDepth)
                                            Else
                                                CorridorPoints.Add(ShoulderPointsCol(k).Offset, ShoulderPointsCol(k).Elevation, "Error")

                                            End If


                                        End If

                                    Next k
                                End If

                            End If
                        End If

                    End If
                Else
                    ' Last pavement point, only points to shoulder.
                    ShoulderPointsCol = New List(Of PointInMem)
                    ' Mirrors the first-edge case. It walks the shoulder points from the end
                    ' of the list backwards while each lies right of the last pavement edge
                    ' and within shoulderSearchDistance.
                    For z As Integer = shoulderPts.Count - 1 To 0 Step -1
                        ' The walk starts from the end of the list, so it expects the rightmost
                        ' shoulder crossings to come last.
                        alignment.StationOffset(shoulderPts(z).X, shoulderPts(z).Y, 0.0, corridorState.CurrentStation, oOffset)
                        oOffsetElev = New PointInMem

                        oOffsetElev.Station = corridorState.CurrentStation
                        oOffsetElev.Offset = oOffset
                        oOffsetElev.Elevation = corridorState.CurrentElevation
                        PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                    oOffsetElev.Station, oOffsetElev.Offset, oOffsetElev.Elevation)

                        ' The last pavement edge is converted again for every shoulder point, and
                        ' oOffsetElev2 keeps it for the drawing below.
                        alignment.StationOffset(pavePts(pavePts.Count - 1).X, pavePts(pavePts.Count - 1).Y, 0.0, corridorState.CurrentStation, oOffset)
                        oOffsetElev2.Station = corridorState.CurrentStation
                        oOffsetElev2.Offset = oOffset
                        oOffsetElev2.Elevation = corridorState.CurrentElevation
                        PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                    oOffsetElev2.Station, oOffsetElev2.Offset, oOffsetElev2.Elevation)
                        ' The point must lie strictly right of the last edge and within
                        ' shoulderSearchDistance. The first point that fails ends the walk.
                        If oOffsetElev.Offset > oOffsetElev2.Offset AndAlso _
                            Math.Abs(oOffsetElev2.Offset - oOffsetElev.Offset) <= shoulderSearchDistance Then
                            ShoulderPointsCol.Add(oOffsetElev)
                        Else
                            Exit For
                        End If
                    Next z
                    If Not ShoulderPointsCol Is Nothing AndAlso ShoulderPointsCol.Count > 0 Then
                        If ShoulderPointsCol.Count > 1 Then
                            For j As Integer = 0 To ShoulderPointsCol.Count - 2
                                CorridorPoints.Add(ShoulderPointsCol(j).Offset, ShoulderPointsCol(j).Elevation, "Error")
                            Next

                            ' For example, with the last edge at 24 and shoulder points 30 and 36,
                            ' the backward walk collects 36 and then 30. 36 is marked as Error,
                            ' and the shoulder is drawn from 30 to 24.
                            DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, ShoulderPointsCol(ShoulderPointsCol.Count - 1), oOffsetElev2, _
                                                   ShoulderCode, ShoulderCode, _
                                                   ExistingShoulderLinkCode, shoulderDepth)
                        Else
                            DrawSurfaceFollowingLinks(corridorState, oAlignmentID, oTargetSurfaceID, ShoulderPointsCol(ShoulderPointsCol.Count - 1), oOffsetElev2, _
                                                   ShoulderCode, ShoulderCode, _
                                                   ExistingShoulderLinkCode, shoulderDepth)
                        End If
                    End If


                End If

                ' i moves on once per pavement edge, so the case test at the top of the loop
                ' matches the edge being handled.
                i = i + 1
            Next pt3d

        End Using

    End Sub
    ''' <summary>
    ''' Marks each crossing of a right-of-way style line with a point coded objectType on the
    ''' target surface. When lineHeight is not zero, it also adds a short vertical link coded
    ''' objectType. Elevations are relative to the point filled by GetAlignmentAndOrigin. If the
    ''' surface lookup fails for one point, a warning is recorded and only that point is
    ''' skipped.
    ''' </summary>
    Sub DrawROWObjects(ByVal corridorstate As Autodesk.Civil.Runtime.CorridorState, _
                         ByRef oAlignmentId As ObjectId, _
                         ByVal oTargetSurfaceID As ObjectId, _
                         ByVal objIDs As ObjectIdCollection, _
                         ByVal pts As Point3dCollection, _
                         ByVal objectType As String, _
                         ByVal lineHeight As Double, _
                         ByVal lineOffset As Double)


        Dim tm As Autodesk.AutoCAD.ApplicationServices.TransactionManager = _
                HostApplicationServices.WorkingDatabase.TransactionManager
        Dim CorridorPoints As PointCollection = corridorState.Points
        ' FCPoints holds the two ends of the vertical link and is reused for each crossing.
        Dim FCPoints(1) As IPoint
        Dim fLink As Link
        Dim CorridorLinks As LinkCollection = corridorState.Links

        ' oOffsetElev receives the origin point, and oOffsetElev2 is refilled for each crossing.
        Dim oOffsetElev As New PointInMem
        Dim oOffsetElev2 As New PointInMem

        ' The outer Try ends the whole call quietly if the origin lookup or the alignment fails.
        ' The inner Try handles one crossing at a time.
        Try
            PELTELINSubAssemblyUtilities.FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, oAlignmentID, oOffsetElev)
            Using acTr As Transaction = tm.StartTransaction()
                Dim alignment As Alignment = DirectCast(acTr.GetObject(oAlignmentID, OpenMode.ForRead, False, True), Alignment)

                For i As Integer = 0 To pts.Count - 1
                    Dim oPoint1 As Point3d = pts.Item(i)
                    Dim oPoint2 As Point3d = pts.Item(i)

                    Dim newleftOffset As Double
                    ' oPoint1 and oPoint2 are read from the same index, so X and Y come from one
                    ' crossing.
                    alignment.StationOffset(oPoint1.X, oPoint2.Y, 0.0, corridorState.CurrentStation, newleftOffset)
                    oOffsetElev2.Station = corridorState.CurrentStation
                    oOffsetElev2.Offset = newleftOffset

                    oOffsetElev2.Elevation = corridorState.CurrentElevation
                    Try
                        PELTELINSubAssemblyUtilities.FDOTSAUtilities.CalcElevationOnSurface(oTargetSurfaceID, oAlignmentID, _
                                                oOffsetElev2.Station, oOffsetElev2.Offset, oOffsetElev2.Elevation)

                        ' For example, a surface elevation of 100.3 and an origin elevation of 100
                        ' put the marker at a relative elevation of 0.3.
                        CorridorPoints.Add(oOffsetElev2.Offset, oOffsetElev2.Elevation - oOffsetElev.Elevation, objectType)
                        ' lineHeight only chooses between the two forms; the link's length is
                        ' lineOffset, centred on the surface point. Example: lineOffset 1 at
                        ' relative elevation 0.3 gives a link from -0.2 to 0.8.
                        If (lineHeight <> 0.0) Then
                            FCPoints(0) = CorridorPoints.Add(oOffsetElev2.Offset, _
                                                             oOffsetElev2.Elevation - oOffsetElev.Elevation - lineOffset / 2, _
                                                             "")
                            FCPoints(1) = CorridorPoints.Add(oOffsetElev2.Offset, _
                                                             oOffsetElev2.Elevation - oOffsetElev.Elevation + lineOffset / 2, _
                                                             "")
                            fLink = CorridorLinks.Add(FCPoints(0), FCPoints(1), objectType)
                            Dim j As Integer = 0
                        Else
                            ' Without a link, a second coded point is placed lineOffset above
                            ' the surface point.
                            CorridorPoints.Add(oOffsetElev2.Offset, oOffsetElev2.Elevation - oOffsetElev.Elevation + lineOffset, objectType)

                        End If

                    Catch ex As System.Exception
                        ' The same warning text is recorded for each crossing whose lookup fails,
                        ' so several skipped points give several warnings.
                        Dim strError As String = "ROW object encountered outside surface boundary, "
                        corridorState.RecordError(CorridorError.Informational, _
                                                CorridorErrorLevel.Warning, _
                                                strError, _
                                                "Existing Features", True)
                    End Try
                Next i
            End Using
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Draws a layer of the given depth whose top follows the target surface between two
    ''' points. Each end gets a vertical link from the surface point down by depth, with
    ''' leftCode or rightCode on its top point. The bottom is a chain through the surface sample
    ''' points, each lowered by depth. All offsets and elevations are made relative to the point
    ''' filled by GetAlignmentAndOrigin. Example: that point at offset 0 and elevation 100,
    ''' depth 0.667, and the left point at offset -12 with elevation 100.5 give a left link from
    ''' (-12, 0.5) to (-12, -0.167).
    ''' </summary>
    Sub DrawSurfaceFollowingLinks(ByVal corridorstate As Autodesk.Civil.Runtime.CorridorState, _
                                    ByRef oAlignmentID As ObjectId, _
                                    ByVal oTargetSurfaceId As ObjectId, _
                                    ByVal oLeftPoint As Autodesk.Civil.DatabaseServices.PointInMem, _
                                    ByVal oRightPoint As Autodesk.Civil.DatabaseServices.PointInMem, _
                                    ByVal leftCode As String, _
                                    ByVal rightCode As String, _
                                    ByVal linkCode As String, _
                                    ByVal depth As Double)


        Dim CorridorPoints As PointCollection = corridorState.Points
        Dim CorridorLinks As LinkCollection = corridorState.Links


        ' SampleSection cuts the target surface between the two points. Only the start point
        ' of each sampled link becomes a vertex of the bottom chain; the right point closes
        ' the chain instead of the last link's end.
        Dim slicePts As SampledSectionLinkCollection = corridorState.SampleSection(oTargetSurfaceId, oAlignmentID, oLeftPoint, oRightPoint)

        ' The first loop only counts the samples. The collection is walked a second time to fill
        ' the arrays.
        Dim oLSampledSectionLink As SampledSectionLink
        Dim ptCount As Integer
        Dim offsetDec(4) As Double
        Dim elevDec(4) As Double
        ptCount = 0
        For Each oLSampledSectionLink In slicePts
            ptCount += 1
        Next oLSampledSectionLink
        ' An empty sample is recorded as a corridor error against TargetSurface, and this layer
        ' is not drawn.
        If ptCount < 1 Then
            PELTELINSubAssemblyUtilities.FDOTSAUtilities.RecordError(corridorState, _
                CType(-2147221488, Autodesk.Civil.Runtime.CorridorError), _
                "TargetSurface", "PELTELINExistingFeatures")
            Exit Sub
        End If

        ' The arrays are sized to the sample count, from index 0 to ptCount - 1.
        Dim Boffsets(ptCount - 1) As Double
        Dim Belevations(ptCount - 1) As Double
        Dim oFPs(1) As IPoint

        Dim oOffsetElev As New PointInMem
        Dim oNotUsed As Double
        ' The origin point is fetched here, and every stored offset and elevation is taken
        ' relative to it.
        PELTELINSubAssemblyUtilities.FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, oAlignmentId, oOffsetElev)
        Dim leftOffset As Double = PELTELINSubAssemblyUtilities.FDOTSAUtilities.AdjustOffset(corridorState, oOffsetElev.Offset)

        offsetDec(1) = 0.0#
        elevDec(1) = oNotUsed - oOffsetElev.Elevation
        Dim sec As Integer = 0
        ' Lowering every sampled elevation by depth keeps the bottom chain parallel to the
        ' surface. Example with depth 0.5 and origin elevation 100: samples at 100.2 and 100.6
        ' become -0.3 and 0.1.
        For Each oLSampledSectionLink In slicePts
            ' Only each sample's start offset and elevation are stored. Its end point is not read.
            Boffsets(sec) = oLSampledSectionLink.StartPointOffset - oOffsetElev.Offset
            Belevations(sec) = oLSampledSectionLink.StartPointElevation - oOffsetElev.Elevation - depth
            sec += 1
        Next oLSampledSectionLink
        ' Pass 0 draws only the left end link. Each later pass links sample i-1 to sample i,
        ' so n samples give n-1 bottom links. No link joins the left end's bottom point to
        ' sample 0.
        For i As Integer = 0 To ptCount - 1

            If i = 0 Then
                ' For example, a left point at offset -12 and elevation 100.5, with the origin at
                ' offset 0 and elevation 100 and a depth of 0.5, gives points (-12, 0.5) coded
                ' leftCode and (-12, 0).
                oFPs(0) = CorridorPoints.Add(oLeftPoint.Offset - oOffsetElev.Offset, _
                                             oLeftPoint.Elevation - oOffsetElev.Elevation, _
                                             leftCode)
                oFPs(1) = CorridorPoints.Add(oLeftPoint.Offset - oOffsetElev.Offset, _
                                             oLeftPoint.Elevation - oOffsetElev.Elevation - depth, "")
            ElseIf (i > 0 And i <= (ptCount - 1)) Then
                ' For example, three samples give the left end link, bottom links s0-s1 and s1-s2,
                ' the closing link from s2 to the right bottom, and the right end link: five links
                ' in all.
                oFPs(0) = CorridorPoints.Add(Boffsets(i - 1), _
                                             Belevations(i - 1), "")
                oFPs(1) = CorridorPoints.Add(Boffsets(i), _
                                             Belevations(i), "")
            End If
            ' Every link is given freshly added points, so neighbouring links never share a
            ' point object; a vertex touched by two links is added twice.
            CorridorLinks.Add(oFPs, linkCode)
        Next
        ' Closes the bottom chain from the last sample to the right point lowered by depth.
        oFPs(0) = CorridorPoints.Add(Boffsets(ptCount - 1), _
                                     Belevations(ptCount - 1), "")
        ' The closing bottom point is the right point lowered by depth, so the chain ends straight
        ' below the right top.
        oFPs(1) = CorridorPoints.Add(oRightPoint.Offset - oOffsetElev.Offset, _
                                     oRightPoint.Elevation - oOffsetElev.Elevation - depth, "")
        CorridorLinks.Add(oFPs, linkCode)

        ' The right end link runs from the surface point down by depth. rightCode marks only
        ' its top point, as leftCode does on the left.
        oFPs(0) = CorridorPoints.Add(oRightPoint.Offset - oOffsetElev.Offset, _
                                         oRightPoint.Elevation - oOffsetElev.Elevation, _
                                         rightCode)
        ' The right end link is added last, from the coded top point down by depth.
        oFPs(1) = CorridorPoints.Add(oRightPoint.Offset - oOffsetElev.Offset, _
                                     oRightPoint.Elevation - oOffsetElev.Elevation - depth, "")
        CorridorLinks.Add(oFPs, linkCode)
    End Sub
    ''' <summary>
    ''' Draws a three-sided box: a vertical link down from each end and one flat bottom link at
    ''' a single elevation, oMidElevCheck. Unlike DrawSurfaceFollowingLinks, the ground between
    ''' the ends does not shape the bottom. Offsets and elevations are relative to the point
    ''' filled by GetAlignmentAndOrigin.
    ''' </summary>
    Sub DrawHorizontalLinks(ByVal corridorstate As Autodesk.Civil.Runtime.CorridorState, _
                                    ByRef oAlignmentID As ObjectId, _
                                    ByVal oTargetSurfaceId As ObjectId, _
                                    ByVal oLeftPoint As Autodesk.Civil.DatabaseServices.PointInMem, _
                                    ByVal oRightPoint As Autodesk.Civil.DatabaseServices.PointInMem, _
                                    ByVal leftCode As String, _
                                    ByVal rightCode As String, _
                                    ByVal linkCode As String, _
                                    ByVal depth As Double, _
                                    ByVal side As String)


        Dim CorridorPoints As PointCollection = corridorState.Points
        Dim CorridorLinks As LinkCollection = corridorState.Links

        ' Only the number of samples is used here. Zero records an error, and the box's shape
        ' comes from the two end points alone.
        Dim slicePts As SampledSectionLinkCollection = corridorState.SampleSection(oTargetSurfaceId, oAlignmentID, oLeftPoint, oRightPoint)

        Dim oLSampledSectionLink As SampledSectionLink
        Dim ptCount As Integer
        Dim offsetDec(4) As Double
        Dim elevDec(4) As Double
        ptCount = 0
        For Each oLSampledSectionLink In slicePts
            ptCount += 1
        Next
        ' Unlike in DrawSurfaceFollowingLinks, no Exit Sub follows here, so the box is still drawn
        ' after the error is recorded.
        If ptCount < 1 Then
            PELTELINSubAssemblyUtilities.FDOTSAUtilities.RecordError(corridorState, _
                CType(-2147221488, Autodesk.Civil.Runtime.CorridorError), _
                "TargetSurface", "PELTELINExistingFeatures")
        End If

        Dim Boffsets(ptCount - 1) As Double
        Dim Belevations(ptCount - 1) As Double
        Dim oLinks(1) As IPoint

        Dim oOffsetElev As New PointInMem

        ' All offsets and elevations below are made relative to this origin point.
        PELTELINSubAssemblyUtilities.FDOTSAUtilities.GetAlignmentAndOrigin(corridorState, oAlignmentID, oOffsetElev)
        Dim oMidElevCheck As Double
        Dim leftOffset As Double = PELTELINSubAssemblyUtilities.FDOTSAUtilities.AdjustOffset(corridorState, oOffsetElev.Offset)
        ' side picks which end sets the bottom. "left" or "right" hangs it depth below that
        ' end. Any other value, including "", uses the lower end, so the bottom sits at least
        ' depth below both tops. Example: ends at 101.2 and 100.8, origin elevation 100, depth
        ' 0.5 and side "" give a bottom at 0.3; the left link then drops 0.9 and the right
        ' link 0.5.
        If side.ToLower = "left" Then
            ' For example, with side "left", a left end at 101.2, an origin elevation of 100 and a
            ' depth of 0.5, the bottom is at 0.7. If the right end sits below 0.7 in relative
            ' terms, its link runs up to the bottom.
            oMidElevCheck = oLeftPoint.Elevation - oOffsetElev.Elevation - depth
        ElseIf side.ToLower = "right" Then
            oMidElevCheck = oRightPoint.Elevation - oOffsetElev.Elevation - depth
        Else
            If oLeftPoint.Elevation <= oRightPoint.Elevation Then
                oMidElevCheck = oLeftPoint.Elevation - oOffsetElev.Elevation - depth
            Else
                oMidElevCheck = oRightPoint.Elevation - oOffsetElev.Elevation - depth
            End If
        End If

        ' leftCode and rightCode go on the two top points only; the bottom corners are added
        ' without a code.
        oLinks(0) = CorridorPoints.Add(oLeftPoint.Offset - oOffsetElev.Offset, _
                                         oLeftPoint.Elevation - oOffsetElev.Elevation, _
                                         leftCode)
        ' The left end link runs from the coded top point down to the bottom elevation.
        oLinks(1) = CorridorPoints.Add(oLeftPoint.Offset - oOffsetElev.Offset, oMidElevCheck, "")
        CorridorLinks.Add(oLinks, linkCode)
        oLinks(0) = CorridorPoints.Add(oLeftPoint.Offset - oOffsetElev.Offset, oMidElevCheck, "")
        ' The bottom link gets its own new corner points, separate from those that end the two end
        ' links.
        oLinks(1) = CorridorPoints.Add(oRightPoint.Offset - oOffsetElev.Offset, oMidElevCheck, "")
        CorridorLinks.Add(oLinks, linkCode)

        oLinks(0) = CorridorPoints.Add(oRightPoint.Offset - oOffsetElev.Offset, oMidElevCheck, "")
        oLinks(1) = CorridorPoints.Add(oRightPoint.Offset - oOffsetElev.Offset, _
                                         oRightPoint.Elevation - oOffsetElev.Elevation, _
                                         rightCode)
        ' The right end link runs from the bottom elevation up to the top point coded rightCode.
        CorridorLinks.Add(oLinks, linkCode)

    End Sub

#End Region

    ''' <summary>
    ''' Reads Pts as pavement edge pairs (0,1), (2,3) and so on, and reports whether currPt's
    ''' offset lies strictly inside any pair. A point exactly on an edge counts as outside.
    ''' An odd last edge is skipped. A pair contains points only when its first offset is the
    ''' smaller, so each pair must run left to right. Example: edges -24, -12, 12, 24 contain
    ''' -18 and 18 but not 0. An empty Pts returns False.
    ''' </summary>
    Function pointInsidePavementStructure(ByVal corridorstate As Autodesk.Civil.Runtime.CorridorState, _
                ByRef oAlignmentId As ObjectId, _
                                          ByVal currPt As Point3d, _
                                          ByVal Pts As Point3dCollection) As Boolean


        Dim tm As TransactionManager = _
            HostApplicationServices.WorkingDatabase.TransactionManager
        Dim oOffset As Double
        Using acTr As Transaction = tm.StartTransaction()
            Dim alignment As Alignment = _
                DirectCast(acTr.GetObject(oAlignmentId, OpenMode.ForRead, False, True), Alignment)

            ' The tested point's offset is measured once and compared with each pair.
            alignment.StationOffset(currPt.X, currPt.Y, 0.0, corridorState.CurrentStation, oOffset)

            ' Step 2 reads Pts as the pairs (0,1) and (2,3). With fewer than two points, the loop
            ' does not run.
            For i As Integer = 0 To Pts.Count - 2 Step 2
                Dim offsetLeft As Double
                alignment.StationOffset(Pts(i).X, Pts(i).Y, 0.0, corridorState.CurrentStation, offsetLeft)
                Dim offsetRight As Double
                alignment.StationOffset(Pts(i + 1).X, Pts(i + 1).Y, 0.0, corridorState.CurrentStation, offsetRight)
                ' Both limits are strict, so a point exactly on an edge is not inside.
                If oOffset > offsetLeft And oOffset < offsetRight Then
                    Return True
                End If
            Next
        End Using
        ' False here means no pair contained the offset, or Pts held fewer than two points.
        Return False
    End Function
    ''' <summary>
    ''' Unlike pointInsidePavementStructure, this tests every neighbouring pair, including the
    ''' gap between one pavement's right edge and the next one's left edge. It returns the first
    ''' pair whose offsets strictly bracket currPt. With edges -24, -12, 12, 24, a point at
    ''' offset 0 gives indexes 1 and 2, the gap between the two pavements. With no bracketing
    ''' pair, insidePavement becomes False and the index arguments keep whatever they held.
    ''' </summary>
    Sub returnSurroundingPavementPoints(ByVal corridorstate As Autodesk.Civil.Runtime.CorridorState, _
        ByRef oAlignmentId As ObjectId, _
        ByVal Pts As Point3dCollection, _
                                        ByVal currPt As Point3d, _
                                        ByRef leftPtIndex As Integer, _
                                        ByRef rightPtIndex As Double, _
                                        ByRef insidePavement As Boolean)


        Dim tm As TransactionManager = _
            HostApplicationServices.WorkingDatabase.TransactionManager
        Using acTr As Transaction = tm.StartTransaction()
            Dim alignment As Alignment = _
                DirectCast(acTr.GetObject(oAlignmentId, OpenMode.ForRead, False, True), Alignment)

            Dim offsetCurr As Double
            ' The offset of currPt is measured once and compared with every neighbouring pair.
            alignment.StationOffset(currPt.X, currPt.Y, 0.0, corridorState.CurrentStation, offsetCurr)

            ' Count - 2 stops at the last neighbouring pair. Fewer than two points skips the
            ' loop and leaves insidePavement False.
            For i As Integer = 0 To Pts.Count - 2
                Dim offsetLeft As Double
                alignment.StationOffset(Pts(i).X, Pts(i).Y, 0.0, corridorState.CurrentStation, offsetLeft)
                Dim offsetRight As Double
                alignment.StationOffset(Pts(i + 1).X, Pts(i + 1).Y, 0.0, corridorState.CurrentStation, offsetRight)
                ' The first bracketing pair wins, and the Exit Sub leaves insidePavement True.
                If offsetCurr > offsetLeft And offsetCurr < offsetRight Then
                    leftPtIndex = i
                    rightPtIndex = i + 1
                    insidePavement = True
                    Exit Sub
                End If
            Next
        End Using
        ' This is reached only when no pair bracketed the offset.
        insidePavement = False
    End Sub

#End Region

End Class
