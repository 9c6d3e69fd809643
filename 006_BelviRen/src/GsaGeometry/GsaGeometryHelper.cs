/*
 * Provides the static helpers behind subassembly geometry. They turn geometry records into string
 * dictionaries and back. A runtime-services object holds every host callback. A parameter-string
 * evaluator resolves "\\" references, MOD modifiers and unit-suffixed literals into strings. A set
 * of 2D routines handles line intersection, fillets, arc sweeping, polyline offsetting and pipe
 * outlines. The evaluator reads parameters from the active Subassembly, points through the
 * GetPointDelegate it is given, and host values through delegates held by the subassembly's
 * SubassemblyRuntimeUtilities. The static GetSideMethod must be assigned before any BUMP modifier
 * is evaluated.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Globalization;
using SybeTraAppUtils.Collections;
using MoreLinq;
using BelviRen.Parameters;
using System.Windows;
using System.IO;
using System.Windows.Media.Media3D;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;

// having this power come from Visual Basic is a bit disappointing
using Strings = Microsoft.VisualBasic.Strings;
using SybeTraC3DM = BelviRen.SybeTraC3DM;
using SybeTraAppUtils.Strings;
using BelviRen.RpnCalc;
using BelviRen.SaGeometryBase;


namespace BelviRen.GsaGeometry
{
    #region GsaGeometryHelper

    /// <summary>
    /// Holds the delegate types, the runtime-services container, the parameter-string evaluator and
    /// the geometry routines as static members. The one piece of shared mutable state is the static
    /// GetSideMethod field, which the parameter evaluator reads.
    /// </summary>
    public static class GsaGeometryHelper
    {



        #region Extensions region

        /// <summary>
        /// Writes the three common geometry fields into a new string dictionary under the key
        /// constants declared below. The type code is stored as its integer value in text form, so
        /// QuickDeserialize can cast it back to the enum.
        /// </summary>
        public static SybeTraAppUtils.Collections.SerializableDictionary<string, string> QuickSerialize(this GsaGeometryBase obj)
        {
            SybeTraAppUtils.Collections.SerializableDictionary<string, string> vals = new SybeTraAppUtils.Collections.SerializableDictionary<string, string>();

            // The enum is cast to int before ToString so the stored value is a number, not the
            // enum member name, and Convert.ToInt32 in QuickDeserialize can read it back.
            vals.Add(_GeometryTypeCodePropertyName, ((int)obj.GeometryTypeCode).ToString());
            vals.Add(_GeometryIdPropertyName, obj.GeometryId.ToString());
            vals.Add(_IsHiddenPropertyName, obj.IsHidden);


            return vals;
        }

        /// <summary>
        /// Rebuilds a geometry object from a dictionary made by QuickSerialize or one with the same
        /// keys. The type code entry must be present, because it decides which concrete class
        /// GeometryTypeCodeHelper instantiates. Every other key is then handed to
        /// ApplyPropertyValue as a name and string value.
        /// </summary>
        public static GsaGeometryBase QuickDeserialize(SybeTraAppUtils.Collections.SerializableDictionary<string, string> serData)
        {

            // The type code is read first because the object cannot be created until its concrete
            // type is known.
            GeometryTypeCodeEnum GeometryTypeCode = (GeometryTypeCodeEnum)Convert.ToInt32(serData[_GeometryTypeCodePropertyName]);
            GsaGeometryBase geom = BelviRen.Enumerations.GeometryTypeCodeHelper.CreateInstanceOfType(GeometryTypeCode);
            // The type code key is excluded here because it was consumed to create the instance
            // and is not a settable property. Each remaining key, such as the id and hidden flag,
            // is applied in the order the dictionary enumerates them.
            foreach (string nm in serData.Keys.Except(new String[] { _GeometryTypeCodePropertyName }))
            {
                geom.ApplyPropertyValue(nm, serData[nm]);
            }

            return geom;

        }

        #endregion

        /// <summary>
        /// These three names are the dictionary keys shared by QuickSerialize and QuickDeserialize.
        /// Changing one changes the stored format for both.
        /// </summary>
        const string _GeometryTypeCodePropertyName = "GeometryTypeCode";
        const string _GeometryIdPropertyName = "GeometryId";
        const string _IsHiddenPropertyName = "IsHidden";

        /// <summary>
        /// Process-wide side callback read by the BUMP modifier in GetParamValueGseLayout. It is
        /// separate from each subassembly's own GetSide delegate. If it has not been assigned when
        /// a BUMP modifier is parsed, the Invoke call on it throws.
        /// </summary>
        public static GetSideDelegate GetSideMethod;



        #region SubassemblyRuntimeUtilities Class


        /// <summary>
        /// Container for every host service a subassembly needs at run time: point, link and shape
        /// lookup, parameter get and set, surface and pipe queries, baseline state, messages,
        /// XRecords and licensing. The constructor stores each delegate as given, without null
        /// checks. Each accessor method returns the stored delegate rather than calling it, so
        /// callers write GetSide().Invoke(). Only OverrideSetValueMethods changes a delegate after
        /// construction.
        /// </summary>
        public class SubassemblyRuntimeUtilities
        {
            #region Ctor

            public SubassemblyRuntimeUtilities(GetPointDelegate GetPoint,
                GetRefPointDelegate GetRefPoint,
                GetLinkDelegate GetLink,
                GetParamValueDelegate GetParamRuntimeValue,
                SetParamValueDelegate SetParamValue,
                SetVariableValueDelegate SetVariableValue,
                EvalConditionalDelegate EvalConditional,
                GetSideDelegate GetSide,
                PostWarningDelegate PostWarning,
                PostErrorDelegate PostError,
                AbortSubassemblyDelegate AbortSubassembly,
                PostMessageToCommandHistoryDelegate PostMessageToCommandHistory,
                GetSurfacePointsDelegate GetSurfacePoints,
                IntersectSurfaceDelegate IntersectSurface,
                GetElevationOnSurfaceDelegate GetElevationOnSurface,
                GetPipePropertiesDelegate GetPipeRadius,
                ResolveSuperDelegate ResolveSuper,
                PostStopProcessingConditionalErrorDelegate PostStopConditionalError,
                GetOriginRelativeToBaselineDelegate GetOriginRelativeToBaseline,
                GetCurrentStationDelegate GetCurrentStation,
                GetCurrentBaselineRadiusDelegate GetCurrentBaselineRadius,
                InvokeSubassemblyDelegate InvokeSubassembly,
                GetMarkedPointDelegate GetMarkedPoint,
                SetMarkedPointDelegate SetMarkedPoint,
                GetXRecordDelegate GetXRecord,
                SetXRecordDelegate SetXRecord,
                GetParamValue2Delegate GetParamValue2,
                GetCurrentModeDelegate GetCurrentMode,
                HostIsSaSDelegate GetHostIsSaS,
                GetAllLinksDelegate GetAllLinks,
                RemoveXRecordDelegate RemoveXRecord,
                GetLinksCollectionDelegate GetLinksCollection,
                CheckLicenseDelegate CheckLicense,
                SimpleEncryptDelegate SimpleEncrypt,
                SimpleDecryptDelegate SimpleDecrypt,
                SetIntellassemblySpecialInstructionDelegate SetIntellassemblySpecialInstruction,
                GetCurrentProfileGradeDelegate GetCurrentProfileGrade,
                GetCurrentAligmentAzimuthDelegate GetCurrentAligmentAzimuth,
                GetCurrentAligmentDeltaAzimuthDelegate GetCurrentAligmentDeltaAzimuth,
                CountIntellassemblyTargetsDelegate CountIntellassemblyTargets,
                GetSuperelevationCriticalStationDataDelegate GetSuperelevationCriticalStationData,
                InsertBlockDelegate InsertBlock,
                ParseBoolDelegate ParseBool,
                GetWorldCoordinatesDelegate GetWorldCoordinates,
                GetSubassemblyNameDelegate GetSubassemblyName,
                ResolveSuperOnTargetDelegate ResolveSuperOnTarge,
                GetBaselinePropertiesDelegate GetBaselineProperties,
                GetRailCantDataDelegate GetRailCantData,
                GetCorridorPropertiesDelegate GetCorridorProperties,
                GetAllShapesDelegate GetAllShapes,
                IsFirstOrLastStationOnRegionDelegate IsFirstStationOnRegion,
                IsFirstOrLastStationOnRegionDelegate IsLastStationOnRegion,
                IsOnFirstRegionDelegate IsOnFirstRegion,
                IsOnLastRegionDelegate IsOnLastRegion,
                GetAllPointsDelegate GetAllPoints)
            {
                // Each constructor argument goes into its matching private field. A null argument
                // is stored as null and only fails when a caller invokes what the accessor
                // returns.
                this._GetPoint = GetPoint;
                this._GetRefPoint = GetRefPoint;
                this._GetLink = GetLink;
                this._GetParamValue = GetParamRuntimeValue;
                this._SetParamValue = SetParamValue;
                this._SetVariableValue = SetVariableValue;
                this._EvalConditional = EvalConditional;
                this._GetSide = GetSide;
                this._PostWarning = PostWarning;
                this._PostError = PostError;
                this._AbortSubassembly = AbortSubassembly;
                this._PostMessageToCommandHistory = PostMessageToCommandHistory;
                this._GetSurfacePoints = GetSurfacePoints;
                this._IntersectSurface = IntersectSurface;
                this._GetElevationOnSurface = GetElevationOnSurface;
                // The GetPipeRadius argument is a GetPipePropertiesDelegate. It is exposed by the
                // accessor named GetPipeProperties, not by one named after the argument.
                this._GetPipeRadius = GetPipeRadius;
                this._ResolveSuper = ResolveSuper;
                this._PostStopConditionalError = PostStopConditionalError;
                this._GetOriginRelativeToBaseline = GetOriginRelativeToBaseline;
                this._GetCurrentStation = GetCurrentStation;
                this._GetCurrentBaselineRadius = GetCurrentBaselineRadius;
                this._InvokeSubassembly = InvokeSubassembly;
                this._GetMarkedPoint = GetMarkedPoint;
                this._SetMarkedPoint = SetMarkedPoint;
                this._GetXRecord = GetXRecord;
                this._SetXRecord = SetXRecord;
                this._GetParamValue2 = GetParamValue2;
                this._GetCurrentMode = GetCurrentMode;
                this._HostIsSaS = GetHostIsSaS;
                this._GetAllLinks = GetAllLinks;
                this._RemoveXRecord = RemoveXRecord;
                this._GetLinksCollection = GetLinksCollection;
                this._CheckLicense = CheckLicense;
                this._SimpleEncrypt = SimpleEncrypt;
                this._SimpleDecrypt = SimpleDecrypt;
                this._SetIntellassemblySpecialInstruction = SetIntellassemblySpecialInstruction;
                this._GetCurrentProfileGrade = GetCurrentProfileGrade;
                this._GetCurrentAligmentAzimuth = GetCurrentAligmentAzimuth;
                this._GetCurrentAligmentDeltaAzimuth = GetCurrentAligmentDeltaAzimuth;
                this._CountIntellassemblyTargets = CountIntellassemblyTargets;
                this._GetSuperelevationCriticalStationData = GetSuperelevationCriticalStationData;
                this._InsertBlock = InsertBlock;
                this._ParseBool = ParseBool;
                this._GetWorldCoordinates = GetWorldCoordinates;
                this._GetSubassemblyName = GetSubassemblyName;
                // The constructor argument is spelled ResolveSuperOnTarge; it is stored in
                // _ResolveSuperOnTarget and returned by ResolveSuperOnTarget().
                this._ResolveSuperOnTarget = ResolveSuperOnTarge;
                this._GetBaselineProperties = GetBaselineProperties;
                this._GetRailCantData = GetRailCantData;
                this._GetCorridorProperties = GetCorridorProperties;
                this._GetAllShapes = GetAllShapes;
                // IsFirstStationOnRegion and IsLastStationOnRegion share the delegate type
                // IsFirstOrLastStationOnRegionDelegate, so two separate callbacks of the same
                // signature are kept in two fields.
                this._IsFirstStationOnRegion = IsFirstStationOnRegion;
                this._IsOnFirstRegion = IsOnFirstRegion;
                this._IsOnLastRegion = IsOnLastRegion;
                this._IsLastStationOnRegion = IsLastStationOnRegion;
                this._GetAllPoints = GetAllPoints;
            }

            #endregion



            #region Functions

            /// <summary>
            /// Every accessor from here down returns a delegate without invoking it. A null stored
            /// in the constructor comes back as null, and invoking it throws.
            /// GetParamValueGseLayout checks GetSide() for null before calling it, but calls the
            /// origin, station, radius, grade and azimuth accessors directly.
            /// </summary>
            public GetAllPointsDelegate GetAllPoints()
            {
                return _GetAllPoints;
            }

            public IsFirstOrLastStationOnRegionDelegate IsLastStationOnRegion()
            {
                return _IsLastStationOnRegion;
            }

            public IsFirstOrLastStationOnRegionDelegate IsFirstStationOnRegion()
            {
                return _IsFirstStationOnRegion;
            }

            public IsOnFirstRegionDelegate IsOnFirstRegion()
            {
                return _IsOnFirstRegion;
            }

            public IsOnLastRegionDelegate IsOnLastRegion()
            {
                return _IsOnLastRegion;
            }

            public GetAllShapesDelegate GetAllShapes()
            {
                return _GetAllShapes;
            }

            public GetCorridorPropertiesDelegate GetCorridorProperties()
            {
                return _GetCorridorProperties;
            }

            public ResolveSuperOnTargetDelegate ResolveSuperOnTarget()
            {
                return _ResolveSuperOnTarget;
            }

            public GetWorldCoordinatesDelegate GetWorldCoordinates()
            {
                return this._GetWorldCoordinates;
            }

            public GetSuperelevationCriticalStationDataDelegate GetSuperelevationCriticalStationData()
            {
                return this._GetSuperelevationCriticalStationData;
            }

            public CountIntellassemblyTargetsDelegate CountIntellassemblyTargets()
            {
                return this._CountIntellassemblyTargets;
            }

            public GetLinksCollectionDelegate GetLinksCollection()
            {
                return _GetLinksCollection;
            }

            public RemoveXRecordDelegate RemoveXRecord()
            {
                return _RemoveXRecord;
            }

            public GetAllLinksDelegate GetAllLinks()
            {
                return _GetAllLinks;
            }

            public GetParamValue2Delegate GetParamValue2()
            {
                return _GetParamValue2;
            }


            /// <summary>
            /// GetParamValueGseLayout's obsolete overload wraps this delegate's Invoke in a new
            /// GetPointDelegate, so it sees the delegate stored at that moment.
            /// </summary>
            public GetPointDelegate GetPoint()
            {
                return _GetPoint;
            }

            public GetLinkDelegate GetLink()
            {
                return _GetLink;
            }

            public GetParamValueDelegate GetParamValue()
            {
                return _GetParamValue;
            }

            public SetParamValueDelegate SetParamValue()
            {
                return _SetParamValue;
            }

            public SetVariableValueDelegate SetVariableValue()
            {
                return _SetVariableValue;
            }

            public EvalConditionalDelegate EvalConditional()
            {
                return _EvalConditional;
            }

            public GetSideDelegate GetSide()
            {
                return _GetSide;
            }

            public PostWarningDelegate PostWarning()
            {
                return _PostWarning;
            }

            public PostErrorDelegate PostError()
            {
                return _PostError;
            }

            public AbortSubassemblyDelegate AbortSubassembly()
            {
                return _AbortSubassembly;
            }

            public GetRefPointDelegate GetRefPoint()
            {
                return _GetRefPoint;
            }

            public GetSurfacePointsDelegate GetSurfacePoints()
            {
                return _GetSurfacePoints;
            }

            public IntersectSurfaceDelegate IntersectSurface()
            {
                return _IntersectSurface;
            }

            /// <summary>
            /// Returns the delegate passed to the constructor as GetPipeRadius; its type returns
            /// pipe size, inside size, shape and insertion offset through out parameters.
            /// </summary>
            public GetPipePropertiesDelegate GetPipeProperties()
            {
                return _GetPipeRadius;
            }

            public ResolveSuperDelegate ResolveSuper()
            {
                return _ResolveSuper;
            }

            public PostStopProcessingConditionalErrorDelegate PostStopConditionalError()
            {
                return _PostStopConditionalError;
            }

            public GetOriginRelativeToBaselineDelegate GetOriginRelativeToBaseline()
            {
                return _GetOriginRelativeToBaseline;
            }

            public GetCurrentStationDelegate GetCurrentStation()
            {
                return _GetCurrentStation;
            }

            public GetCurrentBaselineRadiusDelegate GetCurrentBaselineRadius()
            {
                return _GetCurrentBaselineRadius;
            }

            public InvokeSubassemblyDelegate InvokeSubassembly()
            {
                return _InvokeSubassembly;
            }

            public GetMarkedPointDelegate GetMarkedPoint()
            {
                return _GetMarkedPoint;
            }

            public SetMarkedPointDelegate SetMarkedPoint()
            {
                return _SetMarkedPoint;
            }


            public GetElevationOnSurfaceDelegate GetElevationOnSurface()
            {
                return this._GetElevationOnSurface;
            }

            public SetXRecordDelegate SetXRecord()
            {
                return _SetXRecord;
            }

            public GetXRecordDelegate GetXRecord()
            {
                return _GetXRecord;
            }

            public GetCurrentModeDelegate GetCurrentMode()
            {
                return this._GetCurrentMode;
            }

            /// <summary>
            /// The field is named _HostIsSaS, the constructor argument GetHostIsSaS, and this
            /// accessor also GetHostIsSaS; all three refer to the same delegate.
            /// </summary>
            public HostIsSaSDelegate GetHostIsSaS()
            {
                return this._HostIsSaS;
            }


            public CheckLicenseDelegate CheckLicense()
            {
                return this._CheckLicense;
            }

            public SimpleEncryptDelegate SimpleEncrypt()
            {
                return this._SimpleEncrypt;
            }

            public SimpleDecryptDelegate SimpleDecrypt()
            {
                return this._SimpleDecrypt;
            }

            public PostMessageToCommandHistoryDelegate PostMessageToCommandHistory()
            {
                return _PostMessageToCommandHistory;
            }


            public SetIntellassemblySpecialInstructionDelegate SetIntellassemblySpecialInstruction()
            {
                return this._SetIntellassemblySpecialInstruction;
            }

            public GetCurrentProfileGradeDelegate GetCurrentProfileGrade()
            {
                return this._GetCurrentProfileGrade;
            }

            public GetCurrentAligmentAzimuthDelegate GetCurrentAligmentAzimuth()
            {
                return this._GetCurrentAligmentAzimuth;
            }

            public GetCurrentAligmentDeltaAzimuthDelegate GetCurrentAligmentDeltaAzimuth()
            {
                return this._GetCurrentAligmentDeltaAzimuth;
            }

            public InsertBlockDelegate InsertBlock()
            {
                return this._InsertBlock;
            }

            public ParseBoolDelegate ParseBool()
            {
                return this._ParseBool;
            }

            /// <summary>
            /// Replaces the parameter and variable setters after construction, for example so a
            /// caller can redirect writes while another subassembly runs. Both are replaced
            /// together; passing null for either stores null.
            /// </summary>
            public void OverrideSetValueMethods(SetParamValueDelegate SetParamValueMethod,
                SetVariableValueDelegate SetVariableValueMethod)
            {

                _SetParamValue = SetParamValueMethod;
                _SetVariableValue = SetVariableValueMethod;

            }

            public GetSubassemblyNameDelegate GetSubassemblyName()
            {
                return this._GetSubassemblyName;
            }

            public GetBaselinePropertiesDelegate GetBaselineProperties()
            {
                return this._GetBaselineProperties;
            }

            public GetRailCantDataDelegate GetRailCantData()
            {
                return this._GetRailCantData;
            }


            #endregion



            #region Delegates Storage

            private GetAllPointsDelegate _GetAllPoints;
            private IsFirstOrLastStationOnRegionDelegate _IsFirstStationOnRegion;
            private IsFirstOrLastStationOnRegionDelegate _IsLastStationOnRegion;
            private IsOnFirstRegionDelegate _IsOnFirstRegion;
            private IsOnLastRegionDelegate _IsOnLastRegion;
            private GetAllShapesDelegate _GetAllShapes;
            private GetCorridorPropertiesDelegate _GetCorridorProperties;
            private GetWorldCoordinatesDelegate _GetWorldCoordinates;
            private InsertBlockDelegate _InsertBlock;
            private GetSuperelevationCriticalStationDataDelegate _GetSuperelevationCriticalStationData;
            private PostMessageToCommandHistoryDelegate _PostMessageToCommandHistory;
            private GetPointDelegate _GetPoint;
            private GetLinkDelegate _GetLink;
            private GetParamValueDelegate _GetParamValue;
            private SetParamValueDelegate _SetParamValue;
            private SetVariableValueDelegate _SetVariableValue;
            private EvalConditionalDelegate _EvalConditional;
            private GetSideDelegate _GetSide;
            private PostWarningDelegate _PostWarning;
            private PostErrorDelegate _PostError;
            private AbortSubassemblyDelegate _AbortSubassembly;
            private GetRefPointDelegate _GetRefPoint;
            private GetSurfacePointsDelegate _GetSurfacePoints;
            private IntersectSurfaceDelegate _IntersectSurface;
            private GetPipePropertiesDelegate _GetPipeRadius;
            private ResolveSuperDelegate _ResolveSuper;
            private PostStopProcessingConditionalErrorDelegate _PostStopConditionalError;
            private GetOriginRelativeToBaselineDelegate _GetOriginRelativeToBaseline;
            private GetCurrentStationDelegate _GetCurrentStation;
            private GetCurrentBaselineRadiusDelegate _GetCurrentBaselineRadius;
            private InvokeSubassemblyDelegate _InvokeSubassembly;
            private GetMarkedPointDelegate _GetMarkedPoint;
            private SetMarkedPointDelegate _SetMarkedPoint;
            private GetElevationOnSurfaceDelegate _GetElevationOnSurface;
            private SetXRecordDelegate _SetXRecord;
            private GetXRecordDelegate _GetXRecord;
            private GetParamValue2Delegate _GetParamValue2;
            private GetCurrentModeDelegate _GetCurrentMode;
            private HostIsSaSDelegate _HostIsSaS;
            private GetAllLinksDelegate _GetAllLinks;
            private RemoveXRecordDelegate _RemoveXRecord;
            private GetLinksCollectionDelegate _GetLinksCollection;
            private CheckLicenseDelegate _CheckLicense;
            private SimpleEncryptDelegate _SimpleEncrypt;
            private SimpleDecryptDelegate _SimpleDecrypt;
            private SetIntellassemblySpecialInstructionDelegate _SetIntellassemblySpecialInstruction;
            private GetCurrentProfileGradeDelegate _GetCurrentProfileGrade;
            private GetCurrentAligmentAzimuthDelegate _GetCurrentAligmentAzimuth;
            private GetCurrentAligmentDeltaAzimuthDelegate _GetCurrentAligmentDeltaAzimuth;
            private CountIntellassemblyTargetsDelegate _CountIntellassemblyTargets;
            private ParseBoolDelegate _ParseBool;
            private GetSubassemblyNameDelegate _GetSubassemblyName;
            private ResolveSuperOnTargetDelegate _ResolveSuperOnTarget;
            private GetRailCantDataDelegate _GetRailCantData;
            private GetBaselinePropertiesDelegate _GetBaselineProperties;

            #endregion
        }

        #endregion



        #region public Fields

        /// <summary>
        /// Signature for the callback handed to InvokeSubassemblyDelegate. It receives the invoked
        /// subassembly's external and internal parameters together with the runtime utilities, so
        /// values can be copied back after the nested run.
        /// </summary>
        public delegate void HandlePostbackMappingsDelegate(BelviRen.Parameters.ExternalParameters InvokedSaExternalParams,
        BelviRen.Parameters.InternalParameters InvokedSaInternalParams, SubassemblyRuntimeUtilities SaRtUtils);

        public delegate IEnumerable<ISaPointBase> GetAllPointsDelegate();

        public delegate bool IsFirstOrLastStationOnRegionDelegate();

        public delegate bool IsLastStationOnRegionDelegate();

        public delegate bool IsOnFirstRegionDelegate();

        public delegate bool IsOnLastRegionDelegate();

        public delegate IEnumerable<ISaShapeBase> GetAllShapesDelegate();

        /// <summary>
        /// Corridor name and description come back through ref parameters; the bool result reports
        /// whether the host could supply them.
        /// </summary>
        public delegate bool GetCorridorPropertiesDelegate(ref string CorridorNameValue, ref string CorridorDescriptionValue);
        
        public delegate System.Windows.Media.Media3D.Point3D GetWorldCoordinatesDelegate(ISaPointBase pt);

        /// <summary>
        /// Takes the active subassembly and returns a description, two distances and an error
        /// message through out parameters, with the bool reporting success.
        /// </summary>
        public delegate bool GetSuperelevationCriticalStationDataDelegate(Subassembly ActiveSubassembly, out string Description, out double DistanceFromPrevious, 
            out double DistanceBetween, out string ErrorMessage);

        public delegate void PostMessageToCommandHistoryDelegate(string msg);

        public delegate ISaPointBase GetPointDelegate(string Id);

        /// <summary>
        /// The obsolete GetParamValueGseLayout overload accepts this delegate and
        /// GetPointCodesDelegate as parameters but passes neither of them on.
        /// </summary>
        public delegate Point GetPointCoordsDelegate(string PointId);

        public delegate string GetPointCodesDelegate(string PointId);

        public delegate ISaLinkBase GetLinkDelegate(string Id);

        public delegate Point[] GetLinkGeometryDelegate(string LinkId);

        public delegate Point[] GetShapeGeometryDelegate(string ShapeId);

        /// <summary>
        /// Matches the signature the host uses to resolve a parameter string to text: it receives
        /// the point lookup, the current point id and the side factor. GetParamValueGseLayout has a
        /// similar role but takes an SaMode instead of a point id.
        /// </summary>
        public delegate string GetParamValueDelegate(string ParamValueString, Subassembly ActiveSubassembly, GetPointDelegate GetPointMethod,
            int CurrentPointId, double side);

        /// <summary>
        /// Unlike GetParamValueDelegate, this variant takes the current point object and returns an
        /// object rather than a string, so the caller must cast the result.
        /// </summary>
        public delegate object GetParamValue2Delegate(string ParamValueString, Subassembly ActiveSubassembly, ISaPointBase CurrentPoint, double side);

        public delegate void SetParamValueDelegate(string ParamName, object NewValue, Subassembly ActiveSubassembly);

        public delegate void SetVariableValueDelegate(string VariableName, object NewValue, Subassembly ActiveSubassembly);

        /// <summary>
        /// Evaluates a set of complex conditions against a reference point found through the
        /// supplied GetRefPointDelegate; the int result is whatever index or code the host returns.
        /// </summary>
        public delegate int EvalConditionalDelegate(IEnumerable<ComplexCondition> Conditions, GetRefPointDelegate GetRefPointMethod, int RefPntId);

        public delegate double GetSideDelegate();

        public delegate void PostWarningDelegate(string message);

        public delegate void PostErrorDelegate(string message);

        public delegate void AbortSubassemblyDelegate(string message);

        /// <summary>
        /// Looks up a reference point by id. The out flag separately reports whether an actual
        /// point exists, so a returned object can stand for a missing point.
        /// </summary>
        public delegate ISaPointBase GetRefPointDelegate(string RefPointId, out bool ActualRefPointExists);

        public delegate IEnumerable<Point> GetSurfacePointsDelegate(string TargetSurfaceRef, Subassembly ActiveSubassembly,
            double StartOffset, double EndOffset);

        /// <summary>
        /// Intersects a slope line from SlopeStart with a target surface, searching right or left.
        /// IntersectionIndex selects which crossing to report; the bool says whether one was found.
        /// </summary>
        public delegate bool IntersectSurfaceDelegate(string TargetSurfaceRef, Subassembly ActiveSubassembly,
            Point SlopeStart, double SignedSlope, bool LookRight, int IntersectionIndex, out Point IntersectionPt);

        /// <summary>
        /// Reports a pipe target's outer and inner sizes, its cross-section shape and the offset
        /// from the pipe centre to the insertion point at a station. CalculatePipeGeometry takes
        /// that size and shape to build the outline.
        /// </summary>
        public delegate bool GetPipePropertiesDelegate(string PipeTargetRef, Subassembly ActiveSubassembly,
            double station, SaMode Mode, bool IsRightSide, out double DiameterOrWidth, out double Height, out double InsideDiameterOrWidth,
            out double InsideHeight, out PipeCrossSectionShapeEnum XSectionShape, out Point CenterOffsetElevationToInsertionPt);

        public delegate double ResolveSuperDelegate(string val, double station, Subassembly ActiveSubassembly);

        public delegate double ResolveSuperOnTargetDelegate(object targetEnt, string val, double station, double side, Subassembly ActiveSubassembly);

        public delegate void PostStopProcessingConditionalErrorDelegate(string message);

        public delegate Vector GetOriginRelativeToBaselineDelegate();

        public delegate double GetCurrentStationDelegate();

        public delegate double GetCurrentBaselineRadiusDelegate();

        /// <summary>
        /// Runs another subassembly by name at an origin offset with parameter overrides. It
        /// returns a vector and passes out the produced points, links, shapes and the vectors
        /// ending at the requested special point ids. HandlePostbackMappingsMethod lets the caller
        /// map the nested run's parameters back.
        /// </summary>
        public delegate Vector InvokeSubassemblyDelegate(string name, Vector OffsetToOrigin,
            IEnumerable<NameValuePair> ParamOverrides,
            IEnumerable<string> SpecialVectorEndPointIds,
            SubassemblyCatalog Catalog,
            HandlePostbackMappingsDelegate HandlePostbackMappingsMethod,
            out List<IdVectorPair> SpecialVectors,
            out IEnumerable<ISaPointBase> PointsOut,
            out IEnumerable<ISaLinkBase> LinksOut,
            out IEnumerable<ISaShapeBase> ShapesOut);

        /// <summary>
        /// Reads a named marked point at a station in local coordinates; the bool says whether one
        /// was stored. SetMarkedPointDelegate writes the same kind of record.
        /// </summary>
        public delegate bool GetMarkedPointDelegate(string name, double station, out Point LocalPointCoords);

        public delegate void SetMarkedPointDelegate(string name, double station, Point LocalPointCoords);

        public delegate double GetElevationOnSurfaceDelegate(string SurfaceTargetRef, double ActualOffset);

        /// <summary>
        /// The XRecord delegates address data by a path and a station: SetXRecord writes key-value
        /// pairs, GetXRecord reads the requested keys, RemoveXRecord deletes them.
        /// </summary>
        public delegate void SetXRecordDelegate(string Path, Dictionary<string, string> KeysAndVals, double station);

        public delegate Dictionary<string, string> GetXRecordDelegate(string Path, IEnumerable<string> Keys, double station);

        public delegate void RemoveXRecordDelegate(string Path, IEnumerable<string> Keys, double station);

        public delegate SaMode GetCurrentModeDelegate();

        public delegate bool HostIsSaSDelegate();

        public delegate IEnumerable<ISaLinkBase> GetAllLinksDelegate();

        public delegate IEnumerable<ISaLinkBase> GetLinksCollectionDelegate();

        /// <summary>
        /// Handshake is passed by ref so the host can both read and replace it during the license
        /// check.
        /// </summary>
        public delegate string CheckLicenseDelegate(string AssyName, string CatalogName, ref string Handshake); 

        public delegate string SimpleEncryptDelegate(string val, string key);

        public delegate string SimpleDecryptDelegate(string val, string key);

        public delegate void SetIntellassemblySpecialInstructionDelegate(TordaVel.SpecialInstruction val);

        public delegate double GetCurrentProfileGradeDelegate();

        public delegate double GetCurrentAligmentAzimuthDelegate();

        /// <summary>
        /// Takes a distance along the alignment. The \\BASELINE.DELTA_AZ reference passes 0.01
        /// unless the string gives its own distance.
        /// </summary>
        public delegate double GetCurrentAligmentDeltaAzimuthDelegate(double dist);

        public delegate int CountIntellassemblyTargetsDelegate(string TargetCodeAndParams, bool GetAll, bool LookBack);

        public delegate void InsertBlockDelegate(string BlockName, double station, Point OffElev, Size3D scale, double RotInRadians);
        
        /// <summary>
        /// Same signature as the static ParseBool below, so that method can be supplied wherever
        /// this delegate is expected.
        /// </summary>
        public delegate bool ParseBoolDelegate(IConvertible val, IEnumerable<string> TrueVals);

        public delegate string GetSubassemblyNameDelegate();

        /// <summary>
        /// Every alignment, profile and region property comes back through a ref parameter; the
        /// bool reports whether the host filled them.
        /// </summary>
        public delegate bool GetBaselinePropertiesDelegate(
            ref string AlignmentName, ref double AlignmentStartStation, ref double AlignmentEndStation,
            ref string ProfileName, ref double ProfileStartStation, ref double ProfileEndStation,
            ref double ProfileMinElevation, ref double ProfileMaxElevation,
            ref string RegionDescription, ref double RegionStartStation, ref double RegionEndStation);

        public delegate SybeTraC3DM.RailCANTData GetRailCantDataDelegate();

        #endregion



        /// <summary>
        /// Returns the internal parameter's value converted to a string. The result is an empty
        /// string when the subassembly is null, has no internal parameter collection, or has no
        /// parameter by that name, so callers cannot tell a missing parameter from an empty value.
        /// </summary>
        public static string GetInternalParameterValue(string name, Subassembly ActiveSubassembly)
        {
            string val = string.Empty;
            if (ActiveSubassembly != null && ActiveSubassembly.InternalParameters != null)
            {
                ParameterBase parameter = ActiveSubassembly.InternalParameters.GetParameter(name);
                if (parameter != null)
                {
                    val = parameter.GetValue().ToString();
                }
            }
            return val;
        }

        /// <summary>
        /// External-parameter counterpart of GetInternalParameterValue, with the same empty-string
        /// result for a missing subassembly, collection or parameter.
        /// </summary>
        public static string GetExternalParameterValue(string name, Subassembly ActiveSubassembly)
        {
            string val = string.Empty;
            if (ActiveSubassembly != null && ActiveSubassembly.ExternalParameters != null)
            {
                ParameterBase parameter = ActiveSubassembly.ExternalParameters.GetParameter(name);
                if (parameter != null)
                {
                    val = parameter.GetValue().ToString();
                }
            }
            return val;
        }


        /// <summary>
        /// Decides how GetParamValueGseLayout treats a \\UV value. A missing parameter or one of
        /// type Target is treated as String, so numeric modifiers are not applied to it; any other
        /// parameter maps its declared data type to a category through ParamDataTypeHelper.
        /// </summary>
        private static ParamDataTypeCategoryEnum GetInternalParamDataTypeCategory(string name, Subassembly ActiveSubassembly)
        {

            ParamDataTypeCategoryEnum returnvalue = ParamDataTypeCategoryEnum.String;
            ParameterBase parameter = GetInternalParameter(name, ActiveSubassembly);

            if (parameter != null && parameter.ParamType != SaParamTypeEnum.Target)
            {
                returnvalue = ParamDataTypeHelper.GetParamDataType(parameter.ParamDataType);
            }

            return returnvalue;

        }

        /// <summary>
        /// Same rule as the internal version, applied to external parameters for \\XP references.
        /// </summary>
        private static ParamDataTypeCategoryEnum GetExternalParamDataTypeCategory(string name, Subassembly ActiveSubassembly)
        {

            ParamDataTypeCategoryEnum returnvalue = ParamDataTypeCategoryEnum.String;
            ParameterBase parameter = GetExternalParameter(name, ActiveSubassembly);

            if (parameter != null && parameter.ParamType != SaParamTypeEnum.Target)
            {
                returnvalue = ParamDataTypeHelper.GetParamDataType(parameter.ParamDataType);
            }

            return returnvalue;

        }

        /// <summary>
        /// Returns null when the subassembly or its internal collection is null, and otherwise
        /// whatever GetParameter returns for the name.
        /// </summary>
        public static ParameterBase GetInternalParameter(string name, Subassembly ActiveSubassembly)
        {
            ParameterBase value = null;
            if (ActiveSubassembly != null && ActiveSubassembly.InternalParameters != null)
            {
                ParameterBase parameter = ActiveSubassembly.InternalParameters.GetParameter(name);
                value = parameter;
            }

            return value;
        }

        public static ParameterBase GetExternalParameter(string name, Subassembly ActiveSubassembly)
        {
            ParameterBase value = null;
            if (ActiveSubassembly != null && ActiveSubassembly.ExternalParameters != null)
            {
                ParameterBase parameter = ActiveSubassembly.ExternalParameters.GetParameter(name);
                value = parameter;
            }

            return value;
        }


        /// <summary>
        /// Default true value strings are: "ok", "true", "t", "x", "yes", "y" and "ja", so named because they are
        /// what the Infraworks/Civil3D application recognizes by default as a valid val for boolean strings.
        /// 
        /// Cannot be used for parsing parameter string-lists
        /// </summary>
        private static IEnumerable<string> DefaultTrueValStrings;

        /// <summary>
        /// Builds the list on the first call by copying RuntimeConstants.TrueValStrings and returns
        /// that same list instance on every later call.
        /// </summary>
        public static IEnumerable<string> GetDefaultTrueValStrings()
        {
            // this global variable is for creating them only once at runtime
            if (DefaultTrueValStrings == null)
            {
                DefaultTrueValStrings = new List<string>(BelviRen.SaUtils.RuntimeConstants.TrueValStrings);
            }
            return DefaultTrueValStrings;
        }

        /// <summary>
        /// for parsing strings into true Boolean values
        /// </summary>
        public static bool ParseBool(IConvertible val, IEnumerable<string> TrueVals)
        {
            // Any input that is not a bool and does not match a true string yields false, and so
            // does a null input.
            bool blnVal = false;

            if (val != null)
            {
                // Civil 3D/Autodesk Infraworks does not seem to recognizes a "BOOLEAN" datatype unlike Bentley...the default list of string values that 
                // AD considers to represent a true value are:
                // "ok", "true", "t", "x", "yes", "y" and "ja"
                // all other values are considered to be false.

                // IMPORTANT: this is case-insensitive.

                IEnumerable<string> TrueVals2 = TrueVals == null ? GetDefaultTrueValStrings() : TrueVals.Union(GetDefaultTrueValStrings());

                // it's already a native bool no conversion is needed
                if (val is bool)
                {
                    // A boxed bool is returned as is, without any string matching.
                    blnVal = (bool)val;
                }
                else
                {
                    // Both sides are lower-cased before comparing, so matching ignores case. For
                    // example, with TrueVals containing "On", an input of "ON" becomes "on" and
                    // matches.
                    var TrueVals3 = TrueVals2.Select(item => item.ToLower());
                    blnVal = TrueVals3.Contains(val.ToString().ToLower());
                }

            }
            return blnVal;
        }

        /// <summary>
        /// Turns a literal parameter string into a number string when it is a percentage, a ratio,
        /// a fraction or a number with a unit suffix. It checks in that order and takes the first
        /// form that applies. Numeric results are formatted with the invariant culture. Anything
        /// that cannot be parsed comes back unchanged, so callers always receive a string.
        /// </summary>
        public static string EvalLiteralValue(string ParamValueString, ToolFileUnitsEnum Units)
        {

            string returnvalue = ParamValueString;

            // is the literal a percentage? It's a little like a fraction
            // so we deal with it quickly and move on.

            // returns a string between 0.0 and 1.0
            if (ParamValueString.EndsWith("%"))
            {

                // trim off the percentage sign, if it's numeric we're done.
                returnvalue = ParamValueString.Replace("%", string.Empty);

                // Replace removes every percent sign, not only the trailing one. For example, "5%"
                // becomes "5", passes IsNumeric and is returned as "0.05".
                if (Microsoft.VisualBasic.Information.IsNumeric(returnvalue))
                {
                    double val = ConversionUtils.ParseDouble(returnvalue) / 100.0d;
                    returnvalue = val.ToString(CultureInfo.InvariantCulture.NumberFormat);
                }
                // it's not numeric so return it as it is
                else
                {
                    returnvalue = ParamValueString;
                }


            }
            // is it a ratio? (e.g. (1:20 or 1 to 20)?
            // we check for ":" rather than "to" to avoid confusion
            // between it and the system variables with names that start with the word "TO"
            else if (ParamValueString.Contains(":"))
            {

                try
                {
                    // Only an input with exactly two parts is converted; for any other count the
                    // initial value, the unchanged input, is returned.
                    string[] parts = ParamValueString.Split(":".ToCharArray());

                    if (parts.Count() == 2)
                    {
                        double d0 = double.NaN;
                        double d1 = double.NaN;

                        // A zero on either side leaves the input unchanged, which also keeps the
                        // division away from zero.
                        if (ConversionUtils.TryParseDouble(parts[0], out d0) &&
                            ConversionUtils.TryParseDouble(parts[1], out d1) &&
                            d0 != 0 && d1 != 0 && !Double.IsNaN(d0) && !Double.IsNaN(d1))
                        {

                            // we always want to divide the smaller by the larger -
                            // this is helpful for generalization in the MODification
                            // strings.
                            if (Math.Abs(d0) < Math.Abs(d1))
                            {
                                // Dividing the smaller magnitude by the larger makes "1:20" and
                                // "20:1" both give "0.05", so the result always has a magnitude of
                                // at most 1.
                                double val = d0 / d1;
                                returnvalue = val.ToString(CultureInfo.InvariantCulture.NumberFormat);
                            }
                            else
                            {
                                double val = d1 / d0;
                                returnvalue = val.ToString(CultureInfo.InvariantCulture.NumberFormat);
                            }

                        }
                        else
                        {
                            returnvalue = ParamValueString;
                        }
                    }

                }
                // it's not numeric at all
                catch
                {
                    returnvalue = ParamValueString;
                }


            }
            // The fraction test will also yield false positives with some of
            // the special descriptor strings above, such as "JUNCTION/GENERATION",
            // so we must test any strings that I can foresee will yield them 
            // and act accordingly
            else if (ParamValueString.Contains("/"))
            {
                try
                {
                    // For example "3/4" splits into "3" and "4" and returns "0.75", while
                    // "JUNCTION/GENERATION" fails to parse and is returned unchanged.
                    string[] parts = ParamValueString.Split("/".ToCharArray());

                    if (parts.Count() == 2)
                    {
                        double d0 = double.NaN;
                        double d1 = double.NaN;

                        // most likely a fraction, we need to evaluate it 
                        if (ConversionUtils.TryParseDouble(parts[0], out d0) &&
                            ConversionUtils.TryParseDouble(parts[1], out d1) &&
                            d1 != 0 && !Double.IsNaN(d0) && !Double.IsNaN(d1))
                        {

                            // Unlike the ratio branch, the order is kept, so "4/3" gives about
                            // 1.3333 and a zero numerator is allowed.
                            double val = d0 / d1;
                            returnvalue = val.ToString(CultureInfo.InvariantCulture.NumberFormat);

                        }
                        // otherwise it is probably one of the system descriptor values or junk, so we leave it as is
                        else
                        {
                            returnvalue = ParamValueString;
                        }
                    }
                }
                // it's not numeric at all
                catch
                {
                    returnvalue = ParamValueString;

                }

            }
            // we still don't know yet, so check for quotes
            else
            {
                // The suffix tests use this lower-cased, trimmed copy so "12M" and "12m" both
                // match, while the number is cut from the original string.
                string workingval = ParamValueString.ToLower().Trim();

                double val = double.NaN;
                double factor = 1.0d;

                bool IsParsed = false;

                // For non-metric units the result is in feet: a foot mark keeps the value (factor
                // 1), an inch mark divides by 12, and m, cm and mm use 3.28, 0.0328 and 0.00328.
                // For example "30cm" gives 30 × 0.0328 = 0.984.
                if (Units != ToolFileUnitsEnum.Metric)
                {
                    if (workingval.EndsWith("'"))
                    {
                        string numpart = ParamValueString.Substring(0, ParamValueString.Length - 1).Trim();
                        IsParsed = ConversionUtils.TryParseDouble(numpart, out val);
                        factor = 12.0d / 12.0d;
                    }
                    else if (workingval.EndsWith("\""))
                    {
                        string numpart = ParamValueString.Substring(0, ParamValueString.Length - 1).Trim();
                        IsParsed = ConversionUtils.TryParseDouble(numpart, out val);
                        factor = 1.0d / 12.0d;
                    }
                    else if (workingval.EndsWith("cm"))
                    {
                        string numpart = ParamValueString.Substring(0, ParamValueString.Length - 2).Trim();
                        IsParsed = ConversionUtils.TryParseDouble(numpart, out val);
                        factor = 0.0328d;
                    }
                    else if (workingval.EndsWith("mm"))
                    {
                        string numpart = ParamValueString.Substring(0, ParamValueString.Length - 2).Trim();
                        IsParsed = ConversionUtils.TryParseDouble(numpart, out val);
                        factor = 0.00328d;
                    }
                    else if (workingval.EndsWith("m"))
                    {
                        string numpart = ParamValueString.Substring(0, ParamValueString.Length - 1).Trim();
                        IsParsed = ConversionUtils.TryParseDouble(numpart, out val);
                        factor = 3.28d;
                    }

                }
                else
                {
                    // For metric units the result is in metres and the factors are the reciprocals
                    // of the imperial ones, for example 0.3048780487804878 is 1/3.28. So "6\""
                    // gives 6 × 0.02540650406504065 ≈ 0.15244.
                    if (workingval.EndsWith("'"))
                    {
                        string numpart = ParamValueString.Substring(0, ParamValueString.Length - 1).Trim();
                        IsParsed = ConversionUtils.TryParseDouble(numpart, out val);
                        factor = 0.3048780487804878d;
                    }
                    else if (workingval.EndsWith("\""))
                    {
                        string numpart = ParamValueString.Substring(0, ParamValueString.Length - 1).Trim();
                        IsParsed = ConversionUtils.TryParseDouble(numpart, out val);
                        factor = 0.02540650406504065d;
                    }
                    else if (workingval.EndsWith("cm"))
                    {
                        string numpart = ParamValueString.Substring(0, ParamValueString.Length - 2).Trim();
                        IsParsed = ConversionUtils.TryParseDouble(numpart, out val);
                        factor = 0.01d;
                    }
                    else if (workingval.EndsWith("mm"))
                    {
                        string numpart = ParamValueString.Substring(0, ParamValueString.Length - 2).Trim();
                        IsParsed = ConversionUtils.TryParseDouble(numpart, out val);
                        factor = 0.001d;
                    }
                    else if (workingval.EndsWith("m"))
                    {
                        string numpart = ParamValueString.Substring(0, ParamValueString.Length - 1).Trim();
                        IsParsed = ConversionUtils.TryParseDouble(numpart, out val);
                        factor = 1.0d;
                    }
                }

                // just a default case, otherwise it is junk we do not recognize and leave as is
                if (!IsParsed)
                {

                    char[] chars = ParamValueString.ToCharArray();

                    // comma-separated lists of parameter values 
                    if (chars.Select(c => c == ',').Count() <= 1)
                    {
                        IsParsed = ConversionUtils.TryParseDouble(ParamValueString, out val);
                    }

                }


                // A value with no recognised suffix still passes through the plain parse with
                // factor 1, so "12.5" comes back as "12.5" in invariant format.
                if (!IsParsed)
                {
                    returnvalue = ParamValueString;
                }
                else
                {
                    returnvalue = (val * factor).ToString(CultureInfo.InvariantCulture.NumberFormat);
                }

            }

            return returnvalue;

        }

        /// <summary>
        /// Resolves a parameter string to its final text. A leading "@" returns the rest literally.
        /// An optional \\MOD[...] prefix sets one modifier, and the remainder is resolved as a \\
        /// reference or through EvalLiteralValue. The modifier is then applied only when the data
        /// type allows it. \\UV and \\XP values, and point codes starting with "\\", are fed back
        /// through this method, so references can chain. Machine, domain, user and null-code
        /// references return at once and skip all modifiers.
        /// </summary>
        public static string GetParamValueGseLayout(string ParamValueString, Subassembly ActiveSubassembly,
        GetPointDelegate GetPointMethod, SaMode Mode, double side)
        {

            string workingValue = string.Empty;

            string val = string.Empty;

            // An "@" prefix escapes evaluation: "@\\XPWidth" returns "\\XPWidth" as text.
            if (ParamValueString.StartsWith("@"))
            {
                val = ParamValueString.Substring(1);
            }
            else if (ParamValueString.ToLower() == @"\\SIDE()".ToLower())
            {
                // This branch reads the side from the subassembly's runtime utilities, not from
                // the side argument, and falls back to "1.0" when no GetSide delegate was
                // supplied.
                val = ActiveSubassembly.GetSubassemblyRuntimeUtilities().GetSide() != null ?
                        ActiveSubassembly.GetSubassemblyRuntimeUtilities().GetSide().Invoke().ToString() : "1.0";
            }
            else
            {

                // ok...here's where the challenge begins - determine if the literal (or the evaluation of the system variable)
                // also needs to be modified or scaled before it's output. WE do that here

                double vAdd = 0.0;        // ADD a number: <number>+XXX...eg. +10  = 10 added
                double vFact = 1.0;       // MULTIPLY by a number: <number>*XXX...eg "*10" = (number)*10
                bool vIsABS = false;      // ABSolute Value: ABS(XXX)...always absolute is used for dimensional, scalar values and not coordinate math
                bool vIsITR = false;      // INverse of 1 divided by XXX...e.g. 1/XXX. useful for calculating slopes and other reciprocal properties
                bool vIsISQ = false;      // negative inverse of XXX...e.g. -1/XXX
                bool vIsPow = false;      // (RAISED) TO THE ___ POWER...e.g.  X^3 = (XXX)^3
                bool vIsINT = false;      // INTEGER component of XXX...e.g. INT(XXX) returns all digits to the LEFT of the decimal point (if any) eg, 125.36 = 125
                bool vIsFRC = false;      // FRACTIONAL component of XXX...returns all digits to the right of the decimal point, eg, 125.36 = 0.36
                bool vIsSRT = false;      // SQUARE ROOT of XXX...e.g SQRT(XXX)
                bool vIsSiN = false;      // SINE of XXX in degrees...e.g SIN(XXX)
                bool vIsCoS = false;      // COSINE of XXX in degrees...e.g. COS(XXX)
                bool vIsTaN = false;      // TANGENT of XXX in degrees...e.g TAN(XXX)
                bool vIsASN = false;      // Arc SINE of XXX in degrees...e.g. ASIN(XXX)
                bool vIsACO = false;      // Arc COSINE of XXX in degrees...e.g. ACOS(XXX)
                bool vIsATN = false;      // Arc TANGENT of XXX in degrees...e.g. ATAN(XXX)
                bool vIsFORMAT = false;
                string FORMAT = string.Empty;
                bool vIsROUND = false;
                int ROUND = int.MinValue;
                double vPow = 1.0;        // the exponent used by the power modifier
                double vBump = 0.0;       // Brute force strip point on horizontal offset-controlling item, such as width of pave. the goal here is to prevent the width from going to negative.

                // The verbatim prefix is two backslashes followed by MOD[. For example
                // "\\MOD[*SIDE()]\\XPWidth" leaves the modifier "*SIDE()" in val and "\\XPWidth"
                // in ParamValueString.
                if (ParamValueString.StartsWith(@"\\MOD["))
                {
                    ParamValueString = Microsoft.VisualBasic.Strings.Right(ParamValueString, ParamValueString.Length - @"\\MOD[".Length);

                    val = string.Empty;

                    // parse out the modifier string
                    int i = ParamValueString.IndexOf("]");
                    // An index of 0 means an empty "\\MOD[]", so only the bracket is removed. With
                    // no closing bracket (index -1) the prefix has already been removed and no
                    // modifier is set.
                    if (i == 0)
                    {
                        ParamValueString = Microsoft.VisualBasic.Strings.Right(ParamValueString, ParamValueString.Length - "]".Length);
                    }
                    else if (i > 0)
                    {
                        val = ParamValueString.Substring(0, i);
                        ParamValueString = Microsoft.VisualBasic.Strings.Right(ParamValueString, ParamValueString.Length - "]".Length - val.Length);

                        // Only one modifier can be given per MOD block, matched case-insensitively
                        // against these fixed keywords. Numeric forms such as X^n, BUMP(n),
                        // FMT(...), RND(n) or a bare multiplier are handled after the switch.
                        switch ((val.ToUpper()))
                        {
                            case "-":
                                vFact = -1.0;
                                break;
                            case "ABS()":
                                vIsABS = true;
                                break;
                            case "1/X":
                                vIsITR = true;
                                break;
                            case "-1/X":
                                vIsISQ = true;
                                break;
                            case "+ORIGIN.ELEVATION":
                                // GetOriginRelativeToBaseline returns a vector whose Y is used as
                                // the elevation and X as the offset; these cases turn that value
                                // into a signed amount added after the other modifiers.
                                vAdd = ActiveSubassembly.GetSubassemblyRuntimeUtilities().GetOriginRelativeToBaseline().Invoke().Y;
                                break;
                            case "+ORIGIN.OFFSET":
                                vAdd = ActiveSubassembly.GetSubassemblyRuntimeUtilities().GetOriginRelativeToBaseline().Invoke().X;
                                break;
                            case "-ORIGIN.ELEVATION":
                                vAdd = -ActiveSubassembly.GetSubassemblyRuntimeUtilities().GetOriginRelativeToBaseline().Invoke().Y;
                                break;
                            case "-ORIGIN.OFFSET":
                                vAdd = -ActiveSubassembly.GetSubassemblyRuntimeUtilities().GetOriginRelativeToBaseline().Invoke().X;
                                break;
                            case "INT()":
                                vIsINT = true;
                                break;
                            case "FRACT()":
                                vIsFRC = true;
                                break;
                            case "SQRT()":
                                vIsSRT = true;
                                break;
                            case "X^2":
                                vIsPow = true;
                                vPow = 2.0;
                                break;
                            case "SIN()":
                                vIsSiN = true;
                                break;
                            case "COS()":
                                vIsCoS = true;
                                break;
                            case "TAN()":
                                vIsTaN = true;
                                break;
                            case "ASIN()":
                                vIsASN = true;
                                break;
                            case "ACOS()":
                                vIsACO = true;
                                break;
                            case "ATAN()":
                                vIsATN = true;
                                break;
                            // The side argument becomes the multiplier; with side 1.0 the
                            // multiplier stays 1.0 and the scaling block below is skipped.
                            case "*SIDE()":
                                vFact = side;
                                break;
                            case "-ABS()":
                                vIsABS = true;
                                vFact = -1.0;
                                break;
                        } // switch

                        // there are some modifiers that need to be processed by token--these are really number-based
                        double num = double.NaN;

                        // "X^2" matches both the switch and this test, and parsing "2" gives the
                        // same exponent. "X^3" reaches only this test and sets vPow to 3.
                        if (val.ToUpper().StartsWith("X^"))
                        {
                            val = val.ToUpper().Replace("X^", string.Empty);
                            if (ConversionUtils.TryParseDouble(val, out num) && !Double.IsNaN(num))
                            {
                                vIsPow = true;
                                vPow = num;
                            }
                        }
                        else if (val.ToUpper().StartsWith("BUMP("))
                        {
                            val = val.ToUpper().Replace("BUMP(", string.Empty);
                            val = val.Replace(")", string.Empty);
                            if (ConversionUtils.TryParseDouble(val, out num) && !Double.IsNaN(num))
                            {
                                // The bump amount is multiplied by the static GetSideMethod result
                                // here and by the side argument again when applied. For example
                                // BUMP(0.5) with both sides -1 gives vBump -0.5 and adds +0.5.
                                vBump = num * GetSideMethod.Invoke();
                            }
                        }
                        else if (val.ToUpper().StartsWith("FMT("))
                        {
                            // The format text is upper-cased along with the keyword, so "FMT(f2)"
                            // is stored as "F2"; ")" characters are removed wherever they appear.
                            val = val.ToUpper().Replace("FMT(", string.Empty);
                            val = val.Replace(")", string.Empty);
                            FORMAT = val;
                            vIsFORMAT = true;
                        }
                        else if (val.ToUpper().StartsWith("RND("))
                        {
                            val = val.ToUpper().Replace("RND(", string.Empty);
                            val = val.Replace(")", string.Empty);

                            int intval = 0;

                            // A non-integer such as "RND(2.5)" fails int.TryParse and no rounding
                            // is set.
                            if (int.TryParse(val, out intval))
                            {
                                vIsROUND = true;
                                ROUND = intval;
                            }

                        }
                        else if (ConversionUtils.TryParseDouble(val, out num) && !Double.IsNaN(num) && num != 0)
                        {
                            vFact = num;
                        }
                    }


                }

                // we have all the header stuff out of the way...


                ParamDataTypeCategoryEnum WorkingDataType = ParamDataTypeCategoryEnum.String;

                //Check if f'ing user wants to access internal data
                if (ParamValueString.StartsWith(@"\\UV"))
                {
                    string name = Microsoft.VisualBasic.Strings.Right(ParamValueString, ParamValueString.Length - @"\\UV".Length);

                    val = GetInternalParameterValue(name, ActiveSubassembly);
                    WorkingDataType = GetInternalParamDataTypeCategory(name, ActiveSubassembly);

                    // The stored value is itself evaluated again, so an internal parameter holding
                    // "\\XPOther" or "1:50" is resolved before the modifiers are applied.
                    val = GetParamValueGseLayout(val, ActiveSubassembly, GetPointMethod, Mode, side);
                }
                else if (ParamValueString.StartsWith(@"\\XP"))
                {

                    string name = Microsoft.VisualBasic.Strings.Right(ParamValueString, ParamValueString.Length - @"\\XP".Length);

                    val = GetExternalParameterValue(name, ActiveSubassembly);

                    WorkingDataType = GetExternalParamDataTypeCategory(name, ActiveSubassembly);

                    val = GetParamValueGseLayout(val, ActiveSubassembly, GetPointMethod, Mode, side);
                }
                else if (ParamValueString.StartsWith(@"\\PT("))
                {

                    val = Microsoft.VisualBasic.Strings.Right(ParamValueString, ParamValueString.Length - @"\\PT(".Length);
                    string IDString = string.Empty;

                    if (Microsoft.VisualBasic.Strings.Right(val, ").OFFSET".Length) == ").OFFSET")
                    {
                        IDString = Microsoft.VisualBasic.Strings.Left(val, val.Length - ").OFFSET".Length);
                        // For example "\\PT(5).OFFSET" extracts id "5". The offset is multiplied
                        // by side, which mirrors it for the opposite side, while the ELEVATION
                        // branch below returns the elevation unchanged.
                        val = (side * GetPointMethod(IDString).Offset).ToString();
                        WorkingDataType = ParamDataTypeCategoryEnum.Double;
                    }
                    else if (Microsoft.VisualBasic.Strings.Right(val, ").ELEVATION".Length) == ").ELEVATION")
                    {

                        IDString = Microsoft.VisualBasic.Strings.Left(val, val.Length - ").ELEVATION".Length);
                        val = (GetPointMethod(IDString).Elevation).ToString();
                        WorkingDataType = ParamDataTypeCategoryEnum.Double;
                    }
                    else if (Microsoft.VisualBasic.Strings.Right(val, ").CODES".Length) == ").CODES")
                    {

                        IDString = Microsoft.VisualBasic.Strings.Left(val, val.Length - ").CODES".Length);
                        // Codes are text, so WorkingDataType stays String and numeric modifiers
                        // are not applied.
                        string codes = GetPointMethod(IDString).Codes;

                        // if the codes are embedded elsewhere in the data store, such as
                        // in an imported CSV file with a DESCRIPTION column and that description
                        // is parameter-based, we need to parse that parameter reference
                        val = codes.StartsWith(@"\\") ? GetParamValueGseLayout(codes, ActiveSubassembly, GetPointMethod, Mode, side) : codes;

                    }
                    else if (Microsoft.VisualBasic.Strings.Right(val, ").SLOPE".Length) == ").SLOPE")
                    {

                        WorkingDataType = ParamDataTypeCategoryEnum.Double;

                        IDString = Microsoft.VisualBasic.Strings.Left(val, val.Length - ").SLOPE".Length);

                        // "0.0" is the result when the point, its geometry's reference point or
                        // either point's existence check fails.
                        val = "0.0";

                        ISaPointBase pa = GetPointMethod(IDString);

                        if (pa.Exists)
                        {
                            GsaGeometryBase g = pa.GetGeom();

                            if (g is IGeomWithRefPt)
                            {
                                IGeomWithRefPt wrp = (IGeomWithRefPt)g;

                                ISaPointBase rpt = GetPointMethod(wrp.RefPoint);

                                if (rpt.Exists)
                                {
                                    Vector dist2 = rpt.ToPoint() - pa.ToPoint();
                                    // The slope runs from the point to its reference point and is
                                    // multiplied by side. For example, a point at (0,0) with its
                                    // reference at (4,-0.08) gives -0.02 on side 1. A vertical
                                    // difference (dx 0) is reported as float.MaxValue.
                                    val = (dist2.X == 0 ? float.MaxValue.ToString() : (side * dist2.Y / dist2.X).ToString());
                                }

                            }
                        }

                    }
                    else
                    {
                        val = null;
                        // Any suffix other than OFFSET, ELEVATION, CODES or SLOPE ends evaluation
                        // with an exception naming the whole reference string.
                        throw new Exception("Error parsing point ref parameter value: " + ParamValueString);
                    }
                }

                // get the current station from GSA itself
                else if (ParamValueString.StartsWith(@"\\BASELINE.STATION"))
                {
                    // The baseline references call host delegates from the runtime utilities and
                    // format the double with ToString(), so the decimal separator follows the
                    // current culture, unlike EvalLiteralValue's invariant output.
                    val = ActiveSubassembly.GetSubassemblyRuntimeUtilities().GetCurrentStation().Invoke().ToString();
                }
                else if (ParamValueString.StartsWith(@"\\BASELINE.RADIUS"))
                {
                    val = val = ActiveSubassembly.GetSubassemblyRuntimeUtilities().GetCurrentBaselineRadius().Invoke().ToString();
                }
                else if (ParamValueString.StartsWith(@"\\BASELINE.GRADE"))
                {
                    val = val = ActiveSubassembly.GetSubassemblyRuntimeUtilities().GetCurrentProfileGrade().Invoke().ToString();
                }
                else if (ParamValueString.StartsWith(@"\\BASELINE.AZIMUTH"))
                {
                    val = val = ActiveSubassembly.GetSubassemblyRuntimeUtilities().GetCurrentAligmentAzimuth().Invoke().ToString();
                }
                else if (ParamValueString.StartsWith(@"\\BASELINE.DELTA_AZ"))
                {

                    double dist = 0.01d;

                    // syntax is \\BASELINE.DELTA_AZ(<double>)...NOTE: double is in units of feet or meter (as appropriate) and is ALWAYS PLUS
                    if (ParamValueString.Contains("("))
                    {
                        // The text after "(" is read with ")" removed. For example
                        // "\\BASELINE.DELTA_AZ(5)" sets dist to 5; an unparsable distance keeps
                        // the 0.01 default.
                        string[] parts = ParamValueString.Split("(".ToCharArray());
                        parts[1] = parts[1].Replace(")", "");

                        double h = double.NaN;

                        if (ConversionUtils.TryParseDouble(parts[1], out h))
                        {
                            dist = h;
                        }
                    }

                    val = val = ActiveSubassembly.GetSubassemblyRuntimeUtilities().GetCurrentAligmentDeltaAzimuth().Invoke(dist).ToString();

                }

                else if (ParamValueString.StartsWith(@"\\SLOPE("))
                {
                    WorkingDataType = ParamDataTypeCategoryEnum.Double;

                    // Both Replace calls act on every occurrence, so "\\SLOPE(1, 2, 3)" becomes
                    // "1, 2, 3"; blanks left by extra commas are filtered out below.
                    ParamValueString = ParamValueString.Replace(@"\\SLOPE(", string.Empty).Replace(")", string.Empty);

                    //trim the tokens into an IEnumerable
                    var list = ParamValueString.Split(",".ToCharArray()).Select(s => s.Trim()).Where(s => s != string.Empty);

                    double sum = 0;
                    double count = 0;

                    ISaPointBase lst = null;

                    // Ids whose lookup returns null or a point that does not exist are skipped,
                    // and the slope is taken between the next pair of existing points. For example
                    // (0,0), (10,-0.2), (20,-0.6) give segment slopes -0.02 and -0.04, averaged to
                    // -0.03.
                    foreach (ISaPointBase pt in list.Select(pid => GetPointMethod(pid)).Where(pt=>pt != null && pt.Exists))
                    {
                        if (lst != null)
                        {
                            Vector dist = pt.ToPoint() - lst.ToPoint();
                            // A vertical segment contributes float.MaxValue to the sum, which
                            // dominates the average.
                            sum+= dist.X == 0 ? float.MaxValue : dist.Y / dist.X;
                            count++;
                        }

                        lst = pt;
                    }

                    val = count > 0 ? (sum / count).ToString() : "0.0";
                }
                else if (ParamValueString.StartsWith(@"\\IASSYTARGET"))
                {
                    string[] newparts = SybeTraAppUtils.Strings.StringUtilities.Split(ParamValueString, @"<LMV=");
                    // Takes the last piece of the split on "<LMV=" and drops its final character.
                    // For example "\\IASSYTARGET<LMV=2.5>" yields "2.5"; without the marker the
                    // result is empty.
                    val = newparts.Count() > 1 ?
                        newparts.Last().Substring(0, newparts.Last().Length - 1) : string.Empty;
                }

                // get the current LOCAL date and time and use that
                else if (ParamValueString.StartsWith(@"\\CURRENT_DATE"))
                {

                    // Date and time use local time and the current culture's short date and long
                    // time formats.
                    DateTime dt = DateTime.Today;
                    val = dt.ToShortDateString();

                }
                else if (ParamValueString.StartsWith(@"\\CURRENT_TIME"))
                {

                    DateTime dt = DateTime.Now;
                    val = dt.ToLongTimeString();

                }
                // get the current USER name and domain name from the operating system
                else if (ParamValueString.StartsWith(@"\\COMPUTER_NAME"))
                {
                    // These environment references return straight away, so a MOD modifier placed
                    // before them is ignored.
                    return System.Environment.MachineName;
                }
                else if (ParamValueString.StartsWith(@"\\DOMAIN"))
                {
                    return System.Environment.UserDomainName;
                }
                else if (ParamValueString.StartsWith(@"\\CURRENT_USER"))
                {
                    return System.Environment.UserName;
                }
                else if (ParamValueString.StartsWith(@"\\RPN:"))
                {


                    // RPN results are marked Double so the numeric modifiers below can apply to
                    // them.
                    WorkingDataType = ParamDataTypeCategoryEnum.Double;

                    RpnStack NewRpn = new RpnStack();

                    GsaGeometryBase currentgeometry = ActiveSubassembly.GetCurrentExecutingGeom();

                    IGeomWithRefPt irp = currentgeometry as IGeomWithRefPt;

                    if (irp != null)
                    {

                        int rid = int.Parse(irp.RefPoint);

                    }

                    // The whole reference string, including the "\\RPN:" prefix, is parsed into
                    // the stack with the subassembly's units; EvalRPN then evaluates it with
                    // access to the runtime utilities.
                    NewRpn.FromReferenceString(ParamValueString, -1, ActiveSubassembly.Units);

                    val = RpnUtils.EvalRPN(NewRpn, ActiveSubassembly, ActiveSubassembly.GetSubassemblyRuntimeUtilities()).ToString();
                }
                else if (ParamValueString.StartsWith(@"\\NULLCODE"))
                {
                    // Returns the subassembly's null element code directly, bypassing modifiers.
                    return ActiveSubassembly.NullElementCode;
                }
                else
                {
                    // Anything not recognised as a reference goes to EvalLiteralValue with the
                    // subassembly's units, so "5%" becomes "0.05" and unknown text is returned
                    // unchanged.
                    val = EvalLiteralValue(ParamValueString, ActiveSubassembly.Units);
                }

                // Only one branch of this chain runs, and a multiplier other than 1 takes
                // priority: it applies ABS first if set, then scales. An Int type is rounded back
                // by Convert.ToInt32, which rounds halves to even, so 3 × 1.5 = 4.5 becomes "4".
                // For "-ABS()" on a Double, both 3.2 and -3.2 give "-3.2".
                if (vFact != 1.0 &&
                    (WorkingDataType == ParamDataTypeCategoryEnum.Int ||
                    WorkingDataType == ParamDataTypeCategoryEnum.Double))
                {
                    double db = Double.NaN;
                    if (ConversionUtils.TryParseDouble(val, out db))
                    {
                        if (vIsABS) db = Math.Abs(db);
                        db = db * vFact;
                        if (WorkingDataType == ParamDataTypeCategoryEnum.Int)
                        {
                            int newval = Convert.ToInt32(db);
                            val = newval.ToString();
                        }
                        else
                        {
                            val = db.ToString();
                        }
                    }
                }
                else if (vIsROUND == true && WorkingDataType == ParamDataTypeCategoryEnum.Double)
                {
                    double db = Double.NaN;
                    if (ConversionUtils.TryParseDouble(val, out db))
                    {
                        val = Math.Round(db, ROUND).ToString();
                    }
                }

                else if (vIsFORMAT && WorkingDataType == ParamDataTypeCategoryEnum.Double)
                {
                    double db = Double.NaN;
                    if (ConversionUtils.TryParseDouble(val, out db))
                    {
                        // The stored FMT text is used as a .NET numeric format string with the
                        // current culture; for example "F2" turns 3.14159 into "3.14".
                        val = db.ToString(FORMAT);
                    }
                }

                else if (vIsABS && WorkingDataType == ParamDataTypeCategoryEnum.Double)
                {
                    double db = Double.NaN;
                    if (ConversionUtils.TryParseDouble(val, out db))
                    {
                        val = Math.Abs(db).ToString();
                    }
                }
                else if (vIsITR && WorkingDataType == ParamDataTypeCategoryEnum.Double)
                {
                    double db = Double.NaN;
                    if (ConversionUtils.TryParseDouble(val, out db))
                    {
                        // 1/X of 0.02 gives 50; zero gives float.MaxValue as a double instead of
                        // dividing.
                        val = db == 0.0d ? ((double)float.MaxValue).ToString() :
                            (1 / db).ToString();
                    }
                }
                else if (vIsISQ && WorkingDataType == ParamDataTypeCategoryEnum.Double)
                {
                    double db = Double.NaN;
                    if (ConversionUtils.TryParseDouble(val, out db))
                    {
                        // -1/X gives the negative reciprocal, so 0.02 becomes -50; zero again
                        // gives float.MaxValue.
                        val = db == 0.0d ? ((double)float.MaxValue).ToString() :
                            (-1 / db).ToString();
                    }
                }
                else if (vIsINT)
                {
                    double db = Double.NaN;
                    if (ConversionUtils.TryParseDouble(val, out db))
                    {
                        // Casting to int truncates toward zero: 125.36 gives 125 and -125.36 gives
                        // -125, so FRACT below returns -0.36 for the latter.
                        val = ((int)db).ToString();
                    }
                }
                else if (vIsFRC)
                {
                    double db = Double.NaN;
                    if (ConversionUtils.TryParseDouble(val, out db))
                    {
                        val = (db - ((int)db)).ToString();
                    }
                }
                else if (vIsSRT)
                {
                    double db = Double.NaN;
                    if (ConversionUtils.TryParseDouble(val, out db))
                    {
                        // The square root is taken of the absolute value, so -9 gives 3.
                        val = Math.Sqrt(Math.Abs(db)).ToString();
                    }
                }
                else if (vIsPow)
                {
                    double db = Double.NaN;
                    if (ConversionUtils.TryParseDouble(val, out db))
                    {
                        // X^3 of 2 gives 8; a fractional exponent on a negative base gives NaN
                        // from Math.Pow.
                        val = Math.Pow(db, vPow).ToString();
                    }
                }
                else if (vIsSiN)
                {
                    double db = Double.NaN;
                    if (ConversionUtils.TryParseDouble(val, out db))
                    {
                        // Angles are read in degrees and converted to radians with DegToRad, so
                        // SIN of 30 gives about 0.5.
                        val = Math.Sin(DegToRad(db)).ToString();
                    }
                }
                else if (vIsCoS)
                {
                    double db = Double.NaN;
                    if (ConversionUtils.TryParseDouble(val, out db))
                    {
                        val = Math.Cos(DegToRad(db)).ToString();
                    }
                }
                else if (vIsTaN)
                {

                    double db = Double.NaN;
                    if (ConversionUtils.TryParseDouble(val, out db))
                    {
                        val = Math.Tan(DegToRad(db)).ToString();
                    }
                }
                else if (vIsASN)
                {
                    double db = Double.NaN;
                    if (ConversionUtils.TryParseDouble(val, out db))
                    {
                        // Math.Asin returns NaN outside -1 to 1; otherwise the result is converted
                        // back to degrees, so 0.5 gives about 30.
                        val = RadToDeg(Math.Asin(db)).ToString();
                    }
                }
                else if (vIsACO)
                {
                    double db = Double.NaN;
                    if (ConversionUtils.TryParseDouble(val, out db))
                    {
                        val = RadToDeg(Math.Acos(db)).ToString();
                    }
                }
                else if (vIsATN)
                {
                    double db = Double.NaN;
                    if (ConversionUtils.TryParseDouble(val, out db))
                    {
                        // A zero input returns the literal "0.0" instead of the formatted result
                        // of Atan(0).
                        val = db == 0.0d ? "0.0" :
                            RadToDeg(Math.Atan(db)).ToString();
                    }
                }

                // The origin adjustment comes after the other modifiers and only for Int or Double
                // values; for Int the sum is converted back with Convert.ToInt32.
                if (vAdd != 0.0)
                {
                    if (WorkingDataType == ParamDataTypeCategoryEnum.Int ||
                        WorkingDataType == ParamDataTypeCategoryEnum.Double)
                    {
                        double db = Double.NaN;
                        if (ConversionUtils.TryParseDouble(val, out db))
                        {
                            db += vAdd;
                            if (WorkingDataType == ParamDataTypeCategoryEnum.Int)
                            {
                                int newval = Convert.ToInt32(db);
                                val = newval.ToString();
                            }
                            else
                            {
                                val = db.ToString();
                            }
                        }
                    }
                }

                if (vBump != 0.0 && WorkingDataType == ParamDataTypeCategoryEnum.Double)
                {
                    double db = Double.NaN;
                    if (ConversionUtils.TryParseDouble(val, out db))
                    {
                        // The bump is added last and only for Double values, after the side
                        // product described where vBump is parsed.
                        val = (db + (side * vBump)).ToString();
                    }
                }
            }

            // this is precisely why it is desirable to keep this function sterile
            // of anything other than the object model i/o!
            workingValue = val;

            return workingValue;
        }

        [Obsolete]
        public static string GetParamValueGseLayout(string ParamValueString, Subassembly ActiveSubassembly,
        GetPointCoordsDelegate GetPointCoordsMethod, GetPointCodesDelegate GetPointCodesMethod, double side = 1.0)
        {
            // Ignores both supplied delegates: points are looked up through the subassembly's
            // runtime GetPoint delegate and the mode is fixed to Layout.
            string val = BelviRen.GsaGeometry.GsaGeometryHelper.GetParamValueGseLayout(ParamValueString, ActiveSubassembly,
                new GetPointDelegate(ActiveSubassembly.GetSubassemblyRuntimeUtilities().GetPoint().Invoke), SaMode.Layout, side);

            return val;
        }


        /// <summary>
        /// Builds a pipe outline as polar points around the centre. The half-width is taken as the
        /// absolute value of DiameterOrWidth / 2, and the half-height likewise from Height. step is
        /// π/div and tol is half a step, both returned to the caller. Circular and rectangular
        /// shapes are built; any other shape falls back to a four-point diamond and sets
        /// IsUnsupportedShape.
        /// </summary>
        public static IEnumerable<GsaGeometryHelper.RadialPoint> CalculatePipeGeometry(double DiameterOrWidth, double Height, PipeCrossSectionShapeEnum XSectionShape,
                double div, out bool IsUnsupportedShape, out double step, out double tol)
        {

            List<GsaGeometryHelper.RadialPoint> ptstrc = null;

            //These are for calculating the geometry of the surrounding Pipe and/or barrel
            double radix = Math.Abs(DiameterOrWidth / 2);
            double radiy = Math.Abs(Height / 2);
            step = Math.PI / div;
            tol = step / 2;
            double theta;

            switch (XSectionShape)
            {

                case PipeCrossSectionShapeEnum.Circular:

                    ptstrc = new List<GsaGeometryHelper.RadialPoint>();

                    //This creates offsets at each step for barrel cross section
                    for (theta = 0; theta < (Math.PI * 2) + (tol / 2); theta += step)
                    {
                        ptstrc.Add(new GsaGeometryHelper.RadialPoint(theta, radix));
                    }


                    break;

                case PipeCrossSectionShapeEnum.Rectangular:
                    ptstrc = new List<GsaGeometryHelper.RadialPoint>();
                    // Eight points go counter-clockwise: right side midpoint, top-right corner,
                    // top midpoint, top-left corner and so on. Corners lie at the half-diagonal
                    // radius. Atan2 puts the two lower corners at negative angles, which ToVector
                    // handles the same as their positive equivalents.
                    ptstrc.Add(new GsaGeometryHelper.RadialPoint(0, radix));
                    ptstrc.Add(new GsaGeometryHelper.RadialPoint(Math.Atan2(radiy, radix), Math.Sqrt(radix * radix + radiy * radiy)));
                    ptstrc.Add(new GsaGeometryHelper.RadialPoint((Math.PI / 2), radiy));
                    ptstrc.Add(new GsaGeometryHelper.RadialPoint(Math.Atan2(radiy, -radix), Math.Sqrt(radix * radix + radiy * radiy)));
                    ptstrc.Add(new GsaGeometryHelper.RadialPoint(Math.PI, radix));
                    ptstrc.Add(new GsaGeometryHelper.RadialPoint(Math.Atan2(-radiy, -radix), Math.Sqrt(radix * radix + radiy * radiy)));
                    ptstrc.Add(new GsaGeometryHelper.RadialPoint((Math.PI * 3) / 2, radiy));
                    ptstrc.Add(new GsaGeometryHelper.RadialPoint(Math.Atan2(-radiy, radix), Math.Sqrt(radix * radix + radiy * radiy)));
                    break;

                case PipeCrossSectionShapeEnum.CustomShape:
                    break;
                case PipeCrossSectionShapeEnum.Elliptical:
                    break;
                case PipeCrossSectionShapeEnum.EggShaped:
                    break;
                case PipeCrossSectionShapeEnum.HorizontalElliptical:
                    break;
                case PipeCrossSectionShapeEnum.Arched:
                    break;
            }

            //If in the end we cannot draw the shape we wanted to
            //we will use a diamond in its place
            if (ptstrc == null)
            {
                ptstrc = new List<RadialPoint>();

                ptstrc.Add(new GsaGeometryHelper.RadialPoint(0, radix));
                ptstrc.Add(new GsaGeometryHelper.RadialPoint((Math.PI / 2), radiy));
                ptstrc.Add(new GsaGeometryHelper.RadialPoint(Math.PI, radix));
                ptstrc.Add(new GsaGeometryHelper.RadialPoint((Math.PI * 3) / 2, radiy));

                IsUnsupportedShape = true;
            }
            else
            {

                IsUnsupportedShape = false;
            }

            return ptstrc;
        }

        /// <summary>
        /// The comparison includes the limit and ignores the tolerance's sign: 1.0 and 1.004 with
        /// tolerance -0.005 are equal.
        /// </summary>
        public static bool FuzzyEquals(double val0, double val1, double tolerance)
        {
            return (Math.Abs(val0 - val1) <= Math.Abs(tolerance));
        }

        /// <summary>
        /// Polar point with angle theta in radians and radius r, measured from the pipe centre;
        /// ToVector converts it to an X,Y offset.
        /// </summary>
        public class RadialPoint
        {
            public RadialPoint(double theta, double r)
            {
                this.theta = theta;
                this.r = r;
            }
            public double theta { get; set; }

            public double r { get; set; }

            public Vector ToVector()
            {
                return new Vector(r * Math.Cos(theta), r * Math.Sin(theta));
            }
        }

        private static double DegToRad(double degVal)
        {
            return degVal * Math.PI / 180;
        }

        private static double RadToDeg(double radVal)
        {
            return radVal * 180 / Math.PI;
        }

        /// <summary>
        /// Returns the point at x on the vertical-axis parabola y = k(x - Vertex.X)² + Vertex.Y
        /// passing through End. For example, Vertex (0,0) and End (10,5) give k = 0.05, and x = 4
        /// gives y = 0.8. When End.X equals Vertex.X, k stays 0 and the result is flat at the
        /// vertex elevation.
        /// </summary>
        public static Point CalcPointOnParabola(Point Vertex, Point End, double x)
        {
            double avar = Math.Pow((End.X - Vertex.X), 2);
            double k = 0;
            if (avar != 0)
            {
                k = ((End.Y - Vertex.Y) / avar);
            }

            return new Point(x, (Math.Pow((x - Vertex.X), 2) * k) + Vertex.Y);
        }

        /// <summary>
        /// Intersects the line through p0 along v0 with the line through p1 along v1. Vector is a
        /// struct, so normalizing the parameters does not change the caller's vectors. For example
        /// p0 (0,0) with v0 (1,1) and p1 (4,0) with v1 (-1,1) meet at (2,2). On failure Pt is the
        /// default (0,0) and the result is false.
        /// </summary>
        public static bool IntersectLines(Point p0, Point p1,
            Vector v0, Vector v1, out Point Pt)
        {

            bool result = false;

            v0.Normalize();
            v1.Normalize();

            // Parallel lines are detected by exact equality of the normalized directions, in
            // either orientation.
            if (v0 != v1 && v0 != -v1)
            {

                //http://www.mathopenref.com/coordintersection.html
                Point x0 = p0;
                Point x1 = x0 + v0;
                Point x2 = p1;
                Point x3 = x2 + v1;

                // Two points on each line, the base point and base plus direction, go into the
                // standard two-line determinant formula for the crossing point.
                double px = (((x0.X * x1.Y - x0.Y * x1.X) * (x2.X - x3.X) -
                    (x0.X - x1.X) * (x2.X * x3.Y - x2.Y * x3.X)) /
                    ((x0.X - x1.X) * (x2.Y - x3.Y) - (x0.Y - x1.Y) * (x2.X - x3.X)));
                double py = (((x0.X * x1.Y - x0.Y * x1.X) * (x2.Y - x3.Y) -
                    (x0.Y - x1.Y) * (x2.X * x3.Y - x2.Y * x3.X)) /
                    ((x0.X - x1.X) * (x2.Y - x3.Y) - (x0.Y - x1.Y) * (x2.X - x3.X)));

                if (Double.IsNaN(px) || Double.IsNaN(py))
                {
                    // A NaN result comes from a zero-over-zero division; the method then accepts
                    // p1 as the answer only when both base points share the same Y within 1e-7.
                    if (Math.Abs(p0.Y - p1.Y) < 0.0000001d)
                    {
                        Pt = p1;
                        result = true;
                    }
                    else
                    {
                        Pt = new Point();
                    }
                }
                else
                {
                    Pt = new Point(px, py);
                    result = true;
                }

            }
            else
            {
                // For parallel lines, the result is true only when p1 lies on p0's line, checked
                // by comparing the unit direction from p0 to p1 with v0. Pt is then p0 moved the
                // full distance to p1, which is p1 itself.
                Vector v2 = p1 - p0;

                double len = v2.Length;

                v2.Normalize();

                if (v2 == v0 || v2 == -v0)
                {
                    Pt = p0 + (len * v2);
                    result = true;
                }
                else
                {
                    Pt = new Point();
                }


            }

            return result;

        }

        /// <summary>
        /// Slope form of the intersection: a NaN slope means a vertical line and becomes direction
        /// (0,1); any other slope m becomes direction (1,m).
        /// </summary>
        public static bool IntersectLines(Point p0, Point p1,
            double m0, double m1, out Point Pt)
        {
            // if the slope is vertical, make X the varible and set the denominator as 1
            Vector v0 = Double.IsNaN(m0) ? new Vector(0, 1) : new Vector(1, m0);
            Vector v1 = Double.IsNaN(m1) ? new Vector(0, 1) : new Vector(1, m1);

            return IntersectLines(p0, p1, v0, v1, out Pt);

        }

        /// <summary>
        /// Angle in radians of p as seen from Ctr, measured counter-clockwise from +X, in the range
        /// Atan2 returns, -π to π.
        /// </summary>
        public static double CalcTheta(Point Ctr, Point p)
        {

            Vector v = p - Ctr;

            double theta = Math.Atan2(v.Y, v.X);

            return theta;

        }

        /// <summary>
        /// Fits a fillet of radius r between two lines given by point and slope. It finds where the
        /// lines meet, sets back each tangent point along its line from that crossing, and places
        /// the centre where the perpendiculars at the tangent points cross. All outputs start at
        /// (0,0); the result is true only when both intersections succeed. The tangent and centre
        /// points are the inputs SweepCurve takes.
        /// </summary>
        public static bool FilletCurve(Point p0, Point p1, double m0, double m1, double r,
            out Point TanPt0, out Point TanPt1, out Point CtrPt, out Point IntPnt)
        {

            IntPnt = new Point();
            TanPt0 = new Point();
            TanPt1 = new Point();
            CtrPt = new Point();

            bool result = false;
            if (IntersectLines(p0, p1, m0, m1, out IntPnt))
            {
                // A NaN or infinite slope counts as vertical and is given the angle π/2; otherwise
                // the angle runs from the base point to the crossing.
                double phi0 = ((Double.IsNaN(m0) || Double.IsInfinity(m0)) ? Math.PI / 2 :
                    GsaGeometryHelper.CalcTheta(p0, IntPnt));
                double phi1 = ((Double.IsNaN(m1) || Double.IsInfinity(m1)) ? Math.PI / 2 :
                    GsaGeometryHelper.CalcTheta(p1, IntPnt));

                double deltapp = phi1 - phi0;
                double deltapp2 = deltapp / 2;

                // tangent points
                Vector t0 = IntPnt - p0;
                Vector t1 = IntPnt - p1;

                // only if they have a valid radius
                double a = Math.Abs(Double.IsNaN(r) || Double.IsInfinity(r) ? (t0.Length > t1.Length ? t1.Length : t0.Length) : r / Math.Tan(deltapp2));

                Vector rt0 = -t0;
                Vector rt1 = -t1;

                rt0.Normalize();
                rt1.Normalize();

                rt0 = rt0 * a;
                rt1 = rt1 * a;
                // Each tangent point lies a distance a from the crossing back toward its own base
                // point. Example: p0 (0,0) slope 0, p1 (10,-10) vertical, r 2: crossing (10,0),
                // tangent points (8,0) and (10,-2).
                TanPt0 = IntPnt + rt0;
                TanPt1 = IntPnt + rt1;

                // Each perpendicular is its line direction turned 90° counter-clockwise;
                // intersecting the two gives the centre. In the example above, the vertical
                // through (8,0) and the horizontal through (10,-2) meet at (8,-2), two units from
                // both tangent points.
                Vector s0 = new Vector(-t0.Y, t0.X);
                s0.Normalize();

                Vector s1 = new Vector(-t1.Y, t1.X);
                s1.Normalize();

                if (GsaGeometryHelper.IntersectLines(TanPt0, TanPt1, s0, s1, out CtrPt))
                {
                    result = true;
                }

            }
            return result;
        }

        /// <summary>
        /// Returns points on an arc of radius r about CtrPnt, between the angles of the two tangent
        /// points. The points are ordered from TanPt0 toward TanPt1 and neither tangent point is
        /// included. The result is an array, empty when the two angles coincide.
        /// </summary>
        public static IEnumerable<Point> SweepCurve(
            double r,
            Point CtrPnt, Point TanPt0, Point TanPt1, double numdivs)
        {

            double theta0 = CalcTheta(CtrPnt, TanPt0);
            double theta1 = CalcTheta(CtrPnt, TanPt1);

            var returnvalue = new List<Point>();

            bool IsFlipped = false;

            // Because Atan2 angles lie in -π to π, a raw difference beyond ±π is unwrapped by 2π
            // so the arc takes the shorter way round. For example 170° to -170° sweeps 20° through
            // 180° instead of 340° backwards.
            double diff = theta1 - theta0;

            if (diff > Math.PI)
            {
                theta1 -= 2 * Math.PI;
            }
            else if (diff < -Math.PI)
            {
                theta0 -= 2 * Math.PI;
            }


            // Fewer than two divisions is raised to 2, so the sweep always yields at least the
            // midpoint of a non-zero arc.
            if (numdivs <= 1)
            {
                numdivs = 2;
            }

            double sweep = Math.Abs((theta1 - theta0) / numdivs);

            // The loop needs theta0 below theta1, so the angles are swapped and the flag set; the
            // list is reversed afterwards to restore the TanPt0-to-TanPt1 order.
            if (theta1 < theta0)
            {
                IsFlipped = true;
                double tmp = theta0;
                theta0 = theta1;
                theta1 = tmp;

            }

            if (sweep != 0)
            {

                // Only interior points are produced. The loop starts one step past theta0 and
                // stops once the remaining angle is no more than half a step, so neither tangent
                // point is included and callers add them themselves. Example: 90 degrees with 3
                // divisions gives points at 30 and 60 degrees.
                for (double theta = theta0 + sweep;
                    Math.Abs(theta1 - theta) > Math.Abs(sweep) / 2;
                    theta += sweep)
                {
                    Point p = new Point();
                    // The radius argument places the points; it is not measured from the tangent
                    // points, so a radius that differs from their distance to the centre moves the
                    // points off the tangent points' circle.
                    p.X = CtrPnt.X + (r * Math.Cos(theta));
                    p.Y = CtrPnt.Y + (r * Math.Sin(theta));

                    returnvalue.Add(p);

                }


                if (IsFlipped)
                {
                    returnvalue.Reverse();
                }

            }

            return returnvalue.ToArray();

        }


        /// <summary>
        /// offsets a polyline by the given distance, joining the offset segments
        /// at their intersections; the first and last offset points are kept as they are.
        /// </summary>
        public static IEnumerable<Point> OffsetComplexLine(double distance, IEnumerable<Point> LineVertices)
        {

            // Each segment contributes two offset points, start and end, so segment k occupies
            // indices 2k and 2k+1. The offset normal is the segment direction turned
            // counter-clockwise, so a positive distance moves to the left of travel.
            List<Point> posside = new List<Point>();

            // First throws on an empty sequence, and a single vertex leaves posside empty so
            // posside.First below throws; at least two vertices are needed.
            var currpt = LineVertices.First();

            for (int i = 1; i < LineVertices.Count(); i++)
            {

                Point nextpt = LineVertices.ElementAt(i);
                Vector v = nextpt - currpt;
                Vector n = new Vector(-v.Y, v.X);
                n.Normalize();
                var np1 = currpt + (distance * n);
                var np2 = nextpt + (distance * n);
                posside.Add(np1);
                posside.Add(np2);
                currpt = nextpt;
            }

            List<Point> returnvalue = new List<Point>();
            returnvalue.Add(posside.First());
            currpt = posside.First();

            // Each later offset segment is intersected with the previous offset line, carried as
            // the last joint point and direction. For example vertices (0,0), (10,0), (10,10) at
            // distance 1 give (0,1), (9,1), (9,10).
            Vector lastdir = posside[1] - posside[0];
            lastdir.Normalize();

            for (int i = 2; i < posside.Count(); i += 2)
            {
                Vector currdir = posside[i + 1] - posside[i];
                currdir.Normalize();

                Point intpt = new Point();
                // The bool result is not checked. Two collinear consecutive segments are parallel
                // but on one line, so IntersectLines returns the start of the next offset segment
                // as the joint.
                GsaGeometryHelper.IntersectLines(currpt, posside[i], lastdir, currdir, out intpt);

                returnvalue.Add(intpt);

                lastdir = currdir;
                currpt = intpt;
            }

            // The end of the last offset segment is added without adjustment, like the first
            // point, so the ends stay perpendicular to the original end segments.
            returnvalue.Add(posside.Last());


            return returnvalue;
        }





    }

    #endregion


}
