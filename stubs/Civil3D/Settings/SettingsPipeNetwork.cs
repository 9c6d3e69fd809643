// Stand-in for Civil 3D's Autodesk.Civil.Settings.SettingsPipeNetwork (see stubs/Civil3D): the pipe network ambient settings;
// only the distance format is here (precision 2, normal rounding, minus sign for negatives, the drawing's unit).
namespace Autodesk.Civil.Settings
{
    public class SettingsPipeNetwork
    {
        internal SettingsPipeNetwork(LinearUnitType unit)
        {
            Distance = new SettingsDistance(unit);
        }

        public SettingsDistance Distance { get; }
    }
}
