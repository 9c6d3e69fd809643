// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.DuplicateRecordCloning (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum DuplicateRecordCloning
    {
        NotApplicable = 0,
        Ignore = 1,
        Replace = 2
    }
}
