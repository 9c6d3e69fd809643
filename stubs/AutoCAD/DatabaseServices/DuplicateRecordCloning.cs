// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.DuplicateRecordCloning (see stubs/AutoCAD): what a clone does
// with a record whose name the destination already has.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum DuplicateRecordCloning
    {
        Ignore = 1,
        Replace = 2,
    }
}
