/*
 * Holds a catalog of subassemblies with its metadata, image, help, trial and enumerated-list
 * settings, and keeps them consistent when the catalog's units change. Each new catalog starts
 * from the application's default settings, with its point marker and label scales converted to
 * feet when the default units are English. Flags track whether the catalog is still being read and
 * whether each scale has been explicitly set. These flags let the first Units assignment during
 * reading convert only the default scales, while later changes convert both scales and pass the
 * units on to subassemblies. Units changes also persist the new default units and raise
 * UpdateProjectName, which a Name change raises too. Array properties hand out copies, while the
 * Get…Source methods return the live lists.
 */
using MideLia;
using BelviRen.Enumerations;
using BelviRen.GsaGeometry;
using BelviRen.GsaGeometry.Logical;
using BelviRen.Parameters;
using BelviRen.Properties;
using BelviRen.SaUtils;
using SybeTraUiAttributes.PropertyGrid;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Xml.Serialization;


namespace BelviRen
{
    [Serializable]
    public class SubassemblyCatalog : TaggedItemBase, IHasPID
    {
        [XmlAttribute]
        private string NameField = "";

        /// <summary>
        /// Backing list for Codes; Codes hands out copies of it and replaces its contents.
        /// </summary>
        private List<string> CodesSourceField = new List<string>();

        /// <summary>
        /// Backing list for Items; it is kept sorted by Name when filled through Items, and
        /// GetItemsSource exposes it directly.
        /// </summary>
        private List<Subassembly> ItemsSourceField = new List<Subassembly>();

        /// <summary>
        /// Builds a catalog from the stored defaults with a fresh CatalogId and CategoryId, so two
        /// new catalogs never share an ID.
        /// </summary>
        public SubassemblyCatalog()
        {
            CatalogId = Guid.NewGuid().ToString();
            ImageSrc = BelviRen.Properties.Settings.Default.DefaultCatalogImageSource;
            ImageWidth = BelviRen.Properties.Settings.Default.DefaultCatalogImageSize.X;
            ImageHeight = BelviRen.Properties.Settings.Default.DefaultCatalogImageSize.Y;
            HelpCommand = string.Empty;
            HelpData = string.Empty;
            HelpFileSrc = string.Empty;
            Category = BelviRen.Properties.Settings.Default.DefaultCategoryName;
            CategoryId = Guid.NewGuid().ToString();
            CategoryImageSrc = BelviRen.Properties.Settings.Default.DefaultCategoryImageSource;
            CategoryImageWidth = BelviRen.Properties.Settings.Default.DefaultCategoryImageSize.X;
            CategoryImageHeight = BelviRen.Properties.Settings.Default.DefaultCategoryImageSize.Y;
            PackagedSubassembliesFilename = string.Empty;
            FullExport = false;
            TargetC3DPlatform = string.Empty;
            SpecifyDeploymentPath = false;

            // Get default publisher name from assembly company name
            object[] customAtributes = Assembly.GetExecutingAssembly().GetCustomAttributes(typeof(AssemblyCompanyAttribute), false);
            // With no AssemblyCompanyAttribute on the executing assembly, a fixed publisher name
            // is used instead.
            if (customAtributes.Length == 0)
                Publisher = "Sample Software Co.";
            else
                Publisher = ((AssemblyCompanyAttribute)customAtributes[0]).Company;

            // Setup the point marker scale
            PointMarkerScale = BelviRen.Properties.Settings.Default.DefaultMetricPointMarkerScale;
            LabelScale = BelviRen.Properties.Settings.Default.DefaultMetricLabelScale;
            Description = string.Empty;
            // Assigns the backing field directly, so no scale conversion, settings save,
            // subassembly update or event happens here.
            _Units = (ToolFileUnitsEnum)BelviRen.Properties.Settings.Default.DefaultCatalogUnits;
            DebugSide = "R";
            ModuleId = string.Empty;
            IncludeExportedScripts = true;

            // Adjust metric for data in feet
            if (Units == ToolFileUnitsEnum.English) PointMarkerScale *= MeterToFtFactor;
            // The default scales are stored in meters; for English units both are multiplied by
            // MeterToFtFactor, so a default of 0.5 becomes 1.64.
            if (Units == ToolFileUnitsEnum.English) LabelScale *= MeterToFtFactor;

            // The scale setters above set their flags to true, so they are cleared here; the first
            // Units assignment while reading can then still convert the default scales until
            // stored scale values arrive.
            _UnitsSet = true;
            _DeserializingUnits = true;
            _PointMarkerScaleSet = false;
            _LabelScaleSet = false;
        }

        [IgnoreAttribute]
        public string PublisherID
        {
            get {return _PublisherID;}
            set { _PublisherID = value; }
        }

        /// <summary>
        /// Raised with a null sender and the catalog name, both when Name gets a non-empty value
        /// and when Units is assigned outside reading.
        /// </summary>
        public event EventHandler<UpdateProjectNameEventArgs> UpdateProjectName;


        private string _PublisherID = string.Empty;

        private double _PointMarkerScale;

        private double _LabelScale;

        private bool _UnitsSet;

        /// <summary>
        /// True from construction until the first Units assignment or EndDeserializing; while it is
        /// true, only scales not yet set are converted.
        /// </summary>
        private bool _DeserializingUnits;

        private bool _LabelScaleSet;

        private bool _PointMarkerScaleSet;

        private ToolFileUnitsEnum _Units;

        /// <summary>
        /// PointMarkerScale is the marker scale (e.g. radius) in meters, for unit conversion support.
        /// </summary>
        public double PointMarkerScale
        {
            get { return _PointMarkerScale; }
            set
            {
                _PointMarkerScale = value;
                // Marks the scale as given, so a Units assignment during reading leaves this value
                // unconverted.
                _PointMarkerScaleSet = true;
            }
        }

        /// <summary>
        /// LabelScale is the scale of text labels in meters, for unit conversion support.
        /// </summary>
        public double LabelScale
        {
            get { return _LabelScale; }
            set
            {
                _LabelScale = value;
                // Same rule as PointMarkerScale: once set, a Units assignment during reading no
                // longer converts this scale.
                _LabelScaleSet = true;
            }
        }

        /// <summary>
        /// Indicates if the IncludeScripts dropdown option was chosen by the user 
        /// </summary>
        public bool IncludeExportedScripts { get; set; }

        /// <summary>
        /// Indicates if the Redact Scripts chckbox was checked by the user.
        /// </summary>
        public bool RedactExportedScripts { get; set; }

        /// <summary>
        /// The getter returns a copy of the key list. The setter replaces all keys, and null leaves
        /// the list empty.
        /// </summary>
        [XmlElement]
        public string[] XRecKeys
        {
            get { return XRecKeysSourceField.ToArray(); }
            set
            {
                XRecKeysSourceField.Clear();
                if (value != null) XRecKeysSourceField.AddRange(value);
            }
        }

        /// <summary>
        /// Returns the live key list, so changes made through it go straight into the catalog.
        /// </summary>
        public List<string> GetXRecordKeysSrc()
        {
            return XRecKeysSourceField;
        }

        private List<string> XRecKeysSourceField = new List<string>();

        /// <summary>
        /// Not written to XML, so a catalog that is read back gets the constructor's "R".
        /// </summary>
        [XmlIgnore]
        public string DebugSide { get; set; }

        /// <summary>
        /// Reads a stored application setting by name. It returns null when the lookup throws, for
        /// example for a name with no matching setting.
        /// </summary>
        public object GetSetting(string name)
        {
            object setting = null;

            try
            {
                setting = BelviRen.Properties.Settings.Default[name];
            }
            catch (Exception)
            {
                setting = null;
            }

            return setting;
        }

        /// <summary>
        /// Update the catalog's subassembly invocation references from oldName to newName
        /// </summary>
        public void UpdateCatalogSubassemblyInvocationReferences(string oldName, string newName)
        {
            // Modify all the affected subassemblies
            var subsWithGeo = ItemsSourceField.Where( item => item.GeometryList.GetItemsSource().Count() > 0);
            // Both queries are lazy; they are evaluated only while looping below. They keep
            // subassemblies with at least one InvokeSubassembly geometry item.
            var subsWithInvokeGeo = subsWithGeo.Where( item => item.GeometryList.GetItemsSource().Where( g => g as InvokeSubassembly != null).Count() > 0 );

            if (subsWithInvokeGeo != null && subsWithInvokeGeo.Count() > 0)
            {
                // Create a list of the affected geometry
                var isaList = new List<InvokeSubassembly>();
                foreach(var sub in subsWithInvokeGeo)
                {
                    var isaItems = sub.GeometryList.GetItemsSource().Where(g => g as InvokeSubassembly != null).Cast<InvokeSubassembly>();
                    // Exact, case-sensitive match on the old name; invocations of other
                    // subassemblies are left alone.
                    var affectedIsaItems = isaItems.Where( isa => isa.SubassemblyName == oldName );

                    if (affectedIsaItems != null && affectedIsaItems.Count() > 0)
                    {
                        // Matches are collected before any rename, so changing SubassemblyName
                        // cannot disturb the lazy filters that found them.
                        isaList.AddRange(affectedIsaItems);
                    }
                }

                // Update them to the new name
                if (isaList != null && isaList.Count() > 0)
                {
                    foreach (var isa in isaList)
                    {
                        isa.SubassemblyName = newName;
                    }
                }
            }
        }


        /// <summary>
        /// Ends the reading phase by marking units and both scales as set. After this, any real
        /// Units change converts both scales.
        /// </summary>
        public void EndDeserializing()
        {
            _UnitsSet = true;
            _DeserializingUnits = false;

            _LabelScaleSet = true;
            _PointMarkerScaleSet = true;
        }

        public ToolFileUnitsEnum Units
        {
            get { return _Units; }
            set
            {
                // Scales are converted only when the units actually change. Switching to English
                // multiplies by MeterToFtFactor and any other change divides by it, so 0.5 becomes
                // 1.64 and 1.64 becomes 0.5.
                if (_UnitsSet && _Units != value)
                {
                    // Convert point marker scale and render units
                    double convFactor = (value == ToolFileUnitsEnum.English ? MeterToFtFactor : 1d / MeterToFtFactor);
                    // Outside reading the scale is always converted. During reading it is
                    // converted only if no stored scale has been read yet, so a stored value keeps
                    // its number while the constructor default is converted.
                    if (!_DeserializingUnits || !_PointMarkerScaleSet)
                    {
                        PointMarkerScale *= convFactor;
                    }

                    if (!_DeserializingUnits || !_LabelScaleSet)
                    {
                        LabelScale *= convFactor;
                    }

                    _LabelScaleSet = true;
                }

                // Assign units to the catalog and subassemblies that do not have units overriden
                _Units = value;

                // Saves the chosen units as the default for later catalogs, but only when they
                // differ from the stored default.
                if (_UnitsSet && ((int)value != BelviRen.Properties.Settings.Default.DefaultCatalogUnits))
                {
                    BelviRen.Properties.Settings.Default.DefaultCatalogUnits = (int)value;
                    BelviRen.Properties.Settings.Default.Save();
                }

                // Subassemblies with OverrideCatalogUnits keep their own units; all others follow
                // the catalog.
                foreach (Subassembly item in ItemsSourceField)
                {
                    if (!item.OverrideCatalogUnits)
                    {
                        // Whether units have been set yet decides between assigning Units and
                        // calling PreSetUnits on the subassembly.
                        if(_UnitsSet) item.Units = value;
                        else item.PreSetUnits(value);
                    }
                }

                // Not raised for the assignment made while reading, only for later changes.
                if (!_DeserializingUnits && _UnitsSet && UpdateProjectName != null)
                {
                    UpdateProjectName(null, new UpdateProjectNameEventArgs(NameField));
                }

                // From here on every Units assignment is handled as a normal change.
                _UnitsSet = true;
                _DeserializingUnits = false;
            }
        }

        [IgnoreAttribute]
        [ReadOnly]
        public bool SpecifyDeploymentPath { get; set; }

        /// <summary>
        /// Factor that converts a value in meters to feet; the scale conversion in Units divides by
        /// it to go back.
        /// </summary>
        private const double MeterToFtFactor = 3.28;
        public string GetDefaultSaClassNS() { return "Subassembly"; }

        [IgnoreAttribute]
        [ReadOnly]
        public string ProductVersion
        {
            // Always the executing assembly's version; the setter discards any value given to it.
            get { return Assembly.GetExecutingAssembly().GetName().Version.ToString(); }
            set { }
        }

        [IgnoreAttribute]
        [ReadOnly]
        public string ModuleId { get; set; }

        public bool FullExport { get; set; }

        public string TargetC3DPlatform { get; set; }

        public int GetTrialDuration()
        {
            return _trialDuration;
        }

        public void SetTrialDuration(int numDays)
        {
            // Clamps the duration: -5 becomes -1 (no trial), 45 becomes 30, and 0 to 30 are kept
            // as given.
            _trialDuration = (numDays < 0) ? -1 : (numDays > 30) ? 30 : numDays;
        }

        public bool IsTrial
        {
            get
            {
                // Any value from 0 upward counts as a trial, including 0 days; -1 means none.
                return (_trialDuration > -1);
            }
        }

        private int _trialDuration = -1;


        [IgnoreAttribute]
        public string PackagedSubassembliesFilename { get; set; }

        #region Catalog Image

        [Param("Image Filename", ParamAttribute.ParamTypeEnum.Filename)]
        public string ImageSrc { get; set; }

        public int ImageWidth { get; set; }

        public int ImageHeight { get; set; }

        public string ImageFileDest
        {
            // Reads as an empty string until a value is assigned, and again after null is
            // assigned.
            get { return _ImageFileDest ?? string.Empty; }
            set { _ImageFileDest = value; }
        }

        /// <summary>
        /// Category is the name attribute of a user-specified grouping of subassemblies
        /// </summary>
        [IgnoreAttribute]
        public string Category { get; set; }


        /// <summary>
        /// CategoryId is the ID attribute of a user-specified grouping of subassemblies
        /// </summary>
        [IgnoreAttribute]
        [ReadOnly]
        public string CategoryId { get; set; }


        [IgnoreAttribute]
        public string CategoryImageSrc { get; set; }

        [IgnoreAttribute]
        public int CategoryImageWidth { get; set; }

        [IgnoreAttribute]
        public int CategoryImageHeight { get; set; }

        #endregion Catalog Image


        /// <summary>
        /// CatalogId is the ID attribute of a catalog
        /// </summary>
        [ReadOnly]
        public string CatalogId { get; set; }



        /// <summary>
        /// Name of the catalog.
        /// </summary>
        public string Name
        {
            get { return NameField; }
            set
            {
                // Null or empty names are ignored, leaving the old name and raising no event.
                if (value != null && value != string.Empty)
                {
                    NameField = value;
                    if (UpdateProjectName != null)
                        UpdateProjectName(null, new UpdateProjectNameEventArgs(value));
                }
            }
        }


        /// <summary>
        /// Return true if there is a default property
        /// </summary>
        public override bool HasDefaultProperty()
        {
            return true;
        }

        /// <summary>
        /// Return the name of the default property
        /// </summary>
        public override string DefaultPropertyName()
        {
            return "Name";
        }

        /// <summary>
        /// Publisher is the Company associated with the catalog
        /// </summary>
        [XmlAttribute]
        public string Publisher { get; set; }

        /// <summary>
        /// Description is a full description of the catalog
        /// </summary>
        [XmlAttribute]
        public string Description { get; set; }

        /// <summary>
        /// Codes Generates a list with code values (duplicate codes not allowed).
        /// </summary>
        [XmlElement]
        public string[] Codes
        {
            get { return CodesSourceField.ToArray(); }
            set
            {
                // Replaces the contents with the given codes as they are; null leaves the list
                // empty.
                CodesSourceField.Clear();
                if (value != null) CodesSourceField.AddRange(value);
            }
        }

        /// <summary>
        /// Items Generates a list with Subassemblies (duplicate subassemblies not allowed).
        /// </summary>
        [XmlElement]
        public Subassembly[] Items
        {
            get { return ItemsSourceField.ToArray(); }
            set
            {
                ItemsSourceField.Clear();
                if (value != null)
                {
                    // Items are stored sorted by Name, and OrderBy is stable, so equal names keep
                    // their input order.
                    IEnumerable<Subassembly> sorted = value.OrderBy(s => s.Name);
                    ItemsSourceField.AddRange(sorted);
                    // Gives each subassembly a back-reference to this catalog.
                    foreach (var item in ItemsSourceField) item.SetCatalog(this);
                }
            }
        }

        /// <summary>
        /// Returns the live list; items added through it are neither sorted nor given SetCatalog,
        /// as the Items setter does.
        /// </summary>
        public List<Subassembly> GetItemsSource()
        {
            return ItemsSourceField;
        }

        protected override string GetDisplayName()
        {
            // An empty name falls back to the base display name. Otherwise the result is the name
            // followed by the units label and the foot or meter text in parentheses.
            if (NameField == "") return base.GetDisplayName();
            else return NameField + string.Format(" ({0}: {1})", Resources.Units,
                (Units == ToolFileUnitsEnum.English ? Resources.UnitFoot : Resources.UnitMeter));
        }

        /// <summary>
        /// Collects point, link or shape IDs, or geometry IDs, from the geometry items listed
        /// before the given geometry, as chosen by Filter.
        /// </summary>
        public static List<string> GetIdList(ParamAttribute.ParamTypeEnum Filter, Subassembly Subassembly, int GeometryId)
        {
            List<string> result = new List<string>();

            if (Subassembly != null)
                foreach (GsaGeometryBase item in Subassembly.GeometryList.Items)
                {
                    // Stops at the first item whose GeometryId is at least GeometryId; with items
                    // 1, 2, 3, 4 and GeometryId 3, only items 1 and 2 contribute.
                    if (item.GeometryId >= GeometryId) break;
                    if (Filter == ParamAttribute.ParamTypeEnum.PointId) result.AddRange(item.GetMyPointIds());
                    else if (Filter == ParamAttribute.ParamTypeEnum.LinkId) result.AddRange(item.GetMyLinkIds());
                    else if (Filter == ParamAttribute.ParamTypeEnum.ShapeId) result.AddRange(item.GetMyShapeIds());
                    else if (Filter == ParamAttribute.ParamTypeEnum.GeometryId) result.Add(item.GeometryId.ToString());
                }

            // The same ID offered by several geometry items appears only once.
            result = result.Distinct().ToList();
            return result;
        }

        /// <summary>
        /// Static, so every catalog reads and writes one shared watermark through the instance
        /// property.
        /// </summary>
        internal static string _Watermark = string.Empty;
        public string Watermark
        {
            get { return _Watermark; }
            set { _Watermark = value; }
        }

        #region Help File

        [Param("Help Filename", ParamAttribute.ParamTypeEnum.Filename)]
        public string HelpFileSrc { get; set; }

        public string HelpCommand { get; set; }

        public string HelpData { get; set; }

        public string HelpFileDest
        {
            // Reads as an empty string while unset or set to null.
            get { return _HelpFileDest ?? string.Empty; }
            set { _HelpFileDest = value; }
        }

        private string _ImageFileDest;

        private string _HelpFileDest;

        #endregion Help File

        #region ICanDoTooltips

        /// <summary>
        /// The lines are the display name, a subassembly count, then each subassembly indented by
        /// three spaces in display-name order.
        /// </summary>
        public override System.Collections.Generic.IEnumerable<string> GetTooltipInfoText()
        {
            string indent = "   ";
            List<string> tooltipInfo = new List<string>();

            tooltipInfo.Add(GetDisplayName());
            tooltipInfo.Add(string.Format(Resources.Subassemblies + ": {0}", Items.Count().ToString()));

            foreach (Subassembly item in Items.OrderBy(sa => sa.DisplayName()))
            {
                tooltipInfo.Add(string.Format("{0}{1}", indent, item.DisplayName()));
            }

            return tooltipInfo;
        }

        public override bool HasTooltipInfoText()
        {
            return true;
        }

        #endregion ICanDoTooltips

        #region EnumeratedLists

        [IgnoreAttribute]
        [XmlElement]
        public EnumeratedList[] EnumeratedLists
        {
            // Returns a copy of the lists held in the dictionary, one per distinct name.
            get { return _EnumeratedLists.Values.ToArray(); }
            set
            {
                // Clears the lists, then adds each given list; when several share a name, the last
                // one wins.
                _EnumeratedLists.Clear();
                if (value != null)
                    foreach (EnumeratedList lst in value) AddEnumeratedList(lst);
            }
        }

        public void AddEnumeratedList(EnumeratedList lst)
        {
            // A list whose name already exists replaces the stored one instead of throwing.
            if (_EnumeratedLists.ContainsKey(lst.Name)) _EnumeratedLists[lst.Name] = lst;
            else _EnumeratedLists.Add(lst.Name, lst);
        }

        private void RemoveEnumeratedList(string name)
        {
            if (_EnumeratedLists.ContainsKey(name)) _EnumeratedLists.Remove(name);
        }

        private Dictionary<string, EnumeratedList> _EnumeratedLists = new Dictionary<string, EnumeratedList>();

        #endregion EnumeratedLists
    }
}
