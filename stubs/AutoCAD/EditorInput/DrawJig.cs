// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.DrawJig (see stubs/AutoCAD): after each sample the jig draws its
// preview into a fresh WorldDraw (nothing is shown; the stand-in has no screen).
using Autodesk.AutoCAD.GraphicsInterface;

namespace Autodesk.AutoCAD.EditorInput
{
    public abstract class DrawJig : Jig
    {
        protected abstract bool WorldDraw(WorldDraw draw);

        internal override void RunUpdate() => WorldDraw(new WorldDraw());
    }
}
