// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.DwgVersion (see stubs/AutoCAD); the stand-in writes one format.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum DwgVersion
    {
        Current = 0,
        AC1015 = 23,
        AC1021 = 27,
        AC1024 = 29,
        AC1027 = 31,
        AC1032 = 33,
        Newest = 33
    }
}
