// The plug-in's user settings, saved per user by ApplicationSettingsBase.
using System.Configuration;

namespace PavementMarkingToolsCore.Properties
{
    internal sealed partial class Settings : ApplicationSettingsBase
    {
        public static Settings Default { get; } = (Settings)Synchronized(new Settings());

        [UserScopedSetting, DefaultSettingValue("4")]
        public double userStripeSpacing00 { get => (double)this[nameof(userStripeSpacing00)]; set => this[nameof(userStripeSpacing00)] = value; }

        [UserScopedSetting, DefaultSettingValue("4")]
        public double userStripeSpacing01 { get => (double)this[nameof(userStripeSpacing01)]; set => this[nameof(userStripeSpacing01)] = value; }

        [UserScopedSetting, DefaultSettingValue("4")]
        public double userStripeSpacing02 { get => (double)this[nameof(userStripeSpacing02)]; set => this[nameof(userStripeSpacing02)] = value; }

        [UserScopedSetting, DefaultSettingValue("4")]
        public double userStripeSpacing03 { get => (double)this[nameof(userStripeSpacing03)]; set => this[nameof(userStripeSpacing03)] = value; }

        [UserScopedSetting, DefaultSettingValue("4")]
        public double userStripeSpacing04 { get => (double)this[nameof(userStripeSpacing04)]; set => this[nameof(userStripeSpacing04)] = value; }

        [UserScopedSetting, DefaultSettingValue("4")]
        public double userStripeSpacing05 { get => (double)this[nameof(userStripeSpacing05)]; set => this[nameof(userStripeSpacing05)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public double userStripeStartOffset { get => (double)this[nameof(userStripeStartOffset)]; set => this[nameof(userStripeStartOffset)] = value; }

        [UserScopedSetting, DefaultSettingValue("0")]
        public double userStripeEndOffset { get => (double)this[nameof(userStripeEndOffset)]; set => this[nameof(userStripeEndOffset)] = value; }

        [UserScopedSetting, DefaultSettingValue("20")]
        public double userDivergeSpacing { get => (double)this[nameof(userDivergeSpacing)]; set => this[nameof(userDivergeSpacing)] = value; }

        [UserScopedSetting, DefaultSettingValue("20")]
        public double userSeparationSpacing { get => (double)this[nameof(userSeparationSpacing)]; set => this[nameof(userSeparationSpacing)] = value; }

        [UserScopedSetting, DefaultSettingValue("45")]
        public double userSeparationAngle { get => (double)this[nameof(userSeparationAngle)]; set => this[nameof(userSeparationAngle)] = value; }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool userStripe01 { get => (bool)this[nameof(userStripe01)]; set => this[nameof(userStripe01)] = value; }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool userStripe02 { get => (bool)this[nameof(userStripe02)]; set => this[nameof(userStripe02)] = value; }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool userStripe03 { get => (bool)this[nameof(userStripe03)]; set => this[nameof(userStripe03)] = value; }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool userStripe04 { get => (bool)this[nameof(userStripe04)]; set => this[nameof(userStripe04)] = value; }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool userStripe05 { get => (bool)this[nameof(userStripe05)]; set => this[nameof(userStripe05)] = value; }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool userMakeAllDistancesEqual { get => (bool)this[nameof(userMakeAllDistancesEqual)]; set => this[nameof(userMakeAllDistancesEqual)] = value; }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool userPointOffset { get => (bool)this[nameof(userPointOffset)]; set => this[nameof(userPointOffset)] = value; }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool userEdgeOfPavementCheckBox { get => (bool)this[nameof(userEdgeOfPavementCheckBox)]; set => this[nameof(userEdgeOfPavementCheckBox)] = value; }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool userBikeLaneGroupCheckBox { get => (bool)this[nameof(userBikeLaneGroupCheckBox)]; set => this[nameof(userBikeLaneGroupCheckBox)] = value; }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool userLengthCheckBox { get => (bool)this[nameof(userLengthCheckBox)]; set => this[nameof(userLengthCheckBox)] = value; }

        [UserScopedSetting, DefaultSettingValue("1.0")]
        public decimal userOffsetDistance { get => (decimal)this[nameof(userOffsetDistance)]; set => this[nameof(userOffsetDistance)] = value; }

        [UserScopedSetting, DefaultSettingValue("Stripes")]
        public string userGUIMode { get => (string)this[nameof(userGUIMode)]; set => this[nameof(userGUIMode)] = value; }

        [UserScopedSetting, DefaultSettingValue("Center")]
        public string userJustification { get => (string)this[nameof(userJustification)]; set => this[nameof(userJustification)] = value; }

        [UserScopedSetting, DefaultSettingValue("Entity Points")]
        public string userStripingMethod { get => (string)this[nameof(userStripingMethod)]; set => this[nameof(userStripingMethod)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userStripeElementId { get => (string)this[nameof(userStripeElementId)]; set => this[nameof(userStripeElementId)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userStripeStartPoint { get => (string)this[nameof(userStripeStartPoint)]; set => this[nameof(userStripeStartPoint)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userStripeEndPoint { get => (string)this[nameof(userStripeEndPoint)]; set => this[nameof(userStripeEndPoint)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userSeparationElement1Id { get => (string)this[nameof(userSeparationElement1Id)]; set => this[nameof(userSeparationElement1Id)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userSeparationElement2Id { get => (string)this[nameof(userSeparationElement2Id)]; set => this[nameof(userSeparationElement2Id)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userSeparationStartPoint { get => (string)this[nameof(userSeparationStartPoint)]; set => this[nameof(userSeparationStartPoint)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userSeparationEndPoint { get => (string)this[nameof(userSeparationEndPoint)]; set => this[nameof(userSeparationEndPoint)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userSeparationAlignmentName { get => (string)this[nameof(userSeparationAlignmentName)]; set => this[nameof(userSeparationAlignmentName)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userSeparationType { get => (string)this[nameof(userSeparationType)]; set => this[nameof(userSeparationType)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userSeparationMode { get => (string)this[nameof(userSeparationMode)]; set => this[nameof(userSeparationMode)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userDivergeElement1Id { get => (string)this[nameof(userDivergeElement1Id)]; set => this[nameof(userDivergeElement1Id)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userDivergeElement2Id { get => (string)this[nameof(userDivergeElement2Id)]; set => this[nameof(userDivergeElement2Id)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userDivergeStartPoint { get => (string)this[nameof(userDivergeStartPoint)]; set => this[nameof(userDivergeStartPoint)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userDivergeEndPoint { get => (string)this[nameof(userDivergeEndPoint)]; set => this[nameof(userDivergeEndPoint)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userDivergeAlignmentName { get => (string)this[nameof(userDivergeAlignmentName)]; set => this[nameof(userDivergeAlignmentName)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userDivergeType { get => (string)this[nameof(userDivergeType)]; set => this[nameof(userDivergeType)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userDivergeMode { get => (string)this[nameof(userDivergeMode)]; set => this[nameof(userDivergeMode)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userEndCapEntityId { get => (string)this[nameof(userEndCapEntityId)]; set => this[nameof(userEndCapEntityId)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userEndCapEntityStartPoint { get => (string)this[nameof(userEndCapEntityStartPoint)]; set => this[nameof(userEndCapEntityStartPoint)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userEndCapEntityEndPoint { get => (string)this[nameof(userEndCapEntityEndPoint)]; set => this[nameof(userEndCapEntityEndPoint)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userEndCapAlignmentName { get => (string)this[nameof(userEndCapAlignmentName)]; set => this[nameof(userEndCapAlignmentName)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userBikeLaneEntityId { get => (string)this[nameof(userBikeLaneEntityId)]; set => this[nameof(userBikeLaneEntityId)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userBikeLaneEntityStartPoint { get => (string)this[nameof(userBikeLaneEntityStartPoint)]; set => this[nameof(userBikeLaneEntityStartPoint)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userBikeLaneEntityEndPoint { get => (string)this[nameof(userBikeLaneEntityEndPoint)]; set => this[nameof(userBikeLaneEntityEndPoint)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userBikeLaneAlignmentName { get => (string)this[nameof(userBikeLaneAlignmentName)]; set => this[nameof(userBikeLaneAlignmentName)] = value; }

        [UserScopedSetting, DefaultSettingValue("By FreeForm Line")]
        public string userBikeLaneMode { get => (string)this[nameof(userBikeLaneMode)]; set => this[nameof(userBikeLaneMode)] = value; }

        [UserScopedSetting, DefaultSettingValue("Solid")]
        public string userBikeLaneType { get => (string)this[nameof(userBikeLaneType)]; set => this[nameof(userBikeLaneType)] = value; }

        [UserScopedSetting, DefaultSettingValue("4' 0\"")]
        public string userBikeLaneWidth { get => (string)this[nameof(userBikeLaneWidth)]; set => this[nameof(userBikeLaneWidth)] = value; }

        [UserScopedSetting, DefaultSettingValue("Left")]
        public string userBikeLaneJustification { get => (string)this[nameof(userBikeLaneJustification)]; set => this[nameof(userBikeLaneJustification)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userBikeLaneStartStation { get => (string)this[nameof(userBikeLaneStartStation)]; set => this[nameof(userBikeLaneStartStation)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userBikeLaneEndStation { get => (string)this[nameof(userBikeLaneEndStation)]; set => this[nameof(userBikeLaneEndStation)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userBikeLaneStationOffset { get => (string)this[nameof(userBikeLaneStationOffset)]; set => this[nameof(userBikeLaneStationOffset)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userBikeLaneComboBox { get => (string)this[nameof(userBikeLaneComboBox)]; set => this[nameof(userBikeLaneComboBox)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userLengthTextBox { get => (string)this[nameof(userLengthTextBox)]; set => this[nameof(userLengthTextBox)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userPayItemDatabaseLocation { get => (string)this[nameof(userPayItemDatabaseLocation)]; set => this[nameof(userPayItemDatabaseLocation)] = value; }

        [UserScopedSetting, DefaultSettingValue("")]
        public string userDocumentLocation { get => (string)this[nameof(userDocumentLocation)]; set => this[nameof(userDocumentLocation)] = value; }
    }
}
