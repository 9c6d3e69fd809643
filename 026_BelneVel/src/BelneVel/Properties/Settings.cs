// The plug-in's user settings, saved per user by ApplicationSettingsBase.
using System.Configuration;

namespace BelneVel.Properties
{
    internal sealed partial class Settings : ApplicationSettingsBase
    {
        public static Settings Default { get; } = (Settings)Synchronized(Loaded(new Settings()));

        /// <summary>
        /// Every value read once: Mono's settings file writer saves a value never read as empty, which would then be
        /// read back in its place.
        /// </summary>
        private static Settings Loaded(Settings settings)
        {
            foreach (SettingsProperty property in settings.Properties)
                _ = settings[property.Name];
            return settings;
        }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userPostBlockLib { get => (string)this[nameof(userPostBlockLib)]; set => this[nameof(userPostBlockLib)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userCustomGuide { get => (string)this[nameof(userCustomGuide)]; set => this[nameof(userCustomGuide)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userPanelBlockFolder { get => (string)this[nameof(userPanelBlockFolder)]; set => this[nameof(userPanelBlockFolder)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userBrowse { get => (string)this[nameof(userBrowse)]; set => this[nameof(userBrowse)] = value; }

        [UserScopedSetting, DefaultSettingValue("Standard")]
        public string userLabelTextStyle { get => (string)this[nameof(userLabelTextStyle)]; set => this[nameof(userLabelTextStyle)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public string userLabelPanelLayer { get => (string)this[nameof(userLabelPanelLayer)]; set => this[nameof(userLabelPanelLayer)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public string userLabelPostLayer { get => (string)this[nameof(userLabelPostLayer)]; set => this[nameof(userLabelPostLayer)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public string userLabelPostCountLayer { get => (string)this[nameof(userLabelPostCountLayer)]; set => this[nameof(userLabelPostCountLayer)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public string userConnectorLayer { get => (string)this[nameof(userConnectorLayer)]; set => this[nameof(userConnectorLayer)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public string userLabelJigLayer { get => (string)this[nameof(userLabelJigLayer)]; set => this[nameof(userLabelJigLayer)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userActiveAlignmentName { get => (string)this[nameof(userActiveAlignmentName)]; set => this[nameof(userActiveAlignmentName)] = value; }

        [UserScopedSetting, DefaultSettingValue("SA")]
        public string userAssemblyNamePrefix { get => (string)this[nameof(userAssemblyNamePrefix)]; set => this[nameof(userAssemblyNamePrefix)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userPayItemDatabaseLocation { get => (string)this[nameof(userPayItemDatabaseLocation)]; set => this[nameof(userPayItemDatabaseLocation)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userLogFile { get => (string)this[nameof(userLogFile)]; set => this[nameof(userLogFile)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string LocalBrowse { get => (string)this[nameof(LocalBrowse)]; set => this[nameof(LocalBrowse)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string LocalCustomGuide { get => (string)this[nameof(LocalCustomGuide)]; set => this[nameof(LocalCustomGuide)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string LocalPanelBlockFolder { get => (string)this[nameof(LocalPanelBlockFolder)]; set => this[nameof(LocalPanelBlockFolder)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string LocalPostBlockLib { get => (string)this[nameof(LocalPostBlockLib)]; set => this[nameof(LocalPostBlockLib)] = value; }

        [UserScopedSetting, DefaultSettingValue("Browse Folder")]
        public string userBrowseLabel { get => (string)this[nameof(userBrowseLabel)]; set => this[nameof(userBrowseLabel)] = value; }

        [UserScopedSetting, DefaultSettingValue("Custom Guide")]
        public string userCustomGuideLabel { get => (string)this[nameof(userCustomGuideLabel)]; set => this[nameof(userCustomGuideLabel)] = value; }

        [UserScopedSetting, DefaultSettingValue("Panel Block Folder")]
        public string userPanelBlockFolderLabel { get => (string)this[nameof(userPanelBlockFolderLabel)]; set => this[nameof(userPanelBlockFolderLabel)] = value; }

        [UserScopedSetting, DefaultSettingValue("Post Block Library")]
        public string userPostBlockLabel { get => (string)this[nameof(userPostBlockLabel)]; set => this[nameof(userPostBlockLabel)] = value; }

        [UserScopedSetting, DefaultSettingValue("Name")]
        public string userSorting { get => (string)this[nameof(userSorting)]; set => this[nameof(userSorting)] = value; }

        [UserScopedSetting, DefaultSettingValue("Center")]
        public string userJustification { get => (string)this[nameof(userJustification)]; set => this[nameof(userJustification)] = value; }

        [UserScopedSetting, DefaultSettingValue("Left")]
        public string userLabelDrag { get => (string)this[nameof(userLabelDrag)]; set => this[nameof(userLabelDrag)] = value; }

        [UserScopedSetting, DefaultSettingValue("2")]
        public string userDecimalPlaces { get => (string)this[nameof(userDecimalPlaces)]; set => this[nameof(userDecimalPlaces)] = value; }

        [UserScopedSetting, DefaultSettingValue("True")]
        public bool userHighlight { get => (bool)this[nameof(userHighlight)]; set => this[nameof(userHighlight)] = value; }

        [UserScopedSetting, DefaultSettingValue("True")]
        public bool userZoomUsed { get => (bool)this[nameof(userZoomUsed)]; set => this[nameof(userZoomUsed)] = value; }

        [UserScopedSetting, DefaultSettingValue("True")]
        public bool userLabelPanelName { get => (bool)this[nameof(userLabelPanelName)]; set => this[nameof(userLabelPanelName)] = value; }

        [UserScopedSetting, DefaultSettingValue("True")]
        public bool userLabelPanelSize { get => (bool)this[nameof(userLabelPanelSize)]; set => this[nameof(userLabelPanelSize)] = value; }

        [UserScopedSetting, DefaultSettingValue("True")]
        public bool userLabelPanelState { get => (bool)this[nameof(userLabelPanelState)]; set => this[nameof(userLabelPanelState)] = value; }

        [UserScopedSetting, DefaultSettingValue("True")]
        public bool userLabelPostPayItem { get => (bool)this[nameof(userLabelPostPayItem)]; set => this[nameof(userLabelPostPayItem)] = value; }

        [UserScopedSetting, DefaultSettingValue("True")]
        public bool userLabelPostStation { get => (bool)this[nameof(userLabelPostStation)]; set => this[nameof(userLabelPostStation)] = value; }

        [UserScopedSetting, DefaultSettingValue("True")]
        public bool userLabelPostState { get => (bool)this[nameof(userLabelPostState)]; set => this[nameof(userLabelPostState)] = value; }

        [UserScopedSetting, DefaultSettingValue("True")]
        public bool userLabelWarning { get => (bool)this[nameof(userLabelWarning)]; set => this[nameof(userLabelWarning)] = value; }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool userGroupPanels { get => (bool)this[nameof(userGroupPanels)]; set => this[nameof(userGroupPanels)] = value; }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool userAddLabelShapes { get => (bool)this[nameof(userAddLabelShapes)]; set => this[nameof(userAddLabelShapes)] = value; }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool updateCellPaths { get => (bool)this[nameof(updateCellPaths)]; set => this[nameof(updateCellPaths)] = value; }

        [UserScopedSetting, DefaultSettingValue("1.5")]
        public double userZoom { get => (double)this[nameof(userZoom)]; set => this[nameof(userZoom)] = value; }

        [UserScopedSetting, DefaultSettingValue("1")]
        public double userAssemblyLayoutSpacingVertical { get => (double)this[nameof(userAssemblyLayoutSpacingVertical)]; set => this[nameof(userAssemblyLayoutSpacingVertical)] = value; }

        [UserScopedSetting, DefaultSettingValue("1")]
        public double userAssemblyLayoutSpacingHorizontal { get => (double)this[nameof(userAssemblyLayoutSpacingHorizontal)]; set => this[nameof(userAssemblyLayoutSpacingHorizontal)] = value; }

        [UserScopedSetting, DefaultSettingValue("10")]
        public double userAssemblyLayoutSpacingFrontBack { get => (double)this[nameof(userAssemblyLayoutSpacingFrontBack)]; set => this[nameof(userAssemblyLayoutSpacingFrontBack)] = value; }

        [UserScopedSetting, DefaultSettingValue("1")]
        public double userLabelPanelSpacing { get => (double)this[nameof(userLabelPanelSpacing)]; set => this[nameof(userLabelPanelSpacing)] = value; }

        [UserScopedSetting, DefaultSettingValue("1")]
        public double userLabelPostSpacing { get => (double)this[nameof(userLabelPostSpacing)]; set => this[nameof(userLabelPostSpacing)] = value; }
    }
}
