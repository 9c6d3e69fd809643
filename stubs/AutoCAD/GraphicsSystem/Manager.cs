// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsSystem (see stubs/AutoCAD): holds the namespace that 014 imports (the
// stand-in's screen is StandIn.Display).
namespace Autodesk.AutoCAD.GraphicsSystem
{
    public sealed class Manager
    {
        private Manager() { }
    }
}
