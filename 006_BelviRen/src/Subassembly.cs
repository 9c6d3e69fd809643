/*
 * Holds one subassembly definition: an ordered list of geometry components, internal variables,
 * external parameters, catalog and display settings, and runtime state read while the subassembly
 * executes. Inserting or removing a component walks every later component by reflection and shifts
 * the point, link and shape ids it names, including point references inside text, conditions and
 * RPN stacks, so they still name the same elements; persistent label ids move with them. Renamed
 * or removed parameters and variables are pushed through the same reflected properties.
 * BuildExcludedPaths records which later components depend on each point, and
 * CloneForConcurrentInvocation builds a runtime copy from this instance's settings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Reflection;
using System.Xml.Serialization;
using System.Windows;
using System.Windows.Controls;
using System.Xml.Schema;
using MideLia;
using TordaVel;
using BelviRen.Enumerations;
using BelviRen.Utilities;
using BelviRen.Properties;
using BelviRen.Parameters;
using System.Collections;
using BelviRen.GsaGeometry;
using BelviRen.GsaGeometry.Logical;
using BelviRen.GsaGeometry.Logical.Intellassembly;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.RpnCalc;
using SybeTraAppUtils;
using SybeTraAppUtils.Collections;
using SybeTraUiAttributes;
using SybeTraUiAttributes.PropertyGrid;
using BelviRen.SaGeometryBase;
using MoreLinq;
using Condition = BelviRen.GsaGeometry.Condition;

namespace BelviRen
{
    /// <summary>
    /// Component GeometryIds are kept contiguous and in list order: InsertComponent and
    /// RemoveComponent change later ids by plus or minus one, and they take the last surviving
    /// point, link and shape ids from the components that come before the edit point.
    /// </summary>
    [Serializable()]
    public class Subassembly : TaggedItemBase, IRequiresSetDefaultValuesInEditor, fastJSON.ISerializable
    {
        /// <summary>
        /// One factor serves both directions in the Units setter: it multiplies when switching to
        /// English and divides when switching back to metres. Example: a marker scale of 1.0
        /// becomes 3.28 in English and returns to 1.0 in metres.
        /// </summary>
        private const double MeterToFtFactor = 3.28;

        /// <summary>
        /// Builds an ordinary subassembly; the geometry list keeps whatever its field initialiser
        /// created, with no IntellassemblyOrigin added.
        /// </summary>
        public Subassembly()
            : this(false)
        { }

        /// <summary>
        /// When IsIntellassembly is true the list is emptied and an IntellassemblyOrigin becomes
        /// item 0, which is the exact test used later by IsIntellassembly and
        /// IsConcurrentProcessingEnabled.
        /// </summary>
        public Subassembly(bool IsIntellassembly)
        {
            if (IsIntellassembly)
            {
                GeometryListField.ClearItems();
                GeometryListField.AddItem(new IntellassemblyOrigin());
            }

            IncludeSideParameter = true;
            EnableFastActivate = true;
            IncludeInCatalog = true;
            // Runs after the optional list reset, so the list that ends up in use is the one given
            // this subassembly as parent.
            GeometryListField.SetParentSubassembly(this);
            Description = string.Empty;
            ImageSrc = string.Empty;
            ImageWidth = 64;
            ImageHeight = 64;
            Keywords = string.Empty;
            HelpFileSrc = string.Empty;
            HelpData = string.Empty;
            HelpCommand = string.Empty;
            // This assignment goes through the Units setter, which sets _UnitsSet; the flag is
            // cleared again further down, so the first real assignment after construction, such as
            // the one in SetCatalog, stores units without rescaling the marker and label scales.
            Units = Enumerations.ToolFileUnitsEnum.m;
            ContentDownloadUrl = string.Empty;
            MakeAllPoints = false;
            NullElementCode = "_NULL";
            AttachmentPointCode = "AttachmentPoint";
            FlowLinkCode = "_FlowLink";
            PointExtensionLinkCode = "_FlowLink";
            OriginOffset = new Point(0, 0);
            OverrideCatalogUnits = false;
            PersistentLabelProperties = new PersistentLabelPropertiesList();
            InternalParametersField = new Parameters.InternalParameters();
            InternalParametersField.SetParentSubassembly(this);
            ExternalParametersField = new Parameters.ExternalParameters();
            ExternalParametersField.SetParentSubassembly(this);
            LayoutAttachmentPointDeltaOffset = 0.25;
            CollapseConditionals = false;
            ModuleId = string.Empty;
            DependentPaths = new SerializableDictionary<int, int[]>();
            ApplyNullifyPathOptimization = true;
            UseAttachmentPoint = true;
            _UnitsSet = false;
            DebugMode = false;
            _RoundPointCoords = false;
            PointCoordPrecision = 5;
            SuppressIsConditionalFlag = false;
            ProcessPointsUnsorted = false;
            HideAllFlowLinks = false;
        }

        #region private members

        private string _AssemblyPath = string.Empty;
        private string _ImageFileDest;
        private string _HelpFileDest;
        private bool _RoundPointCoords;
        private int _PointCoordPrecision;
        /// <summary>
        /// -1 while no component is executing; SetCurrentExecutingGeomId and
        /// ResetCurrentExecutingGeomId write it and GetCurrentExecutingGeom reads it.
        /// </summary>
        private Int32 _currentExecutingGeomId = -1;
        /// <summary>
        /// Written only by the Watermark setter and returned by GetWatermark; the Watermark getter
        /// reads the catalog's static value instead of this field.
        /// </summary>
        private string _Watermark;
        /// <summary>
        /// Maps a point id to the sorted ids of components that depend on it; BuildExcludedPaths
        /// clears and refills it and GetDependentPathGeometryIds reads it.
        /// </summary>
        private SerializableDictionary<int, int[]> _DependentPaths;
        /// <summary>
        /// Keyed by assembly id, so several placements of one intellassembly each keep their own
        /// last known target data and path predictions.
        /// </summary>
        private Dictionary<int, CriticalStationData> _IassyPrevKnownTargetData = new Dictionary<int, CriticalStationData>();
        private Dictionary<int, IEnumerable<int>> _IassyCurrentTargetGroupPathPredictions = new Dictionary<int, IEnumerable<int>>();

        /// <summary>
        /// Per-kind null codes; while one is null its getter falls back to NullElementCode.
        /// </summary>
        private string _nullPointCode;
        private string _nullLinkCode;
        private string _nullShapeCode;

        /// <summary>
        /// False until the Units setter has run once outside construction; while false a units
        /// change is stored without converting the marker and label scales.
        /// </summary>
        private bool _UnitsSet = false;
        private Enumerations.ToolFileUnitsEnum _Units;

        /// <summary>
        /// NaN stands for no local value; the scale getters then return the catalog value even when
        /// the matching override flag is set.
        /// </summary>
        private double _PointMarkerScale = double.NaN;
        private double _LabelScale = double.NaN;

        private Parameters.InternalParameters InternalParametersField;
        private Parameters.ExternalParameters ExternalParametersField;
        /// <summary>
        /// Keys kept from deserialization; XRecordKeysForRuntimeOnly returns them only while no
        /// catalog is attached.
        /// </summary>
        private IEnumerable<string> DeserializedXRecordKeysField = new string[0];
        private GsaGeometryList GeometryListField = new GsaGeometryList();
        private String NameField = "";
        private Int64 _CorridorId;
        private Int64 _AssemblyId;
        private Int64 _BaselineId;
        /// <summary>
        /// Set by SetCatalog, or created empty by GetCatalog; the scale getters and
        /// XRecordKeysForRuntimeOnly change behaviour on whether it is null.
        /// </summary>
        private SubassemblyCatalog MyCatalog = null;

        private SubassemblyRuntimeUtilities _SaRtUtils = null;
        /// <summary>
        /// Both regexes are built on first use by either UpdatePointRefField overload and reused on
        /// later calls.
        /// </summary>
        private Regex _PtRefRegex = null;
        private Regex _NumericPartRegex = null;
        /// <summary>
        /// Handed out as the same list objects by GetPointsCollection, GetLinksCollection and
        /// GetShapesCollection, so changes made by a caller are seen here.
        /// </summary>
        private List<ISaPointBase> MyPoints = new List<ISaPointBase>();
        private List<ISaLinkBase> MyLinks = new List<ISaLinkBase>();
        private List<ISaShapeBase> MyShapes = new List<ISaShapeBase>();

        /// <summary>
        /// Matches a point reference such as \\pt(12). : two literal backslashes, pt in either
        /// case, digits in brackets and a trailing dot. The verbatim string doubles each backslash
        /// because the regex escapes it again.
        /// </summary>
        private static string _PtRefRegexPattern = @"\\\\[Pp][Tt]\([0-9]+\)\.";
        /// <summary>
        /// Applied to a matched reference, the first run of digits it finds is the point id.
        /// </summary>
        private static string _NumericPartRegexPattern = @"[0-9]+";

        private BaselineRecord MyBaselineRecord = null;
        /// <summary>
        /// Point ids marked nullified during execution; SetNullifiedPathPoint keeps each id at most
        /// once.
        /// </summary>
        private List<string> MyNullifiedPathPoints = new List<string>();

        /// <summary>
        /// Set by OnBeforeSerialize when InvokedConcurrentStation is NaN, so OnAfterSerialize knows
        /// to restore NaN.
        /// </summary>
        private bool _JSONDeser_InvokedConcurrentStationIsNaN = false;

        // non-serialized members
        private List<GsaGeometryBase> _VirtualGeomElements = new List<GsaGeometryBase>();
        /// <summary>
        /// Last selection given to SetSelectedSubEntities; null until that is called.
        /// </summary>
        private IEnumerable<ITaggedItem> _SelSubEnts = null;

        /// <summary>
        /// Stay NaN and -1 unless CloneForConcurrentInvocation, or a caller, sets them.
        /// </summary>
        private Double _InvokedConcurrentStation = double.NaN;
        private Int32 _InvokedConcurrentSubassemblyId = -1;
        #endregion

        #region public methods

        [Ignore]
        public string AssemblyPath
        {
            get
            {
                return _AssemblyPath;
            }

            set
            {
                _AssemblyPath = value;
            }
        }

        [Ignore]
        public long Version
        {
            get;
            set;
        }

        public bool ProcessPointsUnsorted
        {
            get;
            set;
        }

        public bool HideAllFlowLinks
        {
            get;
            set;
        }

        /// <summary>
        /// Set the identifier for the GeometryList element that is 
        /// currently executing.  This information is used to track 
        /// conditional processing for each pass through the subassembly
        /// if there are one or more conditionals.
        /// </summary>
        /// <param name="id"></param>
        public void SetCurrentExecutingGeomId(int id)
        {
            _currentExecutingGeomId = id;
        }
        /// <summary>
        /// Reset the current executing geometry identifier to -1.
        /// </summary>
        public void ResetCurrentExecutingGeomId()
        {
            _currentExecutingGeomId = -1;
        }
        /// <summary>
        /// Return the GsaGeometryBase element for the current executing
        /// GsaGeometry element as identified by the CurrentExecutingGeomId
        /// during subassembly execution.
        /// </summary>
        /// <returns></returns>
        public GsaGeometryBase GetCurrentExecutingGeom()
        {
            // The lookup is by GeometryId, not list position, so the stored id has to be one that
            // exists in the list.
            return GeometryList.GetItem(_currentExecutingGeomId);
        }

        public bool RoundPointCoords
        {
            get
            {
                return _RoundPointCoords;
            }
            set
            {
                _RoundPointCoords = value;
            }
        }

        public int PointCoordPrecision
        {
            get
            {
                return _PointCoordPrecision;
            }
            set
            {
                _PointCoordPrecision = value;
            }
        }

        [Ignore]
        public string Watermark
        {
            get
            {
                // The getter returns the catalog-wide static value, while the setter writes the
                // instance field that GetWatermark returns; a value set here is not read back
                // through this property.
                return SubassemblyCatalog._Watermark;
            }
            set
            {
                _Watermark = value;
            }
        }

        public string GetWatermark()
        {
            return _Watermark;
        }

        /// <summary>
        /// Restores editor defaults, mostly from application settings instead of the constructor's
        /// literals; geometry, parameters and labels are left as they are.
        /// </summary>
        public void SetDefaultValues()
        {
            IncludeSideParameter = true;
            EnableFastActivate = true;
            IncludeInCatalog = true;
            Description = string.Empty;
            ImageSrc = Properties.Settings.Default.DefaultSubassemblyImageSource;
            ImageWidth = Properties.Settings.Default.DefaultSubassemblyImageSize.X;
            ImageHeight = Properties.Settings.Default.DefaultSubassemblyImageSize.Y;
            Keywords = string.Empty;
            HelpFileSrc = string.Empty;
            HelpData = string.Empty;
            HelpCommand = string.Empty;
            // The first assignment sets _UnitsSet, so the second, taken from settings, rescales
            // the marker and label scales if it differs from metres. The flag is cleared at the
            // end so the next assignment stores without converting.
            Units = Enumerations.ToolFileUnitsEnum.m;
            Units = (ToolFileUnitsEnum)Properties.Settings.Default.DefaultCatalogUnits;
            ContentDownloadUrl = Properties.Settings.Default.DefaultContentDownloadUrl;
            MakeAllPoints = Properties.Settings.Default.DefaultMakeAllPoints;
            NullElementCode = Properties.Settings.Default.DefaultNullElementCode;
            AttachmentPointCode = Properties.Settings.Default.DefaultAttachmentPointCode;
            FlowLinkCode = Properties.Settings.Default.DefaultFlowLinkCode;
            PointExtensionLinkCode = Properties.Settings.Default.DefaultPointExtensionLinkCode;
            OriginOffset = new Point(0, 0);
            OverrideCatalogUnits = false;
            LayoutAttachmentPointDeltaOffset = 0.25;
            CollapseConditionals = false;
            ModuleId = string.Empty;
            ApplyNullifyPathOptimization = true;
            UseAttachmentPoint = true;
            _UnitsSet = false;
        }

        public bool DebugMode { get; set; }

        /// <summary>
        /// Key is assembly id
        /// </summary>
        public void SetIassyPrevKnownTargetData(int key, CriticalStationData tgtData)
        {
            // Insert or overwrite: a second call with the same assembly id keeps only the latest
            // data.
            if (_IassyPrevKnownTargetData.Keys.Contains(key))
            {
                _IassyPrevKnownTargetData[key] = tgtData;
            }
            else
            {
                _IassyPrevKnownTargetData.Add(key, tgtData);
            }
        }

        /// <summary>
        /// Key is assembly id (allow multiple assembly instances).
        /// </summary>
        public CriticalStationData GetIassyPrevKnownTargetData(int key)
        {
            // Null when nothing is stored for this assembly id, so callers must handle a missing
            // entry.
            CriticalStationData retVal = null;
            if (_IassyPrevKnownTargetData.Keys.Contains(key))
            {
                retVal = _IassyPrevKnownTargetData[key];
            }
            return retVal;
        }

        /// <summary>
        /// Key is assembly id (allow multiple assembly instances). Pass -1 to
        /// clear all.
        /// </summary>
        public void ClearIassyPrevKnownTargetData(int key)
        {
            // Any negative key clears every entry, not only -1.
            if (key < 0)
            {
                _IassyPrevKnownTargetData.Clear();
            }
            else
            {
                if (_IassyPrevKnownTargetData.Keys.Contains(key))
                {
                    _IassyPrevKnownTargetData.Remove(key);
                }
            }
        }

        public void SetIassyCurrentTargetGroupPathPredictions(int key, IEnumerable<int> indices)
        {
            if (_IassyCurrentTargetGroupPathPredictions.Keys.Contains(key))
            {
                _IassyCurrentTargetGroupPathPredictions[key] = indices;
            }
            else
            {
                _IassyCurrentTargetGroupPathPredictions.Add(key, indices);
            }
        }

        /// <summary>
        /// Never returns null: a missing key, or a null stored for the key, both give an empty
        /// array.
        /// </summary>
        public IEnumerable<int> GetIassyCurrentTargetGroupPathPredictions(int key)
        {
            if (_IassyCurrentTargetGroupPathPredictions != null &&
                _IassyCurrentTargetGroupPathPredictions.Keys.Contains(key))
            {
                return _IassyCurrentTargetGroupPathPredictions[key] ?? new int[] { };
            }
            else
            {
                return new int[] { };
            }
        }

        /// <summary>
        /// A negative key clears all predictions; otherwise only that key's entry is removed, and a
        /// missing key changes nothing.
        /// </summary>
        public void ClearIassyCurrentTargetGroupPathPredictions(int key)
        {
            if (key < 0)
            {
                _IassyCurrentTargetGroupPathPredictions.Clear();
            }
            else
            {
                try
                {
                    _IassyCurrentTargetGroupPathPredictions.Remove(key);
                }
                catch (Exception e)
                { }
            }
        }

        /// <summary>
        /// This SA affects the scope for subassemblies that follow in the corridor.  Relevant only for Intellassemblies.
        /// </summary>
        [Ignore]
        [XmlIgnore]
        public Vector CurrentIntellassemblyHookpoint { get; set; }

        [Ignore]
        public double PointMarkerScale
        {
            get
            {
                // With a catalog attached, the catalog scale wins unless the override flag is set
                // and a local value exists; override on with a NaN local value still gives the
                // catalog scale.
                if (MyCatalog != null)
                {
                    if (!OverridePointMarkerScale || double.IsNaN(_PointMarkerScale))
                    {
                        return MyCatalog.PointMarkerScale;
                    }
                    else
                    {
                        return _PointMarkerScale;
                    }
                }

                // don't know the units yet ... so return metric value
                return Properties.Settings.Default.DefaultMetricPointMarkerScale;
            }
            // Stores the local value only; it is returned only while a catalog is attached and
            // OverridePointMarkerScale is true.
            set
            {
                _PointMarkerScale = value;
            }
        }

        [Ignore]
        public bool OverridePointMarkerScale { get; set; }

        [Ignore]
        public double LabelScale
        {
            get
            {
                // Same rule as PointMarkerScale: catalog value unless OverrideLabelScale is true
                // and a local value is set; without a catalog the metric default from settings.
                if (MyCatalog != null)
                {
                    if (!OverrideLabelScale || double.IsNaN(_LabelScale))
                    {
                        return MyCatalog.LabelScale;
                    }
                    else
                    {
                        return _LabelScale;
                    }
                }

                // don't know the units yet ... so return metric value
                return Properties.Settings.Default.DefaultMetricLabelScale;
            }
            set
            {
                _LabelScale = value;
            }
        }

        [Ignore]
        public bool OverrideLabelScale { get; set; }

        public bool UseAttachmentPoint { get; set; }

        public bool ApplyNullifyPathOptimization { get; set; }

        [Ignore]
        private SerializableDictionary<int, int[]> DependentPaths
        {
            get
            {
                return _DependentPaths;
            }
            set
            {
                _DependentPaths = value;
            }
        }

        /// <summary>
        /// Returns the array BuildExcludedPaths stored for the point, or an empty array when
        /// nothing was stored for it.
        /// </summary>
        public IEnumerable<int> GetDependentPathGeometryIds(int DependentPointId)
        {
            if (!_DependentPaths.Keys.Contains(DependentPointId))
            {
                return new int[] { };
            }
            else
            {
                return _DependentPaths[DependentPointId];
            }
        }

        [ReadOnly()]
        [Ignore]
        public string[] XRecordKeysForRuntimeOnly
        {
            get
            {
                // A catalog's keys take precedence; the setter always writes the deserialized
                // keys, which are read back only while no catalog is attached.
                if (MyCatalog != null)
                {
                    return MyCatalog.XRecKeys;
                }
                else
                {
                    return DeserializedXRecordKeysField.ToArray();
                }
            }
            set
            {
                DeserializedXRecordKeysField = value;
            }
        }

        public IEnumerable<string> GetDeserializedXRecordKeys()
        {
            return DeserializedXRecordKeysField;
        }

        public bool CollapseConditionals { get; set; }

        [ReadOnly()]
        [Ignore]
        public string ProductVersion
        {
            get
            {
                // Read from the running assembly's version on each call; the setter ignores its
                // value, so assignments such as the one in CloneForConcurrentInvocation change
                // nothing.
                return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
            }
            set
            { }
        }

        [ReadOnly()]
        [Ignore]
        public string ModuleId
        {
            get;
            set;
        }

        /// <summary>
        /// Returns null instead of an empty list when there is nothing to show; at most the
        /// intellassembly icon is added here.
        /// </summary>
        public IEnumerable<Image> GetIconImagesForSummaryDisplay()
        {
            List<Image> retVal = new List<Image>();

            List<string> warnings = new List<string>();

            if (IsIntellassembly())
            {
                Image img = UiUtilities.GetIntellassemblyIconImage();
                retVal.Add(img);
            }

            if (retVal.Count == 0)
            {
                retVal = null;
            }

            return retVal;
        }

        protected override IEnumerable<Image> GetIconImages()
        {
            List<Image> retVal = new List<Image>();

            List<string> warnings = new List<string>();

            IEnumerable<string> errs;
            // Messages from every component's FindErrors are gathered and prefixed with its id,
            // e.g. (GeomId = 3) followed by the message.
            foreach (GsaGeometryBase gb in GeometryList.Items)
            {
                errs = gb.FindErrors();
                if (errs != null && errs.Count() > 0)
                {
                    warnings.AddRange(errs.Select(s => string.Format("(GeomId = {0}) {1}", gb.GeometryId.ToString(), s)));
                }
            }

            if (warnings.Count > 0)
            {
                Image img = UiUtilities.GetWarningIconImage();
                // The collected messages are attached to the warning image through its Tag.
                img.Tag = warnings;
                retVal.Add(img);
            }

            if (IsIntellassembly())
            {
                Image img = UiUtilities.GetIntellassemblyIconImage();
                retVal.Add(img);
            }

            // Null, not an empty list, when neither a warning nor the intellassembly icon applies.
            if (retVal.Count == 0)
            {
                retVal = null;
            }

            return retVal;
        }

        public bool IncludeInCatalog { get; set; }

        public bool IncludeSideParameter { get; set; }

        [Ignore]
        public PersistentLabelPropertiesList PersistentLabelProperties { get; set; }

        public bool EnableFastActivate { get; set; }

        public bool MakeAllPoints { get; set; }

        public String NullElementCode { get; set; }

        public String AttachmentPointCode { get; set; }

        public String FlowLinkCode { get; set; }

        public String PointExtensionLinkCode { get; set; }

        public bool SuppressIsConditionalFlag { get; set; }   // this will typically be used when the consumer of a subassembly knows if conditionals will be encountered

        public string GetNullPointCode()
        {
            // Per-kind code first, then NullElementCode, then an empty string, so the result is
            // never null.
            return _nullPointCode ?? NullElementCode ?? string.Empty;
        }

        public void SetNullPointCode(string code)
        {
            _nullPointCode = code;
        }

        public string GetNullLinkCode()
        {
            return _nullLinkCode ?? NullElementCode ?? string.Empty;
        }

        public void SetNullLinkCode(string code)
        {
            _nullLinkCode = code;
        }

        public string GetNullShapeCode()
        {
            return _nullShapeCode ?? NullElementCode ?? string.Empty;
        }

        public void SetNullShapeCode(string code)
        {
            _nullShapeCode = code;
        }

        /// <summary>
        /// Sets units without the scale conversion the Units setter applies and without setting
        /// _UnitsSet.
        /// </summary>
        internal void PreSetUnits(ToolFileUnitsEnum value)
        {
            _Units = value;
        }

        [Ignore]
        public ToolFileUnitsEnum Units
        {
            get
            {
                return _Units;
            }
            set
            {
                // Rescales only on a real change after units were set once. Example: going from m
                // to English multiplies a marker scale of 0.5 by 3.28 to give 1.64; going back
                // divides by 3.28.
                if (_UnitsSet && Units != value)
                {
                    double factor = (value == Enumerations.ToolFileUnitsEnum.English) ? MeterToFtFactor : (1.0 / MeterToFtFactor);
                    // The getters may return the catalog or settings value; the scaled result is
                    // still written to the local field, which only matters while the override flag
                    // is set and a catalog is attached.
                    if (!double.IsNaN(PointMarkerScale))
                    {
                        PointMarkerScale = PointMarkerScale * factor;
                    }
                    if (!double.IsNaN(LabelScale))
                    {
                        LabelScale = LabelScale * factor;
                    }
                }

                _Units = value;
                _UnitsSet = true;
            }
        }

        [Ignore]
        public Boolean OverrideCatalogUnits { get; set; }

        public string ContentDownloadUrl
        {
            get;
            set;
        }

        public String Keywords
        {
            get;
            set;
        }

        [Param("Help Filename", ParamAttribute.ParamTypeEnum.Filename)]
        public String HelpFileSrc
        {
            get;
            set;
        }

        public String HelpCommand
        {
            get;
            set;
        }

        public String HelpData
        {
            get;
            set;
        }

        public string HelpFileDest
        {
            get
            {
                return _HelpFileDest ?? string.Empty;
            }
            set
            {
                _HelpFileDest = value;
            }
        }

        [Param("Image Filename", ParamAttribute.ParamTypeEnum.Filename)]
        public String ImageSrc
        {
            get;
            set;
        }

        public Int32 ImageWidth
        {
            get;
            set;
        }

        public Int32 ImageHeight
        {
            get;
            set;
        }

        public string ImageFileDest
        {
            get
            {
                return _ImageFileDest ?? string.Empty;
            }
            set
            {
                _ImageFileDest = value;
            }
        }

        public double LayoutAttachmentPointDeltaOffset { get; set; }
        /// <summary>
        /// Assigning through this property, unlike writing GeometryListField, also makes this
        /// subassembly the list's parent.
        /// </summary>
        public GsaGeometryList GeometryList
        {
            get
            {
                return GeometryListField;
            }
            set
            {
                GeometryListField = value;
                GeometryListField.SetParentSubassembly(this);
            }
        }

        public BelviRen.Parameters.InternalParameters InternalParameters
        {
            get
            {
                return InternalParametersField;
            }


            set
            {
                InternalParametersField = value;
                InternalParametersField.SetParentSubassembly(this);
            }
        }

        public Parameters.InternalParameters GetInternalParametersSrc()
        {
            return InternalParametersField;
        }

        public BelviRen.Parameters.ExternalParameters ExternalParameters
        {
            get
            {
                return ExternalParametersField;
            }
            set
            {
                ExternalParametersField = value;
                ExternalParametersField.SetParentSubassembly(this);
            }
        }

        public Parameters.ExternalParameters GetExternalParametersSrc()
        {
            return ExternalParametersField;
        }

        [Param("Name", ParamAttribute.ParamTypeEnum.MySubassemblyName)]
        public String Name
        {
            get
            {
                return NameField;
            }
            set
            {
                NameField = value;
            }
        }

        public String Description { get; set; }

        [ReadOnly()]
        public string SubassemblyId
        {
            get;
            set;
        }

        [Ignore()]
        public Int64 CorridorId
        {
            get
            {
                return _CorridorId;
            }
            set
            {
                _CorridorId = value;
            }
        }
        [Ignore()]
        public Int64 AssemblyId
        {
            get
            {
                return _AssemblyId;
            }
            set
            {
                _AssemblyId = value;
            }
        }
        [Ignore()]
        public Int64 BaselineId
        {
            get
            {
                return _BaselineId;
            }
            set
            {
                _BaselineId = value;
            }
        }


        protected override string GetDisplayName()
        {
            // An empty name falls back to the base class display name.
            if (Name == "")
            {
                return base.GetDisplayName();
            }
            else
            {
                // An asterisk marks a subassembly left out of the catalog, e.g. Lane becomes
                // Lane*.
                string notinCat = IncludeInCatalog ? string.Empty : "*";
                return Name + notinCat;
            }
        }

        /// <summary>
        /// Sums every component's point count starting from 1; with components holding 2, 3 and 0
        /// points the result is 6. The link and shape versions start from 0, so they return the
        /// plain totals.
        /// </summary>
        public Int32 GetNextPointId()
        {
            Int32 retVal = 1;
            foreach (GsaGeometryBase geom in GeometryListField.Items)
            {
                retVal = retVal + geom.NumPoints();
            }
            return retVal;
        }

        public Int32 GetNextLinkId()
        {
            Int32 retVal = 0;
            foreach (GsaGeometryBase geom in GeometryListField.Items)
            {
                retVal = retVal + geom.NumLinks();
            }
            return retVal;
        }

        public Int32 GetNextShapeId()
        {
            Int32 retVal = 0;
            foreach (GsaGeometryBase geom in GeometryListField.Items)
            {
                retVal = retVal + geom.NumShapes();
            }
            return retVal;
        }

        /// <summary>
        /// Equals the component count; with GeometryIds running 0 to n-1 this is the next unused
        /// id.
        /// </summary>
        public Int32 GetNextCommandId()
        {
            Int32 retVal = GeometryListField.Items.Count();
            return retVal;
        }

        /// <summary>
        /// Unless OverrideCatalogUnits is set, the catalog's units go through the Units setter,
        /// which rescales the marker and label scales if units were already set and differ.
        /// </summary>
        public void SetCatalog(SubassemblyCatalog Catalog)
        {
            MyCatalog = Catalog;
            if (!OverrideCatalogUnits)
            {
                Units = Catalog.Units;
            }
        }

        /// <summary>
        /// Creates and keeps an empty catalog when none is attached; after this call MyCatalog is
        /// never null, so the scale and key getters switch to catalog values.
        /// </summary>
        public SubassemblyCatalog GetCatalog()
        {
            if (MyCatalog == null)
            {
                MyCatalog = new SubassemblyCatalog();
            }

            return MyCatalog;
        }

        public void AddGeometry(GsaGeometryBase value)
        {
            GeometryListField.AddItem(value);
        }

        [XmlIgnore]
        public Point OriginOffset { get; set; }

        [XmlIgnore]
        public Vector UntranslateOnInvokeVector { get; set; }

        /// <summary>
        /// Returns the List<ISaPointBase> data structure for the subassembly.  This method is intended for
        /// internal use only.
        /// </summary>
        /// <returns></returns>
        public List<ISaPointBase> GetPointsCollection()
        {
            return MyPoints;
        }

        /// <summary>
        /// Returns the List<ISaLinkBase> data structure for the subassembly.  This method is intended for
        /// internal use only.
        /// </summary>
        /// <returns></returns>
        public List<ISaLinkBase> GetLinksCollection()
        {
            return MyLinks;
        }

        /// <summary>
        /// Returns the List<ISaShapeBase> data structure for the subassembly.  This method is intended for
        /// internal use only.
        /// </summary>
        /// <returns></returns>
        public List<ISaShapeBase> GetShapesCollection()
        {
            return MyShapes;
        }

        /// <summary>
        /// Input parameters from both collections are merged and each has its RuntimeValue reset to
        /// its design Value.
        /// </summary>
        public void SetInputParamRuntimeValuesToDefault()
        {
            foreach (ParameterBase item in InternalParametersField.Items.Where(item => (item.ParamType == SaParamTypeEnum.Input))
                                                            .Union(this.ExternalParametersField.Items.Where(item => item.ParamType == SaParamTypeEnum.Input)))
            {
                item.RuntimeValue = item.Value;
            }
        }

        public void SetSubassemblyRuntimeUtilities(SubassemblyRuntimeUtilities SaRtUtils)
        {
            _SaRtUtils = SaRtUtils;
        }

        public SubassemblyRuntimeUtilities GetSubassemblyRuntimeUtilities()
        {
            return _SaRtUtils;
        }

        internal IEnumerable<string> GetNullifiedPathPoints()
        {
            // Returns a copy, so later additions or a clear do not change an array already handed
            // out.
            return MyNullifiedPathPoints.ToArray();
        }

        /// <summary>
        /// Duplicates are ignored, so each point id is held once.
        /// </summary>
        public void SetNullifiedPathPoint(string pointId)
        {
            if (!MyNullifiedPathPoints.Contains(pointId))
            {
                MyNullifiedPathPoints.Add(pointId);
            }
        }

        /// <summary>
        /// Clears all null'ed points from SA rt-only data structure.
        /// </summary>
        public void ClearNullifiedPathPoints()
        {
            MyNullifiedPathPoints.Clear();
        }

        public bool IsNullifiedPathPoint(string pointId)
        {
            return MyNullifiedPathPoints.Contains(pointId);
        }


        /// <summary>
        /// Remove the GsaGeometry component specified by the component object or the 
        /// GeometryId parameter.
        /// </summary>
        /// <param name="Component"></param>
        /// <param name="TrimAtComponent">If true, trim the subassembly
        /// at the component to be deleted.  If false, delete only that component
        /// and renumber (if needed) all of the remaining components.</param>
        /// <returns>True if operation succeeds.  False otherwise.</returns>

        public bool RemoveComponent(int GeometryId, bool TrimAtComponent)
        {
            // Looks the component up by GeometryId, not by list index.
            return RemoveComponent(GeometryList.GetItem(GeometryId), TrimAtComponent);
        }

        /// <summary>
        /// With TrimAtComponent, removing component 0 keeps only that component, and removing any
        /// other drops it and every later one along with their labels. Without trimming, component
        /// 0 cannot be removed and false is returned; any other component is deleted and every
        /// later component is renumbered down by one. Only that id-0 case returns false.
        /// </summary>
        public bool RemoveComponent(GsaGeometryBase Component, bool TrimAtComponent)
        {
            bool RetVal = true;

            if (TrimAtComponent)
            {
                // Component 0 survives the trim: the list is emptied and the same component is
                // added back.
                if (Component.GeometryId == 0)
                {
                    GeometryListField.ClearItems();
                    GeometryListField.AddItem(Component);
                }
                else
                {
                    // Materialised with ToArray so removing from the source list does not disturb
                    // the loop.
                    IEnumerable<GsaGeometryBase> remove = GeometryListField.Items.Where(gc => gc.GeometryId >= Component.GeometryId).ToArray();
                    foreach (GsaGeometryBase geomRem in remove)
                    {
                        GeometryListField.GetItemsSource().Remove(geomRem);
                        PersistentLabelProperties.RemoveLabels(geomRem.GeometryId);
                    }
                }
            }
            else
            {
                if (Component.GeometryId > 0)
                {
                    IEnumerable<string> remPtIds = Component.GetMyPointIds();
                    IEnumerable<string> remLinkIds = Component.GetMyLinkIds();
                    IEnumerable<string> remShapeIds = Component.GetMyShapeIds();

                    List<int> lastIdBaselinePointIds = new List<int>();
                    List<int> lastIdBaselineLinkIds = new List<int>();
                    List<int> lastIdBaselineShapeIds = new List<int>();

                    int LastPointId = 0;
                    int LastLinkId = 0;
                    int LastShapeId = 0;

                    // Ids of the components before the removed one; the last id in list order
                    // becomes the baseline, and ids at or below it are never changed.
                    foreach (var geom in GeometryListField.Items.Where(gc => gc.GeometryId < Component.GeometryId))
                    {
                        // build last id'd that will remain in the resulting subassembly
                        lastIdBaselinePointIds.AddRange(geom.GetMyPointIds().Select(s => int.Parse(s)));
                        lastIdBaselineLinkIds.AddRange(geom.GetMyLinkIds().Select(s => int.Parse(s)));
                        lastIdBaselineShapeIds.AddRange(geom.GetMyShapeIds().Select(s => int.Parse(s)));
                    }

                    // Last() is the final id appended, which is the highest only if earlier
                    // components hold ascending ids. With no earlier ids the baseline stays 0, so
                    // every positive id is eligible for shifting.
                    if (lastIdBaselinePointIds.Count() > 0) { LastPointId = lastIdBaselinePointIds.Last(); }
                    if (lastIdBaselineLinkIds.Count() > 0) { LastLinkId = lastIdBaselineLinkIds.Last(); }
                    if (lastIdBaselineShapeIds.Count() > 0) { LastShapeId = lastIdBaselineShapeIds.Last(); }

                    // Removed before the renumber loop, so the loop below sees only the components
                    // that stay; labels of the removed id go here, and later labels move in
                    // ShiftGeometryIds afterwards.
                    GeometryListField.GetItemsSource().Remove(Component);
                    PersistentLabelProperties.RemoveLabels(Component.GeometryId);

                    // Lazy query evaluated inside the loop; each component is tested before its
                    // own id is decremented, and the removed component is already out of the list.
                    var remain = GeometryListField.Items.Where(gc => gc.GeometryId > Component.GeometryId);
                    Int32 pntRef = -1;
                    if (Component is IGeomWithRefPt)
                    {
                        // A removed component with a reference point passes it on, so references
                        // to its points are redirected there. Example: removing points 5 and 6
                        // with RefPoint 3 and baseline 4 turns a reference to 5 into 3 and one to
                        // 8 into 6.
                        pntRef = int.Parse(((Component as IGeomWithRefPt).RefPoint));
                    }

                    foreach (GsaGeometryBase geomRem in remain)
                    {
                        // Ids are updated while each later component still has its old GeometryId,
                        // since UpdateComponentIds finds its labels by that id; the component is
                        // moved down by one only afterwards.
                        UpdateComponentIds(geomRem, remPtIds.Select(s => int.Parse(s)), remLinkIds.Select(s => int.Parse(s)), remShapeIds.Select(s => int.Parse(s)), LastPointId, LastLinkId, LastShapeId, pntRef);
                        geomRem.GeometryId = geomRem.GeometryId - 1;
                    }

                    // Remove any references in label properties
                    PersistentLabelProperties.ShiftGeometryIds(Component.GeometryId, -1);

                }
                else
                {
                    RetVal = false;
                }
            }

            return RetVal;
        }

        /// <summary>
        /// Rewrites a comma-separated id list: ids at or below LastId stay, removed ids are
        /// replaced, and the rest drop by the removed count. Example: "3, 7, 9" with removed {7,
        /// 8}, LastId 5 and RefId 0 gives "3, 5, 7". A non-numeric entry makes Int32.Parse throw,
        /// which the callers' catch turns into leaving the property unchanged.
        /// </summary>
        private bool UpdateIdList(String OrigValue, IEnumerable<int> RemovedIds, int LastId, int RefId, out string NewValue)
        {
            bool RetVal = false;
            var ids = OrigValue.Split(',').Select(s => s.Trim()).Select(s => Int32.Parse(s)).ToList();
            var retVal = new StringBuilder();
            for (int i = 0; i < ids.Count(); i++)
            {
                // Beyond the rule in the comment below, RefId -2 turns a removed id into -1; the
                // link-list caller passes -2.
                if (ids[i] > LastId)
                {
                    // is the id to be removed?
                    if (RemovedIds.Contains(ids[i]))
                    {
                        // if it is to be removed, replaced with the RefId (or LastId if RefId is 0)
                        ids[i] = (RefId > 0) ? RefId : ((RefId == -2) ? -1 : LastId);
                    }
                    else
                    {
                        // if it is not to be removed, adjust the value by the number of ids that will be removed
                        ids[i] = ids[i] - RemovedIds.Count();
                    }
                    RetVal = true;
                }

                // The list is rebuilt with ", " separators, so a changed "3,9" comes back spaced,
                // e.g. "3, 7"; when nothing changed the original text is returned untouched.
                if (i > 0) { retVal = retVal.Append(", "); }
                retVal = retVal.Append(ids[i].ToString());
            }

            NewValue = RetVal ? retVal.ToString() : OrigValue;
            retVal.Length = 0;
            retVal = null;
            return RetVal;
        }

        /// <summary>
        /// Single-id form: only a positive id above LastId is changed, and non-numeric text is
        /// returned unchanged. There is no -2 case, so a removed id becomes RefId when positive,
        /// else LastId. Example: 9 with removed {7, 8} and LastId 5 becomes 7.
        /// </summary>
        private bool UpdateId(String OrigValue, IEnumerable<int> RemovedIds, int LastId, int RefId, out string NewValue)
        {
            bool RetVal = false;

            int nid = -1;
            if (Int32.TryParse(OrigValue, out nid) && (nid > LastId) && (nid > 0))
            {
                // is the id to be removed?
                if (RemovedIds.Contains(nid))
                {
                    // if it is to be removed, replaced with the RefId (or LastId if RefId is 0)
                    nid = (RefId > 0) ? RefId : LastId;
                }
                else
                {
                    // if it is not to be removed, adjust the value by the number of ids that will be removed
                    nid = nid - RemovedIds.Count();
                }

                RetVal = true;
            }

            NewValue = RetVal ? nid.ToString() : OrigValue;

            return RetVal;
        }

        /// <summary>
        /// Rewrites every point reference inside a text value. Example: \\PT(12).X with removed
        /// {10, 11} and LastPointId 9 becomes \\PT(10).X, and a reference to 10 itself becomes
        /// RefId if positive, else 9. References at or below LastPointId are untouched, and a
        /// result of 0 or less leaves the match as it was.
        /// </summary>
        private bool UpdatePointRefField(String OrigValue, IEnumerable<int> RemovedPointIds, int LastPointId, int RefId, out string NewValue)
        {
            // build RegEx for pt ref fields:
            //  \\pt\(([0-9]+)\).
            if (_PtRefRegex == null)
            {
                _PtRefRegex = new Regex(_PtRefRegexPattern);
            }

            if (_NumericPartRegex == null)
            {
                _NumericPartRegex = new Regex(_NumericPartRegexPattern);
            }

            StringBuilder sb = new StringBuilder(OrigValue);
            bool retVal = false;
            try
            {
                if (!string.IsNullOrWhiteSpace(OrigValue))
                {
                    // Matches are rewritten last first; the reason is given where the replacement
                    // happens.
                    MatchCollection mc = _PtRefRegex.Matches(OrigValue);
                    if (mc.Count > 0)
                    {
                        foreach (Match m in mc.Cast<Match>().Reverse())
                        {
                            int pid = -1;
                            string pidList = m.Value;
                            string numericPart = _NumericPartRegex.Match(pidList).Value;

                            if (Int32.TryParse(numericPart, out pid) && (pid > LastPointId))
                            {
                                // is the id to be removed?
                                if (RemovedPointIds.Contains(pid))
                                {
                                    // if it is to be removed, replaced with the RefId (or LastId if RefId is 0)
                                    pid = (RefId > 0) ? RefId : LastPointId;
                                }
                                else
                                {
                                    // if it is not to be removed, adjust the value by the number of ids that will be removed
                                    pid = pid - RemovedPointIds.Count();
                                }
                                if (pid > 0)
                                {
                                    pidList = pidList.Replace(numericPart, pid.ToString());
                                    // The replace is limited to the match's index and length.
                                    // The matches are taken last first, so a digit-count change
                                    // such as 10 to 9 moves no match still to be replaced.
                                    sb.Replace(m.Value, pidList, m.Index, m.Length);
                                    retVal = true;
                                }
                            }
                        }
                    }
                }
            }
            finally
            {
                // Assigned in finally so the out value is set even if the regex work throws; it
                // equals the input when nothing matched or changed.
                NewValue = sb.ToString();
                sb.Length = 0;
                sb = null;
            }

            return retVal;
        }

        /// <summary>
        /// Insertion counterpart: every reference above LastPointId is raised by NumIdsAdded, e.g.
        /// \\pt(7). with 3 added after point 5 becomes \\pt(10).; references at or below the
        /// baseline stay.
        /// </summary>
        private bool UpdatePointRefField(String OrigValue, int NumIdsAdded, int LastPointId, out string NewValue)
        {
            // build RegEx for pt ref fields:
            //  \\pt\(([0-9]+)\).
            if (_PtRefRegex == null)
            {
                _PtRefRegex = new Regex(_PtRefRegexPattern);
            };

            if (_NumericPartRegex == null)
            {
                _NumericPartRegex = new Regex(_NumericPartRegexPattern);
            };

            StringBuilder sb = new StringBuilder(OrigValue);
            bool retVal = false;
            try
            {
                if (!string.IsNullOrWhiteSpace(OrigValue))
                {
                    MatchCollection mc = _PtRefRegex.Matches(OrigValue);
                    if (mc.Count > 0)
                    {
                        // Taken in reverse for the same reason as in the removal overload, so
                        // earlier match indexes stay valid when a later number changes length.
                        foreach (Match m in mc.Cast<Match>().Reverse())
                        {
                            int pid = -1;
                            string pidList = m.Value;
                            string numericPart = _NumericPartRegex.Match(pidList).Value;

                            if (Int32.TryParse(numericPart, out pid) && (pid > LastPointId))
                            {
                                // adjust the value by the number of ids that will be added
                                pid = pid + NumIdsAdded;
                                if (pid > 0)
                                {
                                    pidList = pidList.Replace(numericPart, pid.ToString());
                                    sb.Replace(m.Value, pidList, m.Index, m.Length);
                                    retVal = true;
                                }
                            }
                        }
                    }
                }
            }
            finally
            {
                NewValue = sb.ToString();
                sb.Length = 0;
                sb = null;
            }

            return retVal;
        }

        /// <summary>
        /// Insertion counterpart for id lists: ids above LastId are raised by NumIdsAdded, e.g. "2,
        /// 6" with 3 added after 4 gives "2, 9"; other ids keep their value.
        /// </summary>
        private bool UpdateIdList(String OrigValue, int NumIdsAdded, int LastId, out string NewValue)
        {
            bool RetVal = false;
            var ids = OrigValue.Split(',').Select(s => s.Trim()).Select(s => Int32.Parse(s)).ToList();
            var retVal = new StringBuilder();
            for (int i = 0; i < ids.Count(); i++)
            {
                if (ids[i] > LastId)
                {
                    // adjust the id by the number added
                    ids[i] = ids[i] + NumIdsAdded;
                    RetVal = true;
                }

                if (i > 0) { retVal = retVal.Append(", "); }
                retVal = retVal.Append(ids[i].ToString());
            }

            NewValue = RetVal ? retVal.ToString() : OrigValue;
            retVal.Length = 0;
            retVal = null;
            return RetVal;
        }

        /// <summary>
        /// Raises a single positive id above LastId by NumIdsAdded; lower ids and non-numeric text
        /// are returned unchanged.
        /// </summary>
        private bool UpdateId(String OrigValue, int NumIdsAdded, int LastId, out string NewValue)
        {
            bool RetVal = false;

            int nid = -1;
            if (Int32.TryParse(OrigValue, out nid) && (nid > LastId) && (nid > 0))
            {
                nid = nid + NumIdsAdded;
                RetVal = true;
            }

            NewValue = RetVal ? nid.ToString() : OrigValue;

            return RetVal;
        }

        /// <summary>
        /// Updates references to point identifiers that will be removed.
        /// </summary>
        /// <param name="Component">The GsaGeometry element whose references are updated</param>
        /// <param name="RemovedPointIds">The point ids that were removed with the removed component.</param>
        /// <param name="RemovedLinkIds">The link ids that were removed with the removed component.</param>
        /// <param name="RemovedShapeIds">The shape ids that were removed with the removed component.</param>
        /// <param name="LastPointId">The last point identifier for the geometry element that will remain in the
        /// subassembly.  Zero if that is to be no point identifiers that remain in the geometry.</param>
        /// <param name="LastLinkId">The last link identifier for the geometry element that will remain in the
        /// subassembly.  Zero if that is to be no link identifiers that remain in the geometry.</param>
        /// <param name="LastShapeId">The last shape identifier for the geometry element that will remain in the
        /// subassembly.  Zero if that is to be no shape identifiers that remain in the geometry.</param>
        /// <param name="PntRef">The point referenced by the removed component; references to removed points
        /// are replaced with it when it is greater than zero.</param>
        public void UpdateComponentIds(GsaGeometryBase Component, IEnumerable<int> RemovedPointIds, IEnumerable<int> RemovedLinkIds, IEnumerable<int> RemovedShapeIds, int LastPointId, int LastLinkId, int LastShapeId, int PntRef)
        {
            // updates values for all known/possible references
            UpdateLabelPropertiesIds(Component.GeometryId, -1 * RemovedPointIds.Count(), -1 * RemovedLinkIds.Count(), -1 * RemovedShapeIds.Count(), LastPointId, LastLinkId, LastShapeId);

            // Every public property carrying a ParamAttribute is read by reflection and tested in
            // a fixed order: text with a point reference first, then single and list point, link
            // and shape ids, then conditions and RPN stacks. Only the first branch that fits
            // applies to a property.
            foreach (PropertyInfo pi in Component.GetType().GetProperties())
            {
                // Inherited attributes count too; only the first ParamAttribute found decides
                // which branch applies.
                System.Attribute[] pAtts = pi.GetCustomAttributes(typeof(ParamAttribute), true).Cast<System.Attribute>().ToArray();
                if ((pAtts != null) && (pAtts.Count() > 0))
                {
                    ParamAttribute pAtt = pAtts.First() as ParamAttribute;
                    try
                    {
                        // An exception from reading, parsing or writing is swallowed, so that
                        // property keeps its value and the walk moves on to the next one.
                        object val = pi.GetValue(Component, null);
                        if (val != null)
                        {
                            string strVal = val.ToString();

                            // The uppercase test finds \\pt( in any case before the typed
                            // branches, so an id property holding a reference text is handled as
                            // text.
                            if (strVal.ToUpper().Contains(@"\\PT("))
                            {
                                if (UpdatePointRefField(strVal, RemovedPointIds, LastPointId, PntRef, out strVal))
                                {
                                    pi.SetValue(Component, strVal, null);
                                }
                            }
                            else if (pAtt.IsPointId())
                            {
                                if (UpdateId(strVal, RemovedPointIds, LastPointId, PntRef, out strVal))
                                {
                                    pi.SetValue(Component, strVal, null);
                                }
                            }
                            else if (pAtt.IsPointIdList())
                            {
                                if (UpdateIdList(strVal, RemovedPointIds, LastPointId, PntRef, out strVal))
                                {
                                    pi.SetValue(Component, strVal, null);
                                }
                            }
                            else if (pAtt.IsLinkId())
                            {
                                // LastLinkId is passed as the replacement too, so a removed link
                                // id collapses onto the last surviving link.
                                if (UpdateId(strVal, RemovedLinkIds, LastLinkId, LastLinkId, out strVal))
                                {
                                    pi.SetValue(Component, strVal, null);
                                }
                            }
                            else if (pAtt.IsLinkIdList())
                            {
                                // -2 makes removed entries in a link list become -1 instead of
                                // another link id.
                                if (UpdateIdList(strVal, RemovedLinkIds, LastLinkId, -2, out strVal))
                                {
                                    pi.SetValue(Component, strVal, null);
                                }
                            }
                            else if (pAtt.IsShapeId())
                            {
                                // Shape ids follow the single link rule: a removed shape becomes
                                // LastShapeId.
                                if (UpdateId(strVal, RemovedShapeIds, LastShapeId, LastShapeId, out strVal))
                                {
                                    pi.SetValue(Component, strVal, null);
                                }
                            }
                            else if (pAtt.IsCondition())
                            {
                                // A condition property may hold one ComplexCondition or a sequence
                                // of them; both forms are turned into a sequence before the walk.
                                IEnumerable<ComplexCondition> ccArr = null;
                                ComplexCondition cc = val as ComplexCondition;
                                if (cc != null)
                                {
                                    ccArr = new ComplexCondition[] { cc };
                                }
                                else
                                {
                                    ccArr = val as IEnumerable<ComplexCondition>;
                                }

                                if (ccArr != null && ccArr.Count() > 0)
                                {
                                    foreach (ComplexCondition item in ccArr)
                                    {
                                        foreach (Condition cond in item.Conditions.Where(c => c != null))
                                        {
                                            // Value0 and Value1 are checked separately, and null
                                            // conditions are skipped by the filter above.
                                            if (cond.Value0.ToUpper().Contains(@"\\PT("))
                                            {
                                                strVal = cond.Value0;
                                                if (UpdatePointRefField(strVal, RemovedPointIds, LastPointId, PntRef, out strVal))
                                                {
                                                    cond.Value0 = strVal;
                                                }
                                            }
                                            if (cond.Value1.ToUpper().Contains(@"\\PT("))
                                            {
                                                strVal = cond.Value1;
                                                if (UpdatePointRefField(strVal, RemovedPointIds, LastPointId, PntRef, out strVal))
                                                {
                                                    cond.Value1 = strVal;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            else if (pAtt.IsRpnStack())
                            {
                                // handle possible point ref in RPN exprs
                                RpnStack rpnStack = val as RpnStack;
                                if (val != null)
                                {
                                    // Only Reference operations can carry point references; the
                                    // stack is copied to an array before filtering, and the
                                    // references are changed in place through Value.
                                    IEnumerable<BelviRen.RpnCalc.Operations.Reference> refs = rpnStack.StackElements
                                                                                                        .ToArray()
                                                                                                        .Select(item => item as RpnCalc.Operations.Reference)
                                                                                                        .Where(item => item != null);
                                    if (refs != null && refs.Count() > 0)
                                    {
                                        foreach (var refval in refs)
                                        {
                                            if (refval.Value.ToUpper().Contains(@"\\PT("))
                                            {
                                                strVal = refval.Value;
                                                if (UpdatePointRefField(strVal, RemovedPointIds, LastPointId, PntRef, out strVal))
                                                {
                                                    refval.Value = strVal;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // ignore
                    }
                }
            }

            // Case components and their subclasses also carry a PointIdSeed; it is shifted like a
            // point id and, when the result parses to a non-zero id, passed to SetMyPointIds.
            if ((Component is Case) || (Component.GetType().IsSubclassOf(typeof(Case))))
            {
                string pid = string.Empty;
                if (UpdateId(((Component as BelviRen.GsaGeometry.Logical.Case).PointIdSeed).ToString(), RemovedPointIds, LastPointId, PntRef, out pid))
                {
                    int Pid = 0;
                    if (Int32.TryParse(pid, out Pid) && Pid != 0)
                    {
                        Component.SetMyPointIds(Pid);
                    }
                }
            }
        }

        /// <summary>
        /// Updates references to point identifiers shifted by an inserted component.
        /// </summary>
        /// <param name="Component">The GsaGeometry element whose references are updated</param>
        /// <param name="NumPtsAdded">The number of points that were added with the inserted component.</param>
        /// <param name="NumLinksAdded">The number of links that were added with the inserted component.</param>
        /// <param name="NumShapesAdded">The number of shapes that were added with the inserted component.</param>
        /// <param name="LastPointId">The last point id before the inserted component.</param>
        /// <param name="LastLinkId">The last link id before the inserted component.</param>
        /// <param name="LastShapeId">The last shape id before the inserted component.</param>
        public void UpdateComponentIds(GsaGeometryBase Component, int NumPtsAdded, int NumLinksAdded, int NumShapesAdded, int LastPointId, int LastLinkId, int LastShapeId)
        {
            // updates values for all known/possible references
            UpdateLabelPropertiesIds(Component.GeometryId, NumPtsAdded, NumLinksAdded, NumShapesAdded, LastPointId, LastLinkId, LastShapeId);
            // The component's own ids are offset before its properties that refer to ids above the
            // baselines are rewritten.
            Component.OffsetPointIds(NumPtsAdded, LastPointId);
            Component.OffsetLinkIds(NumLinksAdded, LastLinkId);
            Component.OffsetShapeIds(NumShapesAdded, LastShapeId);
            // Same reflection walk as the removal overload, but RPN stacks are tested first here,
            // and read-only single ids are skipped while id lists are always shifted.
            foreach (PropertyInfo pi in Component.GetType().GetProperties())
            {
                System.Attribute[] pAtts = pi.GetCustomAttributes(typeof(ParamAttribute), true).Cast<System.Attribute>().ToArray();
                if ((pAtts != null) && (pAtts.Count() > 0))
                {
                    ParamAttribute pAtt = pAtts.First() as ParamAttribute;
                    try
                    {
                        object val = pi.GetValue(Component, null);
                        if (val != null)
                        {
                            string strVal = val.ToString();
                            if (pAtt.IsRpnStack())
                            {
                                // handle possible point ref in RPN exprs
                                RpnStack rpnStack = val as RpnStack;
                                if (val != null)
                                {
                                    IEnumerable<BelviRen.RpnCalc.Operations.Reference> refs = rpnStack.StackElements
                                                                                                        .ToArray()
                                                                                                        .Select(item => item as RpnCalc.Operations.Reference)
                                                                                                        .Where(item => item != null);
                                    if (refs != null && refs.Count() > 0)
                                    {
                                        foreach (var refval in refs)
                                        {
                                            if (refval.Value.ToUpper().Contains(@"\\PT("))
                                            {
                                                strVal = refval.Value;
                                                if (UpdatePointRefField(strVal, NumPtsAdded, LastPointId, out strVal))
                                                {
                                                    refval.Value = strVal;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            else if (strVal.ToUpper().Contains(@"\\PT("))
                            {
                                if (UpdatePointRefField(strVal, NumPtsAdded, LastPointId, out strVal))
                                {
                                    pi.SetValue(Component, strVal, null);
                                }
                            }
                            else if (pAtt.IsPointId())
                            {
                                // Read-only single id properties are not written back.
                                if (!pAtt.IsReadOnly() && UpdateId(strVal, NumPtsAdded, LastPointId, out strVal))
                                {
                                    pi.SetValue(Component, strVal, null);
                                }
                            }
                            else if (pAtt.IsPointIdList())
                            {
                                if (UpdateIdList(strVal, NumPtsAdded, LastPointId, out strVal))
                                {
                                    pi.SetValue(Component, strVal, null);
                                }
                            }
                            else if (pAtt.IsLinkId())
                            {
                                if (!pAtt.IsReadOnly() && UpdateId(strVal, NumLinksAdded, LastLinkId, out strVal))
                                {
                                    pi.SetValue(Component, strVal, null);
                                }
                            }
                            else if (pAtt.IsLinkIdList())
                            {
                                if (UpdateIdList(strVal, NumLinksAdded, LastLinkId, out strVal))
                                {
                                    pi.SetValue(Component, strVal, null);
                                }
                            }
                            else if (pAtt.IsShapeId())
                            {
                                if (!pAtt.IsReadOnly() && UpdateId(strVal, NumShapesAdded, LastShapeId, out strVal))
                                {
                                    pi.SetValue(Component, strVal, null);
                                }
                            }
                            else if (pAtt.IsCondition())
                            {
                                IEnumerable<ComplexCondition> ccArr = null;
                                ComplexCondition cc = val as ComplexCondition;
                                if (cc != null)
                                {
                                    ccArr = new ComplexCondition[] { cc };
                                }
                                else
                                {
                                    ccArr = val as IEnumerable<ComplexCondition>;
                                }

                                if (ccArr != null && ccArr.Count() > 0)
                                {
                                    foreach (ComplexCondition item in ccArr)
                                    {
                                        foreach (Condition cond in item.Conditions.Where(c => c != null))
                                        {
                                            if (cond.Value0.ToUpper().Contains(@"\\PT("))
                                            {
                                                strVal = cond.Value0;
                                                if (UpdatePointRefField(strVal, NumPtsAdded, LastPointId, out strVal))
                                                {
                                                    cond.Value0 = strVal;
                                                }
                                            }
                                            if (cond.Value1.ToUpper().Contains(@"\\PT("))
                                            {
                                                strVal = cond.Value1;
                                                if (UpdatePointRefField(strVal, NumPtsAdded, LastPointId, out strVal))
                                                {
                                                    cond.Value1 = strVal;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // ignore
                    }
                }
            }
        }

        /// <summary>
        /// Shifts every point, link and shape label of GeometryId by the given counts, negative
        /// when removing. Example: removing 2 points moves a label on point 9 to 7. All labels of
        /// that component shift, whatever their id.
        /// </summary>
        public void UpdateLabelPropertiesIds(int GeometryId, int NumPtsAdded, int NumLinksAdded, int NumShapesAdded, int LastPointId, int LastLinkId, int LastShapeId)
        {
            // condense persistent label id's
            if (NumPtsAdded != 0)
            {
                IEnumerable<PersistentLabelProperties> lbls = PersistentLabelProperties.GetPointLabels(GeometryId);
                // ToArray takes the labels before their ids change, so the loop does not depend on
                // the lookup seeing updated values.
                foreach (PersistentLabelProperties lbl in lbls.ToArray())
                {
                    lbl.SrcElementId = lbl.SrcElementId + NumPtsAdded;
                }
            }

            if (NumLinksAdded != 0)
            {
                IEnumerable<PersistentLabelProperties> lbls = PersistentLabelProperties.GetLinkLabels(GeometryId);
                foreach (PersistentLabelProperties lbl in lbls.ToArray())
                {
                    lbl.SrcElementId = lbl.SrcElementId + NumLinksAdded;
                }
            }

            if (NumShapesAdded != 0)
            {
                IEnumerable<PersistentLabelProperties> lbls = PersistentLabelProperties.GetShapeLabels(GeometryId);
                foreach (PersistentLabelProperties lbl in lbls.ToArray())
                {
                    lbl.SrcElementId = lbl.SrcElementId + NumShapesAdded;
                }
            }
        }

        /// <summary>
        /// Places Component before the one with InsertAtGeometryId and renumbers the rest; an id
        /// that matches nothing appends it with the last id plus one.
        /// </summary>
        public void InsertComponent(GsaGeometryBase Component, Int32 InsertAtGeometryId)
        {
            Component.SetParentSubassembly(this);
            GsaGeometryBase GeomAt = GeometryList.GetItem(InsertAtGeometryId);
            int GeomAtIndex = (GeomAt == null) ? -1 : GeometryList.GetItemsSource().IndexOf(GeomAt);
            if (GeomAtIndex == -1)
            {
                // Appending reads the last item, so the list must already hold a component; Last
                // throws on an empty list.
                Component.GeometryId = GeometryList.GetItemsSource().Last().GeometryId + 1;

                GeometryList.GetItemsSource().Add(Component);
            }
            else
            {
                int NumPtsAdded = 0;
                int NumLinksAdded = 0;
                int NumShapesAdded = 0;

                // Counts of the new component's own ids give the shift for every later id; a null
                // id list counts as 0.
                IEnumerable<string> NewIds = Component.GetMyPointIds();
                if (NewIds != null)
                {
                    NumPtsAdded = NewIds.Count();

                }
                NewIds = null;
                NewIds = Component.GetMyLinkIds();
                if (NewIds != null)
                {
                    NumLinksAdded = NewIds.Count();
                }
                NewIds = null;
                NewIds = Component.GetMyShapeIds();
                if (NewIds != null)
                {
                    NumShapesAdded = NewIds.Count();
                }
                NewIds = null;

                List<int> lastIdBaselinePointIds = new List<int>();
                List<int> lastIdBaselineLinkIds = new List<int>();
                List<int> lastIdBaselineShapeIds = new List<int>();

                // What are the new last point, link, & shape ids?
                // start with the geometry component before which the new component will be INSERTED
                int LastPointId = 0;
                int LastLinkId = 0;
                int LastShapeId = 0;

                // Baselines come from components before the insertion point, and ids above them
                // move up. Example: inserting a 2-point component after a baseline of 4 turns a
                // later reference to 5 into 7.
                foreach (var geom in GeometryListField.Items.Where(gc => gc.GeometryId < InsertAtGeometryId))
                {
                    // build last id'd that will remain in the resulting subassembly
                    lastIdBaselinePointIds.AddRange(geom.GetMyPointIds().Select(s => int.Parse(s)));
                    lastIdBaselineLinkIds.AddRange(geom.GetMyLinkIds().Select(s => int.Parse(s)));
                    lastIdBaselineShapeIds.AddRange(geom.GetMyShapeIds().Select(s => int.Parse(s)));
                }

                if (lastIdBaselinePointIds.Count() > 0) { LastPointId = lastIdBaselinePointIds.Last(); }
                if (lastIdBaselineLinkIds.Count() > 0) { LastLinkId = lastIdBaselineLinkIds.Last(); }
                if (lastIdBaselineShapeIds.Count() > 0) { LastShapeId = lastIdBaselineShapeIds.Last(); }

                // -1 keeps the new component out of the renumber query below, which selects ids at
                // or above InsertAtGeometryId.
                Component.GeometryId = -1;
                GeometryList.GetItemsSource().Insert(GeomAtIndex, Component);

                // Lazy query evaluated inside the loop; each component is tested before its own id
                // is raised, and each is visited once.
                var remain = GeometryListField.GetItemsSource().Where(g => g.GeometryId >= InsertAtGeometryId);
                foreach (GsaGeometryBase geom in remain)
                {
                    // Ids are shifted while the component still has its old GeometryId, since its
                    // labels are looked up by it; ShiftGeometryIds moves the label geometry ids
                    // after the loop.
                    UpdateComponentIds(geom, NumPtsAdded, NumLinksAdded, NumShapesAdded, LastPointId, LastLinkId, LastShapeId);
                    geom.GeometryId = geom.GeometryId + 1;
                }

                // adjust persisten label index info as necessary
                PersistentLabelProperties.ShiftGeometryIds(InsertAtGeometryId, 1);

                // The freed id is taken only after the shift, e.g. inserting at 2 moves 2 and 3 to
                // 3 and 4 and the new component becomes 2.
                Component.GeometryId = InsertAtGeometryId;
            }
        }

        /// <summary>
        /// Internal variables use the \\UV prefix and external parameters \\XP, chosen in
        /// UpdateParamOrVarRef by the IsInternal flag.
        /// </summary>
        private void UpdateInternalVariableRef(PropertyInfo pi, object obj, IEnumerable<ParameterBase> ItemsToUpdate, IEnumerable<ParameterBase> RemovedVars)
        {
            UpdateParamOrVarRef(pi, obj, ItemsToUpdate, true, RemovedVars);
        }

        private void UpdateExternalParamRef(PropertyInfo pi, object obj, IEnumerable<ParameterBase> ItemsToUpdate, IEnumerable<ParameterBase> RemovedParams)
        {
            UpdateParamOrVarRef(pi, obj, ItemsToUpdate, false, RemovedParams);
        }

        /// <summary>
        /// Renames a reference such as \\UVold to \\UVnew for the first renamed item ValidateName
        /// finds, then deletes the reference of the first removed item found. Removed items still
        /// flagged for update are matched by original name, others by current name. String.Replace
        /// changes every occurrence, and nothing happens unless the value contains a backslash.
        /// </summary>
        private void UpdateParamOrVarRef(PropertyInfo pi, object obj, IEnumerable<ParameterBase> ItemsToUpdate, Boolean IsInternal, IEnumerable<ParameterBase> RemovedItems)
        {
            if (((ItemsToUpdate != null) && (ItemsToUpdate.Count() > 0)) ||
                    ((RemovedItems != null) && (RemovedItems.Count() > 0)))
            {
                string currentValue = pi.GetValue(obj, null).ToString();
                if (currentValue.Trim() != String.Empty && (currentValue.Contains(@"\\")))
                {
                    IEnumerable<ParameterBase> items = null;

                    string prefix = IsInternal ? @"\\UV" : @"\\XP";

                    items = ItemsToUpdate.Where(item => ValidateName(prefix, item.GetOriginalName(false), currentValue));

                    if (items != null && items.Count() > 0 && items.First().GetOriginalName(false).Trim() != String.Empty)
                    {
                        // Only the first matching item is renamed in one call.
                        pi.SetValue(obj, currentValue.Replace(prefix + items.First().GetOriginalName(false), prefix + items.First().Name), null);
                    }
                    items = null;

                    if (RemovedItems != null && (RemovedItems.Count() > 0))
                    {
                        items = RemovedItems.Where(
                            item => item.UpdateRequired() ? ValidateName(prefix, item.GetOriginalName(false), currentValue)
                            : ValidateName(prefix, item.Name, currentValue));

                        if (items != null && items.Count() > 0)
                        {
                            String x = items.First().UpdateRequired() ? prefix + items.First().GetOriginalName(false) : prefix + items.First().Name;
                            // An empty name would leave x as the bare prefix; replacing that would
                            // strip the prefix from every reference of this kind, so the case is
                            // skipped.
                            if (x != prefix)
                            {
                                pi.SetValue(obj, currentValue.Replace(x, String.Empty), null);
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// For properties that hold a name itself: a value exactly equal to an original name is
        /// renamed, and a value whose first '['-separated chunk ends with a removed name has that
        /// name deleted.
        /// </summary>
        private void UpdateParamOrVarName(PropertyInfo pi, object obj, IEnumerable<ParameterBase> ItemsToUpdate, IEnumerable<ParameterBase> RemovedItems)
        {
            if (((ItemsToUpdate != null) && (ItemsToUpdate.Count() > 0)) ||
                    ((RemovedItems != null) && (RemovedItems.Count() > 0)))
            {
                string currentValue;
                IEnumerable<ParameterBase> items = null;

                currentValue = pi.GetValue(obj, null).ToString();
                if (currentValue.Trim() != String.Empty)
                {
                    items = ItemsToUpdate.Where(item => ((item.GetOriginalName(false)) == currentValue));
                    if (items != null && items.Count() > 0 && items.First().GetOriginalName(false).Trim() != String.Empty)
                    {
                        pi.SetValue(obj, currentValue.Replace(items.First().GetOriginalName(false), items.First().Name), null);
                    }
                    items = null;
                    if (RemovedItems != null && (RemovedItems.Count() > 0))
                    {
                        items = RemovedItems.Where(
                            item => item.UpdateRequired() ? ValidateName(string.Empty, item.GetOriginalName(false), currentValue)
                            : ValidateName(string.Empty, item.Name, currentValue));
                        if (items != null && items.Count() > 0)
                        {
                            String x = items.First().UpdateRequired() ? items.First().GetOriginalName(false) : items.First().Name;
                            // Skipping an empty name avoids String.Replace with an empty search
                            // string, which throws.
                            if (x != string.Empty)
                            {
                                pi.SetValue(obj, currentValue.Replace(x, String.Empty), null);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Splits on '[' and tests only the first chunk containing the prefix. Example: a[\\UVWidth
        /// with prefix \\UV and name Width gives chunks a and \\UVWidth, so the result is true;
        /// \\UVMaxWidth does not match Width because the prefix is part of the suffix test. With an
        /// empty prefix the first chunk is tested.
        /// </summary>
        private Boolean ValidateName(string prefix, String OldName, String RefString)
        {
            String[] Names = RefString.Split('[').Where(s => s.Contains(prefix)).ToArray();
            return ((Names.Count() != 0) && (Names.First().EndsWith(prefix + OldName)));
        }

        /// <summary>
        /// Adds the specified geometry element to the subassembly's VirtualGeomElements collection.
        /// </summary>
        /// <param name="geom">GsaGeometry element to add to the subassembly's VirtualGeomElements collection.</param>
        public void AddVirtualGeomElement(GsaGeometryBase geom)
        {
            // Virtual elements are kept out of GeometryList but are still visited when parameter
            // and variable names are updated.
            _VirtualGeomElements.Add(geom);
        }
        /// <summary>
        /// Removes the geometry element from the subassembly's VirtualGeomElements collection.
        /// </summary>
        /// <param name="geom">GsaGeometry element to remove from the subassembly's VirtualGeomElements collection.</param>
        public void RemoveVirtualGeomElement(GsaGeometryBase geom)
        {
            if (_VirtualGeomElements.Contains(geom))
            {
                _VirtualGeomElements.Remove(geom);
            }
        }
        /// <summary>
        /// Empty's the VirtualGeomElements collection.
        /// </summary>
        public void ClearVirtualGeomElements()
        {
            _VirtualGeomElements.Clear();
        }

        /// <summary>
        /// Parameters and variables reporting UpdateRequired are the renamed ones; the component
        /// walk runs only if something was renamed or removed. Each reflected property is handled
        /// by its ParamAttribute type: name properties, conditions, RPN stacks, or plain values
        /// that allow \\UV or \\XP references.
        /// </summary>
        public void UpdateParameterAndVariableNames(IEnumerable<ParameterBase> RemovedParams, IEnumerable<ParameterBase> RemovedVars)
        {
            // Lazy queries, evaluated again at each Count and loop, so they reflect the update
            // flags at that moment.
            IEnumerable<ParameterBase> dirtyVars = InternalParametersField.GetItemsSource().Where(item => item.UpdateRequired());
            IEnumerable<ParameterBase> dirtyParams = ExternalParametersField.GetItemsSource().Where(item => item.UpdateRequired());

            if (((dirtyVars != null) && (dirtyVars.Count() > 0)) ||
                ((dirtyParams != null) && (dirtyParams.Count() > 0)) ||
                ((RemovedVars != null) && (RemovedVars.Count() > 0)) ||
                ((RemovedParams != null) && (RemovedParams.Count() > 0)))
            {
                // loop over each geometry object, find the properties with ParamAttributes (metadata control)
                foreach (GsaGeometryBase gComp in GeometryList.GetItemsSource().Union(_VirtualGeomElements))
                {
                    foreach (PropertyInfo pi in gComp.GetType().GetProperties())
                    {
                        IEnumerable<ParamAttribute> pAtts = pi.GetCustomAttributes(typeof(ParamAttribute), true).Cast<ParamAttribute>();
                        if (pAtts.Count() > 0)  // have param atts
                        {
                            // ok, if there's a paramAttribute for ParamName or VarName, we'll update all references in the other props
                            //  within the same object, otherwise we update the other props specific for what's ok in the source prop
                            //  if !param and !var then it's nothing so only internal, only ext or neither
                            if (pAtts.Where(a => a.ParamType == ParamAttribute.ParamTypeEnum.VarName).Count() > 0)
                            {
                                UpdateParamOrVarName(pi, gComp, dirtyVars, RemovedVars);
                            }
                            else if (pAtts.Where(a => a.ParamType == ParamAttribute.ParamTypeEnum.ParamName).Count() > 0)
                            {
                                UpdateParamOrVarName(pi, gComp, dirtyParams, RemovedParams);
                            }
                            else if (pAtts.Where(a => a.ParamType == ParamAttribute.ParamTypeEnum.Condition).Count() > 0)
                            {
                                //Condition first
                                object val = pi.GetValue(gComp, null);
                                ComplexCondition[] ccArr = null;
                                // An array holds several conditions; otherwise the value is taken
                                // as a single ComplexCondition, and nulls in either form are
                                // skipped.
                                if (val.GetType().IsArray)
                                {
                                    ccArr = val as ComplexCondition[];
                                }
                                else
                                {
                                    ccArr = new ComplexCondition[] { val as BelviRen.GsaGeometry.ComplexCondition };
                                }
                                if (ccArr != null)
                                {
                                    foreach (ComplexCondition item in ccArr.Where(ccItem => ccItem != null))
                                    {
                                        if (item.GetConditionsSource() != null && item.GetConditionsSource().Count() > 0)
                                        {
                                            foreach (Condition cond in item.GetConditionsSource())
                                            {
                                                // Value0 and Value1 are found by name and each goes
                                                // through both the variable and the parameter pass.
                                                PropertyInfo pi0 = cond.GetType().GetProperty("Value0");
                                                PropertyInfo pi1 = cond.GetType().GetProperty("Value1");

                                                UpdateInternalVariableRef(pi0, cond, dirtyVars, RemovedVars);
                                                UpdateExternalParamRef(pi0, cond, dirtyParams, RemovedParams);

                                                UpdateInternalVariableRef(pi1, cond, dirtyVars, RemovedVars);
                                                UpdateExternalParamRef(pi1, cond, dirtyParams, RemovedParams);
                                            }
                                        }
                                    }
                                }
                            }
                            else if (pAtts.Where(a => a.ParamType == ParamAttribute.ParamTypeEnum.RpnStack).Count() > 0)
                            {
                                //RpnOperationBase
                                RpnStack rpnStack = pi.GetValue(gComp, null) as RpnStack;
                                if (rpnStack != null && rpnStack.GetStack().Count() > 0)
                                {
                                    // Three passes: operations that may reference a variable or
                                    // parameter get prefix-based rewrites, while operations whose
                                    // Value is a bare parameter or variable name get whole-name
                                    // rewrites.
                                    foreach (RpnOperationBase rpnOp in rpnStack.StackElements.Where(op => op.CanRefVarOrParam()))
                                    {
                                        PropertyInfo pi0 = rpnOp.GetType().GetProperty("Value");
                                        UpdateInternalVariableRef(pi0, rpnOp, dirtyVars, RemovedVars);
                                        UpdateExternalParamRef(pi0, rpnOp, dirtyParams, RemovedParams);
                                    }
                                    foreach (RpnOperationBase rpnOp in rpnStack.StackElements.Where(op => op.ValueIsParamName()))
                                    {
                                        PropertyInfo pi0 = rpnOp.GetType().GetProperty("Value");
                                        UpdateParamOrVarName(pi0, rpnOp, dirtyParams, RemovedParams);
                                    }
                                    foreach (RpnOperationBase rpnOp in rpnStack.StackElements.Where(op => op.ValueIsVarName()))
                                    {
                                        PropertyInfo pi1 = rpnOp.GetType().GetProperty("Value");
                                        UpdateParamOrVarName(pi1, rpnOp, dirtyVars, RemovedVars);
                                    }
                                }
                            }
                            else
                            {
                                // update internal ref
                                if (pAtts.Where(a => a.AllowInternalVarRef).Count() > 0)
                                {
                                    // A plain property may allow both kinds of reference, so the
                                    // internal and external checks run independently.
                                    UpdateInternalVariableRef(pi, gComp, dirtyVars, RemovedVars);
                                }
                                // update external ref
                                if (pAtts.Where(a => a.AllowExternalParamRef).Count() > 0)
                                {
                                    UpdateExternalParamRef(pi, gComp, dirtyParams, RemovedParams);
                                }
                            }
                        }
                    }
                }
            }

            // now remove dirty flag from all
            List<ParameterBase> pbArr = new List<ParameterBase>();
            if ((dirtyParams != null) && (dirtyParams.Count() > 0))
            {
                pbArr.AddRange(dirtyParams);
            }

            if ((dirtyVars != null) && (dirtyVars.Count() > 0))
            {
                pbArr.AddRange(dirtyVars);
            }

            if (pbArr.Count() > 0)
            {
                foreach (var item in pbArr)
                {
                    string x = item.GetOriginalName(true);
                }
            }
        }

        public void SetIntellassemblyBaselineRecord(BaselineRecord baselineRecord)
        {
            MyBaselineRecord = baselineRecord;
        }

        public BaselineRecord GetIntellassemblyBaselineRecord()
        {
            return MyBaselineRecord;
        }

        /// <summary>
        /// True only when the first component is an IntellassemblyOrigin, as the constructor sets
        /// up when given true.
        /// </summary>
        public bool IsIntellassembly()
        {
            bool retVal = false;
            if (GeometryListField.GetItemsSource().Count() > 0)
            {
                IntellassemblyOrigin geom0 =
                    GeometryListField.GetItemsSource().ElementAt(0) as IntellassemblyOrigin;
                retVal = !(geom0 == null);
            }

            return retVal;
        }

        public bool IsConditional()
        {
            bool retVal = false;
            // A single component never counts; otherwise any ConditionalBase component, at any
            // position, makes the subassembly conditional.
            if (GeometryListField.GetItemsSource().Count() > 1)
            {
                IEnumerable<GsaGeometryBase> gbarr =
                    GeometryListField.GetItemsSource().FindAll(new Predicate<GsaGeometryBase>(
                        gb => ((gb as ConditionalBase) != null)));
                retVal = (gbarr != null && gbarr.Count() > 0);
            }

            return retVal;
        }

        public bool IsConcurrentProcessingEnabled()
        {
            bool retVal = false;
            if (GeometryListField.GetItemsSource().Count() > 0)
            {
                IntellassemblyOrigin geom0 =
                    GeometryListField.GetItemsSource().ElementAt(0) as IntellassemblyOrigin;
                if (geom0 != null)
                {
                    // Case-insensitive test of the first letter, so Yes or y enable it and an
                    // empty value does not.
                    retVal = geom0.UseConcurrentProcessor.ToLower().StartsWith("y");
                }
            }

            return retVal;
        }

        /// <summary>
        /// Returns true if the subassembly contains one or more AutoMultiTarget or AutoTarget
        /// parameters.
        /// </summary>
        /// <returns></returns>
        public bool ContainsAutoTargets()
        {
            // True if either the AutoMultiTarget or the AutoTarget list is non-empty; a null list
            // counts as empty.
            List<ParameterBase> amtpl = ExternalParametersField.GetParameters(SaParamTypeEnum.AutoMultiTarget);
            List<ParameterBase> atpl = ExternalParametersField.GetParameters(SaParamTypeEnum.AutoTarget);

            return ((amtpl != null && amtpl.Count > 0) || (atpl != null && atpl.Count > 0));
        }

        public override string ToString()
        {
            // e.g. Intellassembly: Ramp or Subassembly: Lane.
            return string.Format("{0}: {1}", IsIntellassembly() ? "Intellassembly" : "Subassembly", Name);
        }

        /// <summary>
        /// Clears all dependent path entries.
        /// </summary>
        public void ClearExcludedPaths()
        {
            _DependentPaths.Clear();
        }

        /// <summary>
        /// Rebuilds the point-to-dependents map from the points of geometry 1 and of each component
        /// with conditional branches. Example: point 3 made by geometry 1 is referenced by geometry
        /// 4, which makes point 7, referenced by geometry 6; point 3 then maps to [4, 6].
        /// </summary>
        public void BuildExcludedPaths()
        {
            ClearExcludedPaths();

            foreach (var geom in GeometryList.GetItemsSource().Where(
                g => ((g.GeometryId == 1) || ((g as IHasConditionalBranches) != null))))
            {
                foreach (var ptid in geom.GetMyPointIds().Select(pid => int.Parse(pid)))
                {
                    // Add throws if the same point id appears twice. Each point is traced on its own,
                    // so a branch point reached from geometry 1's trace still gets its own path.
                    _DependentPaths.Add(ptid, null);
                    _DependentPaths[ptid] = TraceGeomIdsForward(null, ptid, geom.GeometryId).ToArray();
                }
            }
        }

        /// <summary>
        /// A component depends on the point if its single RefPoint equals the id or its RefPoint
        /// list contains it; other component kinds never match, and a non-numeric id makes
        /// int.Parse throw.
        /// </summary>
        private bool GeomReferencesPointId(GsaGeometryBase geom, int PointId)
        {
            bool retVal = false;

            IGeomWithRefPt igrp = geom as IGeomWithRefPt;
            if (igrp != null)
            {
                retVal = int.Parse(igrp.RefPoint) == PointId;
            }
            else
            {
                IGeomWithRefPoints igrps = geom as IGeomWithRefPoints;
                if (igrps != null)
                {
                    retVal = igrps.GetMyRefPointIds().Select(pid => int.Parse(pid)).Contains(PointId);
                }
            }

            return retVal;
        }


        /// <summary>
        /// Returns the sorted distinct ids of later components that reference DependencyPointId,
        /// directly or through points those components create.
        /// </summary>
        private List<int> TraceGeomIdsForward(List<int> CompletedPointIds, int DependencyPointId, int DependencyGeomId)
        {
            List<int> arr = new List<int>();

            if (CompletedPointIds == null)
            {
                CompletedPointIds = new List<int>();
            }

            // The completed list is shared across the recursion, which stops repeated visits (each
            // step goes on to later components only, so the trace ends). A point already marked
            // complete yields no paths, so callers must trace before the point is listed as complete.
            if (!CompletedPointIds.Contains(DependencyPointId))
            {
                if (GeometryListField != null)
                {
                    List<GsaGeometryBase> geoms = GeometryListField.GetItemsSource();
                    foreach (var geom in geoms.Where(
                        g => (g.GeometryId > DependencyGeomId) && GeomReferencesPointId(g, DependencyPointId)))
                    {
                            // A component implementing ITerminatesTraceForward is neither listed
                            // nor followed, so the path stops there.
                            if (!(geom is ITerminatesTraceForward))
                            {
                                arr.Add(geom.GeometryId);

                                foreach (var ptid in geom.GetMyPointIds()
                                                                .Select(pid => int.Parse(pid))
                                                                .Where(pid => !CompletedPointIds.Contains(pid)))
                                {
                                    List<int> extArr = TraceGeomIdsForward(CompletedPointIds, ptid, geom.GeometryId);
                                    // Marked complete only after its own trace, since a point
                                    // already complete returns an empty result.
                                    CompletedPointIds.Add(ptid);
                                    if (extArr != null && extArr.Count > 0)
                                    {
                                        arr.AddRange(extArr);
                                    }
                                }
                            }
                    }
                }
            }

            // Distinct and sorted so each stored array runs in ascending geometry order, e.g. [6,
            // 4, 6] becomes [4, 6].
            if (arr.Count > 0)
            {
                arr = arr.Distinct().ToList();
                arr.Sort();
            }

            return arr;
        }

        /// <summary>
        /// Fills a fresh Subassembly for a concurrent call at the given station and tags it with
        /// NewSubassemblyId. Object members such as parameters, the geometry list, the catalog and
        /// dependent paths are assigned as they are, not rebuilt.
        /// </summary>
        public Subassembly CloneForConcurrentInvocation(double station, double side, int NewSubassemblyId)
        {
            // The new instance starts with _UnitsSet false, so the Units assignment below stores
            // units without rescaling.
            Subassembly CloneSa = new Subassembly();
            CloneSa.InvokedConcurrentStation = station;
            CloneSa.InvokedConcurrentSubassemblyId = NewSubassemblyId;

            CloneSa.SubassemblyId = SubassemblyId;
            // The parameter and geometry-list setters call SetParentSubassembly with the clone.
            CloneSa.InternalParameters = InternalParameters;
            CloneSa.ExternalParameters = ExternalParameters;
            CloneSa._DependentPaths = _DependentPaths;
            CloneSa.Units = Units;
            CloneSa.UseAttachmentPoint = UseAttachmentPoint;
            CloneSa.XRecordKeysForRuntimeOnly = XRecordKeysForRuntimeOnly;
            CloneSa.UntranslateOnInvokeVector = UntranslateOnInvokeVector;
            CloneSa.ProductVersion = ProductVersion;
            CloneSa.OriginOffset = OriginOffset;
            CloneSa.NullElementCode = NullElementCode;
            CloneSa.Name = Name;
            // The catalog goes to the field directly, skipping SetCatalog and its unit handling.
            CloneSa.MyCatalog = MyCatalog;
            CloneSa.ModuleId = ModuleId;
            CloneSa.MakeAllPoints = MakeAllPoints;
            CloneSa.LayoutAttachmentPointDeltaOffset = LayoutAttachmentPointDeltaOffset;
            CloneSa.IncludeSideParameter = IncludeSideParameter;
            CloneSa.GeometryList = GeometryList;
            CloneSa.FlowLinkCode = FlowLinkCode;
            CloneSa.PointExtensionLinkCode = PointExtensionLinkCode;
            CloneSa.EnableFastActivate = EnableFastActivate;
            CloneSa.DependentPaths = DependentPaths;
            CloneSa.AttachmentPointCode = AttachmentPointCode;
            CloneSa.ApplyNullifyPathOptimization = ApplyNullifyPathOptimization;

            return CompleteCloneForConcurrentInvocation(CloneSa);
        }

        /// <summary>
        /// Hook that receives the filled-in clone; the base returns it unchanged, and an override
        /// can set further members before returning it.
        /// </summary>
        public virtual Subassembly CompleteCloneForConcurrentInvocation(Subassembly partialClone)
        {
            return partialClone;
        }

        [Ignore]
        public bool JSONDeser_InvokedConcurrentStationIsNaN
        {
            get
            {
                return _JSONDeser_InvokedConcurrentStationIsNaN;
            }
            set
            {
                _JSONDeser_InvokedConcurrentStationIsNaN = value;
            }
        }

        [Ignore]
        public double InvokedConcurrentStation
        {
            get
            {
                return _InvokedConcurrentStation;
            }
            set
            {
                _InvokedConcurrentStation = value;
            }
        }

        public int InvokedConcurrentSubassemblyId
        {
            get
            {
                return _InvokedConcurrentSubassemblyId;
            }
            set
            {
                _InvokedConcurrentSubassemblyId = value;
            }
        }

        #endregion

        #region ITaggedItem Members

        public override bool HasTooltipInfoText()
        {
            return true;
        }

        /// <summary>
        /// Lines are the display name, the description when not blank, counts of components,
        /// parameters and variables, and the unique referenced subassembly names indented under
        /// their count.
        /// </summary>
        public override IEnumerable<string> GetTooltipInfoText()
        {
            List<string> retVal = new List<string>();

            retVal.Add(GetDisplayName());
            // Description must not be null here; both constructors and SetDefaultValues set it to
            // an empty string.
            if (Description.Trim() != string.Empty)
            {
                retVal.Add(string.Format("   {0}:", Properties.Resources.Description));
                retVal.Add(string.Format("      {0}", Description));
            }
            retVal.Add(string.Format("   {0}: {1}", Properties.Resources.GeometryComponents, GeometryList.Items.Count().ToString()));
            retVal.Add(string.Format("   {0}: {1}", Properties.Resources.SubassemblyParameters, ExternalParameters.Items.Count().ToString()));
            retVal.Add(string.Format("   {0}: {1}", Properties.Resources.InternalVariables, InternalParameters.Items.Count().ToString()));

            int ActualCount = 0;

            IEnumerable<string> RefSA = GetReferencedSubassemblyNames(true, out ActualCount);
            if (RefSA != null && RefSA.Count() > 0)
            {
                retVal.Add(string.Format("   {0}: {1}", Properties.Resources.ReferencedSubassemblies, RefSA.Count().ToString()));
                foreach (string refsa in RefSA)
                {
                    retVal.Add(string.Format("      {0}", refsa));
                }
            }


            return retVal;
        }

        /// <summary>
        /// ActualCount counts every invoke component, duplicates included, while the list holds
        /// unique names when Unique is true. Example: invokes of A, B, A give [A, B] with
        /// ActualCount 3, or [A, B, A] when Unique is false.
        /// </summary>
        public IEnumerable<string> GetReferencedSubassemblyNames(bool Unique, out int ActualCount)
        {
            List<string> RetVal = new List<string>();
            ActualCount = 0;
            foreach (InvokeSubassemblyBase isgp in GeometryList.Items
                                                                .Select(item => item as InvokeSubassemblyBase)
                                                                .Where(item => item != null))
            {
                ActualCount = ActualCount + 1;
                if (!Unique || !RetVal.Contains(isgp.SubassemblyName))
                {
                    RetVal.Add(isgp.SubassemblyName);
                }
            }

            return RetVal;
        }

        /// <summary>
        /// Stores the selection for GetSelectedSubEntities and sets IsSelected on every component
        /// by membership, clearing it on those not included.
        /// </summary>
        public void SetSelectedSubEntities(IEnumerable<ITaggedItem> SubEnts)
        {
            _SelSubEnts = SubEnts;

            foreach (GsaGeometryBase geom in GeometryList.Items)
            {
                bool IsSelected = SubEnts.Contains(geom);
                geom.IsSelected = IsSelected;
            }
        }

        public IEnumerable<ITaggedItem> GetSelectedSubEntities()
        {
            return _SelSubEnts;
        }

        #endregion

        #region fastJSON ISerializable Members

        /// <summary>
        /// Puts NaN back if OnBeforeSerialize replaced it, so serializing leaves the in-memory
        /// station as it was.
        /// </summary>
        public void OnAfterSerialize()
        {
            // any post-deserialize code here
            if (_JSONDeser_InvokedConcurrentStationIsNaN)
            {
                InvokedConcurrentStation = double.NaN;
            }
        }

        /// <summary>
        /// Must run before OnAfterSerialize: it records whether the station is NaN, which
        /// OnAfterSerialize needs in order to restore it.
        /// </summary>
        public void OnBeforeSerialize()
        {
            // any pre-deserialize code here
            _JSONDeser_InvokedConcurrentStationIsNaN = double.IsNaN(InvokedConcurrentStation);

            // serializing double.NaN is an issue, so a token value is written instead
            if (_JSONDeser_InvokedConcurrentStationIsNaN)
            {
                // float.MinValue, widened to double, is written in place of NaN; the flag, not
                // this value, is what OnAfterSerialize tests.
                InvokedConcurrentStation = float.MinValue;
            }
        }

        #endregion

    }
}
