// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.DomainType (see stubs/Civil3D): pipes or structures.
namespace Autodesk.Civil.DatabaseServices
{
    public enum DomainType
    {
        Pipe = 1,
        Structure = 2
    }
}
