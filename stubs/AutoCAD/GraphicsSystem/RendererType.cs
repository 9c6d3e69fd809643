// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsSystem.RendererType (see stubs/AutoCAD).
namespace Autodesk.AutoCAD.GraphicsSystem
{
    public enum RendererType
    {
        Default,
        Software,
        Hardware,
        FullRender
    }
}
