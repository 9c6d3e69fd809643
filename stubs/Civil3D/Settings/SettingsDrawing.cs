// Stand-in for Civil 3D's Autodesk.Civil.Settings.SettingsDrawing (see stubs/Civil3D): the drawing settings (units and zone).
namespace Autodesk.Civil.Settings
{
    public class SettingsDrawing
    {
        internal SettingsDrawing(DrawingUnitType units)
        {
            UnitZoneSettings = new SettingsUnitZone { DrawingUnits = units };
        }

        public SettingsUnitZone UnitZoneSettings { get; }
    }
}
