// Stand-in for Civil 3D's Autodesk.Civil.Runtime.CorridorLayoutModeDisplay (see stubs/Civil3D).
namespace Autodesk.Civil.Runtime
{
    public enum CorridorLayoutModeDisplay
    {
        Normal = 0,
        Conditional = 4
    }
}
