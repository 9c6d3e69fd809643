// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.BoundingShapeType (see stubs/Civil3D): a part's outline.
namespace Autodesk.Civil.DatabaseServices
{
    public enum BoundingShapeType
    {
        Undefined = 0,
        Cylinder = 1,
        Box = 2,
        Sphere = 3
    }
}
