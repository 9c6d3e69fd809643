// Stand-in for Civil 3D's Autodesk.Civil.LinearUnitType (see stubs/Civil3D).
namespace Autodesk.Civil
{
    public enum LinearUnitType
    {
        Foot = 30,
        Meter = 31,
        Inch = 32,
        Mile = 33,
        Yard = 34,
        Millimeter = 35,
        Centimeter = 36,
        Decimeter = 37,
        Kilometer = 38
    }
}
