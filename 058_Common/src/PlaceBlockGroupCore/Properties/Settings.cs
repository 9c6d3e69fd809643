// The plug-in's user settings, saved per user by ApplicationSettingsBase.
using System.Configuration;

namespace PlaceBlockGroupCore.Properties
{
    internal sealed partial class Settings : ApplicationSettingsBase
    {
        public static Settings Default { get; } = (Settings)Synchronized(new Settings());

        [UserScopedSetting, DefaultSettingValue("10")]
        public double userSpacing { get => (double)this[nameof(userSpacing)]; set => this[nameof(userSpacing)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public double userAngle { get => (double)this[nameof(userAngle)]; set => this[nameof(userAngle)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public double userBeginBuffer { get => (double)this[nameof(userBeginBuffer)]; set => this[nameof(userBeginBuffer)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public double userEndBuffer { get => (double)this[nameof(userEndBuffer)]; set => this[nameof(userEndBuffer)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public double userUpstreamOffset { get => (double)this[nameof(userUpstreamOffset)]; set => this[nameof(userUpstreamOffset)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public double userUpstreamSpacing { get => (double)this[nameof(userUpstreamSpacing)]; set => this[nameof(userUpstreamSpacing)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public double userCenterOffset { get => (double)this[nameof(userCenterOffset)]; set => this[nameof(userCenterOffset)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public double userDownstreamOffset { get => (double)this[nameof(userDownstreamOffset)]; set => this[nameof(userDownstreamOffset)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public double userDownstreamSpacing { get => (double)this[nameof(userDownstreamSpacing)]; set => this[nameof(userDownstreamSpacing)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public double customUpstreamOffset { get => (double)this[nameof(customUpstreamOffset)]; set => this[nameof(customUpstreamOffset)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public double customUpstreamSpacing { get => (double)this[nameof(customUpstreamSpacing)]; set => this[nameof(customUpstreamSpacing)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public double customCenterOffset { get => (double)this[nameof(customCenterOffset)]; set => this[nameof(customCenterOffset)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public double customDownstreamOffset { get => (double)this[nameof(customDownstreamOffset)]; set => this[nameof(customDownstreamOffset)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public double customDownstreamSpacing { get => (double)this[nameof(customDownstreamSpacing)]; set => this[nameof(customDownstreamSpacing)] = value; }

        [UserScopedSetting, DefaultSettingValue("600")]
        public double piddialogwidth { get => (double)this[nameof(piddialogwidth)]; set => this[nameof(piddialogwidth)] = value; }

        [UserScopedSetting, DefaultSettingValue("500")]
        public double piddialogheight { get => (double)this[nameof(piddialogheight)]; set => this[nameof(piddialogheight)] = value; }

        [UserScopedSetting, DefaultSettingValue("100")]
        public double piddialogtop { get => (double)this[nameof(piddialogtop)]; set => this[nameof(piddialogtop)] = value; }

        [UserScopedSetting, DefaultSettingValue("100")]
        public double piddialogleft { get => (double)this[nameof(piddialogleft)]; set => this[nameof(piddialogleft)] = value; }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool userEnableUpstreamCell { get => (bool)this[nameof(userEnableUpstreamCell)]; set => this[nameof(userEnableUpstreamCell)] = value; }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool userEnableDownstreamCell { get => (bool)this[nameof(userEnableDownstreamCell)]; set => this[nameof(userEnableDownstreamCell)] = value; }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool userEnableAlignment { get => (bool)this[nameof(userEnableAlignment)]; set => this[nameof(userEnableAlignment)] = value; }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool userEnableGrouping { get => (bool)this[nameof(userEnableGrouping)]; set => this[nameof(userEnableGrouping)] = value; }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool userSelectSide { get => (bool)this[nameof(userSelectSide)]; set => this[nameof(userSelectSide)] = value; }

        [UserScopedSetting, DefaultSettingValue("Increment")]
        public string userSpacingStyle { get => (string)this[nameof(userSpacingStyle)]; set => this[nameof(userSpacingStyle)] = value; }

        [UserScopedSetting, DefaultSettingValue("Perpendicular")]
        public string userAngleType { get => (string)this[nameof(userAngleType)]; set => this[nameof(userAngleType)] = value; }

        [UserScopedSetting, DefaultSettingValue("Center Block")]
        public string userJustificationCell { get => (string)this[nameof(userJustificationCell)]; set => this[nameof(userJustificationCell)] = value; }

        [UserScopedSetting, DefaultSettingValue("Origin")]
        public string userJustificationEdge { get => (string)this[nameof(userJustificationEdge)]; set => this[nameof(userJustificationEdge)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userSelectedAlignment { get => (string)this[nameof(userSelectedAlignment)]; set => this[nameof(userSelectedAlignment)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userBeginPoint { get => (string)this[nameof(userBeginPoint)]; set => this[nameof(userBeginPoint)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userEndPoint { get => (string)this[nameof(userEndPoint)]; set => this[nameof(userEndPoint)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userElementId { get => (string)this[nameof(userElementId)]; set => this[nameof(userElementId)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userUpstreamCell { get => (string)this[nameof(userUpstreamCell)]; set => this[nameof(userUpstreamCell)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userCenterCell { get => (string)this[nameof(userCenterCell)]; set => this[nameof(userCenterCell)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userDownstreamCell { get => (string)this[nameof(userDownstreamCell)]; set => this[nameof(userDownstreamCell)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userUpstreamDisplayMember { get => (string)this[nameof(userUpstreamDisplayMember)]; set => this[nameof(userUpstreamDisplayMember)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userCenterDisplayMember { get => (string)this[nameof(userCenterDisplayMember)]; set => this[nameof(userCenterDisplayMember)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userDownstreamDisplayMember { get => (string)this[nameof(userDownstreamDisplayMember)]; set => this[nameof(userDownstreamDisplayMember)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userUpstreamField { get => (string)this[nameof(userUpstreamField)]; set => this[nameof(userUpstreamField)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userCenterField { get => (string)this[nameof(userCenterField)]; set => this[nameof(userCenterField)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userDownstreamField { get => (string)this[nameof(userDownstreamField)]; set => this[nameof(userDownstreamField)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userCustomUpstreamCellName { get => (string)this[nameof(userCustomUpstreamCellName)]; set => this[nameof(userCustomUpstreamCellName)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userCustomUpstreamPayItemNumber { get => (string)this[nameof(userCustomUpstreamPayItemNumber)]; set => this[nameof(userCustomUpstreamPayItemNumber)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userCustomUpstreamPayItemDesc { get => (string)this[nameof(userCustomUpstreamPayItemDesc)]; set => this[nameof(userCustomUpstreamPayItemDesc)] = value; }

        [UserScopedSetting, DefaultSettingValue("EA")]
        public string userCustomUpstreamUOM { get => (string)this[nameof(userCustomUpstreamUOM)]; set => this[nameof(userCustomUpstreamUOM)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userCustomCenterCellName { get => (string)this[nameof(userCustomCenterCellName)]; set => this[nameof(userCustomCenterCellName)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userCustomCenterPayItemNumber { get => (string)this[nameof(userCustomCenterPayItemNumber)]; set => this[nameof(userCustomCenterPayItemNumber)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userCustomCenterPayItemDesc { get => (string)this[nameof(userCustomCenterPayItemDesc)]; set => this[nameof(userCustomCenterPayItemDesc)] = value; }

        [UserScopedSetting, DefaultSettingValue("EA")]
        public string userCustomCenterUOM { get => (string)this[nameof(userCustomCenterUOM)]; set => this[nameof(userCustomCenterUOM)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userCustomDownstreamCellName { get => (string)this[nameof(userCustomDownstreamCellName)]; set => this[nameof(userCustomDownstreamCellName)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userCustomDownstreamPayItemNumber { get => (string)this[nameof(userCustomDownstreamPayItemNumber)]; set => this[nameof(userCustomDownstreamPayItemNumber)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userCustomDownstreamPayItemDesc { get => (string)this[nameof(userCustomDownstreamPayItemDesc)]; set => this[nameof(userCustomDownstreamPayItemDesc)] = value; }

        [UserScopedSetting, DefaultSettingValue("EA")]
        public string userCustomDownstreamUOM { get => (string)this[nameof(userCustomDownstreamUOM)]; set => this[nameof(userCustomDownstreamUOM)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string CustomUpstreamField { get => (string)this[nameof(CustomUpstreamField)]; set => this[nameof(CustomUpstreamField)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string CustomCenterField { get => (string)this[nameof(CustomCenterField)]; set => this[nameof(CustomCenterField)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string CustomDownstreamField { get => (string)this[nameof(CustomDownstreamField)]; set => this[nameof(CustomDownstreamField)] = value; }

        [UserScopedSetting, DefaultSettingValue("Standard")]
        public string UpstreamBlockType { get => (string)this[nameof(UpstreamBlockType)]; set => this[nameof(UpstreamBlockType)] = value; }

        [UserScopedSetting, DefaultSettingValue("Standard")]
        public string CenterBlockType { get => (string)this[nameof(CenterBlockType)]; set => this[nameof(CenterBlockType)] = value; }

        [UserScopedSetting, DefaultSettingValue("Standard")]
        public string DownstreamBlockType { get => (string)this[nameof(DownstreamBlockType)]; set => this[nameof(DownstreamBlockType)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userCustomLibrary { get => (string)this[nameof(userCustomLibrary)]; set => this[nameof(userCustomLibrary)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userPayItemDatabaseLocation { get => (string)this[nameof(userPayItemDatabaseLocation)]; set => this[nameof(userPayItemDatabaseLocation)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userAECMergeDatabaseLocation { get => (string)this[nameof(userAECMergeDatabaseLocation)]; set => this[nameof(userAECMergeDatabaseLocation)] = value; }
    }
}
