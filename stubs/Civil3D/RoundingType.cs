// Stand-in for Civil 3D's Autodesk.Civil.RoundingType (see stubs/Civil3D).
namespace Autodesk.Civil
{
    public enum RoundingType
    {
        RoundNormal = 0,
        RoundFromZero = 1,
        TruncateTowardZero = 2
    }
}
