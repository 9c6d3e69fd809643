// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.PartContextType (see stubs/Civil3D): the meanings of part data
// fields that the parts call (a field's context in the drawing file).
namespace Autodesk.Civil.DatabaseServices
{
    public enum PartContextType
    {
        Undefined = 0,
        SlabThickness_fnl,
        MergedSlabThickness_Y,
        BarrelHeight,
        StructFloorThickness
    }
}
