// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.DrawJig (see stubs/AutoCAD): after each sample the jig draws its
// preview into a fresh WorldDraw (nothing is shown; the stand-in has no screen).
using Autodesk.AutoCAD.GraphicsInterface;

namespace Autodesk.AutoCAD.EditorInput
{
    public abstract class DrawJig : Jig
    {
        protected abstract bool WorldDraw(WorldDraw draw);

        /// <summary>The jig's preview, printed on the command line (the stand-in has no screen).</summary>
        internal override void RunUpdate()
        {
            var draw = new WorldDraw();
            WorldDraw(draw);
            foreach (string drawn in draw.Geometry.Drawn) StandIn.CommandLine.Write("\nPreview: " + drawn);
        }
    }
}
