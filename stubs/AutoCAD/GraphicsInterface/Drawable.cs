// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsInterface.Drawable (see stubs/AutoCAD): WorldDraw runs the registered
// DrawableOverrules (while Overrule.Overruling is on), the last of them handing on to the object's own SubWorldDraw.
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.GraphicsInterface
{
    public abstract class Drawable : RXObject
    {
        /// <summary>The object's id when it is a database object in a drawing, else null.</summary>
        public Autodesk.AutoCAD.DatabaseServices.ObjectId Id => (this as Autodesk.AutoCAD.DatabaseServices.DBObject)?.ObjectId ?? Autodesk.AutoCAD.DatabaseServices.ObjectId.Null;

        public bool WorldDraw(WorldDraw wd)
        {
            short color = wd.SubEntityTraits.Color;
            wd.SubEntityTraits.Color = TraitColor(color);
            var chain = new DrawChain(this, Overrule.Applicable<DrawableOverrule>(this));
            DrawChain.Active.Push(chain);
            try
            {
                return chain.Next(wd);
            }
            finally
            {
                DrawChain.Active.Pop();
                wd.SubEntityTraits.Color = color;
            }
        }

        /// <summary>Draws the object itself into wd.</summary>
        protected internal virtual bool SubWorldDraw(WorldDraw wd) => true;

        /// <summary>The colour the object draws in (entities: their own).</summary>
        internal virtual short TraitColor(short inherited) => inherited;
    }

    /// <summary>The stand-in's own: the overrules still to run for one drawable being drawn.</summary>
    internal sealed class DrawChain
    {
        [System.ThreadStatic] private static Stack<DrawChain> active;
        private readonly Drawable drawable;
        private readonly List<DrawableOverrule> overrules;
        private int next;

        public DrawChain(Drawable drawable, List<DrawableOverrule> overrules)
        {
            this.drawable = drawable;
            this.overrules = overrules;
        }

        public static Stack<DrawChain> Active => active ?? (active = new Stack<DrawChain>());

        public bool Next(WorldDraw wd) =>
            next < overrules.Count ? overrules[next++].WorldDraw(drawable, wd) : drawable.SubWorldDraw(wd);

        /// <summary>What DrawableOverrule.WorldDraw's default does: hand on to the next overrule or the drawable itself.</summary>
        public static bool Continue(Drawable drawable, WorldDraw wd)
        {
            foreach (DrawChain chain in Active)
                if (chain.drawable == drawable) return chain.Next(wd);
            return drawable.SubWorldDraw(wd);
        }
    }
}
