// Stand-in for AutoCAD's Autodesk.AutoCAD.Publishing (see stubs/AutoCAD): holds the namespace that 014 imports (no part
// publishes).
namespace Autodesk.AutoCAD.Publishing
{
    public sealed class Publisher
    {
        private Publisher() { }
    }
}
