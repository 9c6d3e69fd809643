// Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices.DocumentLock (see stubs/AutoCAD): one thread, nothing to lock.
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public sealed class DocumentLock : DisposableWrapper
    {
        internal DocumentLock() { }
    }
}
