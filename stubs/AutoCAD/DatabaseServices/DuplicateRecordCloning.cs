// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.DuplicateRecordCloning (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum DuplicateRecordCloning
    {
        NotApplicable,
        Ignore,
        Replace,
        XrefMangleName,
        MangleName
    }
}
