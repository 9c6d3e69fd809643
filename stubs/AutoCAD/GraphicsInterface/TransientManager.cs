// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsInterface.TransientManager (see stubs/AutoCAD): keeps the transient
// graphics added (drawn over the drawing, never saved); the stand-in shows nothing, so they are only listed in Transients.
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.GraphicsInterface
{
    public class TransientManager
    {
        public static TransientManager CurrentTransientManager { get; } = new TransientManager();

        /// <summary>The drawables shown now.</summary>
        public List<Drawable> Transients { get; } = new List<Drawable>();

        public bool AddTransient(Drawable drawable, TransientDrawingMode mode, int subDrawingMode, IntegerCollection viewportNumbers)
        {
            if (Transients.Contains(drawable)) return false;
            Transients.Add(drawable);
            return true;
        }

        public bool EraseTransient(Drawable drawable, IntegerCollection viewportNumbers) => Transients.Remove(drawable);
    }
}
