// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsSystem.GraphicsKernel (see stubs/AutoCAD): plain, no renderer.
namespace Autodesk.AutoCAD.GraphicsSystem
{
    public class GraphicsKernel
    {
        internal GraphicsKernel() { }
    }
}
