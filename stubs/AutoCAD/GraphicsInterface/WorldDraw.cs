// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsInterface.WorldDraw (see stubs/AutoCAD): the stand-in's display
// context; what is drawn is kept as lines of text in Geometry.Drawn.
namespace Autodesk.AutoCAD.GraphicsInterface
{
    public class WorldDraw
    {
        public WorldDraw()
        {
            Geometry = new WorldGeometry(this);
        }

        public WorldGeometry Geometry { get; }
        public SubEntityTraits SubEntityTraits { get; } = new SubEntityTraits();
        public bool IsDragging => false;
        /// <summary>The stand-in never breaks off a drawing.</summary>
        public bool RegenAbort => false;
    }
}
