// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsInterface.ViewportDraw (see stubs/AutoCAD): the stand-in's one viewport.
namespace Autodesk.AutoCAD.GraphicsInterface
{
    public class ViewportDraw : WorldDraw
    {
        public Viewport Viewport { get; } = new Viewport();
    }
}
