// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsInterface.ViewportDraw (see stubs/AutoCAD): a display context for one
// viewport; what is drawn is kept as text, like WorldDraw.
namespace Autodesk.AutoCAD.GraphicsInterface
{
    public class ViewportDraw : WorldDraw
    {
        public Viewport Viewport { get; } = new Viewport();
    }
}
