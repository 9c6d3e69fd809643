// Stand-in for Civil 3D's Autodesk.Civil.CorridorBaselineType (see stubs/Civil3D): a corridor's main baseline or an offset
// one.
namespace Autodesk.Civil
{
    public enum CorridorBaselineType
    {
        Main,
        Offset
    }
}
