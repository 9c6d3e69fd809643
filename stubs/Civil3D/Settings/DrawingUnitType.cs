// Stand-in for Civil 3D's Autodesk.Civil.Settings.DrawingUnitType (see stubs/Civil3D).
namespace Autodesk.Civil.Settings
{
    public enum DrawingUnitType
    {
        Feet = 30,
        Meters = 31
    }
}
