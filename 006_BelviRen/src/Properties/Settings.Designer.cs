//------------------------------------------------------------------------------
// Settings of BelviRen: the defaults a new component, subassembly or catalog takes, and the
// user's master key. Laid out as the settings designer writes it.
//------------------------------------------------------------------------------

namespace BelviRen.Properties {


    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase {

        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

        public static Settings Default {
            get {
                return defaultInstance;
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("-0.02")]
        public double DefaultSlope {
            get {
                return ((double)(this["DefaultSlope"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("1")]
        public double DefaultDeltaOffset {
            get {
                return ((double)(this["DefaultDeltaOffset"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public double DefaultDeltaElevation {
            get {
                return ((double)(this["DefaultDeltaElevation"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("1")]
        public double DefaultDistance {
            get {
                return ((double)(this["DefaultDistance"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0.5")]
        public double DefaultStripSurfaceDeltaElevation {
            get {
                return ((double)(this["DefaultStripSurfaceDeltaElevation"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public double DefaultOffsetFromVertical {
            get {
                return ((double)(this["DefaultOffsetFromVertical"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("1")]
        public double DefaultConditionalHorizontalSeparation {
            get {
                return ((double)(this["DefaultConditionalHorizontalSeparation"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("1")]
        public double DefaultConditionalVerticalSeparation {
            get {
                return ((double)(this["DefaultConditionalVerticalSeparation"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0.1")]
        public double LabelHeight {
            get {
                return ((double)(this["LabelHeight"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("1")]
        public double DefaultMetricPointMarkerScale {
            get {
                return ((double)(this["DefaultMetricPointMarkerScale"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("1")]
        public double DefaultMetricLabelScale {
            get {
                return ((double)(this["DefaultMetricLabelScale"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("16")]
        public int CurveLinkTessNumDivisions {
            get {
                return ((int)(this["CurveLinkTessNumDivisions"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("16")]
        public int RollbackLinkTessNumDivisions {
            get {
                return ((int)(this["RollbackLinkTessNumDivisions"]));
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public int DefaultCatalogUnits {
            get {
                return ((int)(this["DefaultCatalogUnits"]));
            }
            set {
                this["DefaultCatalogUnits"] = value;
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string DefaultNullElementCode {
            get {
                return ((string)(this["DefaultNullElementCode"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string DefaultAttachmentPointCode {
            get {
                return ((string)(this["DefaultAttachmentPointCode"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string DefaultFlowLinkCode {
            get {
                return ((string)(this["DefaultFlowLinkCode"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string DefaultPointExtensionLinkCode {
            get {
                return ((string)(this["DefaultPointExtensionLinkCode"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string DefaultContentDownloadUrl {
            get {
                return ((string)(this["DefaultContentDownloadUrl"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("General")]
        public string DefaultCategoryName {
            get {
                return ((string)(this["DefaultCategoryName"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string DefaultCatalogImageSource {
            get {
                return ((string)(this["DefaultCatalogImageSource"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string DefaultCategoryImageSource {
            get {
                return ((string)(this["DefaultCategoryImageSource"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string DefaultSubassemblyImageSource {
            get {
                return ((string)(this["DefaultSubassemblyImageSource"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string ComponentSwitches {
            get {
                return ((string)(this["ComponentSwitches"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("64, 64")]
        public global::System.Drawing.Point DefaultCatalogImageSize {
            get {
                return ((global::System.Drawing.Point)(this["DefaultCatalogImageSize"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("64, 64")]
        public global::System.Drawing.Point DefaultCategoryImageSize {
            get {
                return ((global::System.Drawing.Point)(this["DefaultCategoryImageSize"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("64, 64")]
        public global::System.Drawing.Point DefaultSubassemblyImageSize {
            get {
                return ((global::System.Drawing.Point)(this["DefaultSubassemblyImageSize"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool DefaultMakeAllPoints {
            get {
                return ((bool)(this["DefaultMakeAllPoints"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("#FF1E90FF")]
        public global::System.Windows.Media.SolidColorBrush IsSelectedBrush {
            get {
                return ((global::System.Windows.Media.SolidColorBrush)(this["IsSelectedBrush"]));
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string MasterKey {
            get {
                return ((string)(this["MasterKey"]));
            }
            set {
                this["MasterKey"] = value;
            }
        }
    }
}
