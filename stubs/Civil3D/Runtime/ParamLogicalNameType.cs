// Stand-in for Civil 3D's Autodesk.Civil.Runtime.ParamLogicalNameType (see stubs/Civil3D): the value a subassembly
// registers under a logical name in ParamsLong says which kind of target the corridor maps to it.
namespace Autodesk.Civil.Runtime
{
    public enum ParamLogicalNameType
    {
        None = 0,
        Surface = 1,
        OffsetTarget = 4,
        ElevationTarget = 5
    }
}
