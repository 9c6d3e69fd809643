// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.DrawJig (see stubs/AutoCAD): after each input Editor.Drag draws the
// jig's WorldDraw as the preview.
using Autodesk.AutoCAD.GraphicsInterface;

namespace Autodesk.AutoCAD.EditorInput
{
    public abstract class DrawJig : Jig
    {
        protected internal abstract bool WorldDraw(WorldDraw draw);
    }
}
