// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.PartType (see stubs/Civil3D): the kinds of pipe network parts
// (a family's part type; Junction is 102, the manhole and slab structures the rules check by number).
namespace Autodesk.Civil.DatabaseServices
{
    public enum PartType
    {
        Undefined = 0,
        Pipe = 1,
        CircularStructure = 100,
        RectangularStructure = 101,
        Junction = 102
    }
}
