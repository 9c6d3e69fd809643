// Stand-in for AutoCAD's Autodesk.AutoCAD.GraphicsInterface.WorldGeometry (see stubs/AutoCAD): the stand-in does not render;
// each primitive becomes one line of text in Drawn ("<kind> <geometry> color <index>"), which the host prints as the screen.
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.GraphicsInterface
{
    public class WorldGeometry
    {
        private readonly WorldDraw owner;

        internal WorldGeometry(WorldDraw owner)
        {
            this.owner = owner;
        }

        /// <summary>The primitives drawn so far, in order.</summary>
        public List<string> Drawn { get; } = new List<string>();

        /// <summary>Records one primitive in the current colour (entities' own drawing uses it too).</summary>
        public void Record(string primitive) => Drawn.Add(primitive + " color " + owner.SubEntityTraits.Color);

        public bool WorldLine(Point3d start, Point3d end)
        {
            Record("line " + start + " " + end);
            return true;
        }

        public bool Polyline(Point3dCollection points, Vector3d normal, System.IntPtr subEntityMarker)
        {
            Record("polyline " + string.Join(" ", points.Select(p => (transforms.Count == 0 ? p : transforms.Peek() * p).ToString())));
            return true;
        }

        private readonly Stack<Matrix3d> transforms = new Stack<Matrix3d>();

        /// <summary>Later primitives are drawn through the transform (applied to Polyline's points).</summary>
        public bool PushModelTransform(Matrix3d matrix)
        {
            transforms.Push(transforms.Count == 0 ? matrix : transforms.Peek() * matrix);
            return true;
        }

        public bool PopModelTransform()
        {
            transforms.Pop();
            return true;
        }

        public bool Polygon(Point3dCollection points)
        {
            Record("polygon " + string.Join(" ", points.Select(p => p.ToString())));
            return true;
        }

        public bool Circle(Point3d center, double radius, Vector3d normal)
        {
            Record("circle " + center + " radius " + Point3d.Format(radius));
            return true;
        }

        public bool Text(Point3d position, Vector3d normal, Vector3d direction, double height, double width, double oblique, string message)
        {
            Record("text \"" + message + "\" at " + position + " height " + Point3d.Format(height));
            return true;
        }

        public bool Draw(Drawable drawable) => drawable.WorldDraw(owner);
    }
}
