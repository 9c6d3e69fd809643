// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsInterface.DrawableOverrule (see stubs/AutoCAD).
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.GraphicsInterface
{
    public abstract class DrawableOverrule : Overrule
    {
        /// <summary>The default hands on to the next overrule, or to the drawable's own drawing.</summary>
        public virtual bool WorldDraw(Drawable drawable, WorldDraw wd) => DrawChain.Continue(drawable, wd);
    }
}
