// Stand-in for Civil 3D's Autodesk.Civil.Settings.SettingsUnitZone (see stubs/Civil3D): the drawing's units.
namespace Autodesk.Civil.Settings
{
    public class SettingsUnitZone
    {
        public DrawingUnitType DrawingUnits { get; set; }
    }
}
