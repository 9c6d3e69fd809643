// The stand-in's screen: draws each entity of the current space through WorldDraw (so overrules act) and prints what
// was drawn, one primitive a line, after the entity's kind and handle.
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.GraphicsInterface;

namespace StandIn
{
    public static class Display
    {
        /// <summary>The entities shown highlighted (Entity.Highlight).</summary>
        public static readonly HashSet<Entity> Highlighted = new HashSet<Entity>();

        public static List<string> Draw(Entity entity)
        {
            var wd = new WorldDraw();
            if (entity.Visible) entity.WorldDraw(wd);
            return wd.Geometry.Drawn;
        }

        public static void Regen(Database db)
        {
            CommandLine.Write("\nRegenerating model.");
            var space = (BlockTableRecord)db.CurrentSpaceId.Target;
            foreach (ObjectId id in space)
                foreach (string primitive in Draw((Entity)id.Target))
                    CommandLine.Write("\n  " + id.Target.GetType().Name + " " + id.Handle + ": " + primitive);
        }
    }
}
