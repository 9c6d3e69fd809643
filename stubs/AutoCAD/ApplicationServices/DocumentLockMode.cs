// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices.DocumentLockMode (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.ApplicationServices
{
    public enum DocumentLockMode
    {
        NotLocked = 0,
        AutoWrite = 1,
        NotLockedWrite = 2,
        Write = 4,
        ProtectedAutoWrite = 20,
        Read = 32,
        ExclusiveWrite = 64
    }
}
