// Stand-in for Civil 3D's Autodesk.Civil.ApplicationServices.CivilApplication (see stubs/Civil3D). It holds the namespace
// that 002 imports; members come with the parts that call them.
namespace Autodesk.Civil.ApplicationServices
{
    public static class CivilApplication
    {
    }
}
