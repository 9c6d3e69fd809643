// Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry.Plane (see stubs/AutoCAD): the plane through a point with a normal.
namespace Autodesk.AutoCAD.Geometry
{
    public class Plane
    {
        /// <summary>The XY plane through the origin.</summary>
        public Plane() : this(Point3d.Origin, Vector3d.ZAxis) { }

        public Plane(Point3d origin, Vector3d normal)
        {
            PointOnPlane = origin;
            Normal = normal.GetNormal();
        }

        public Point3d PointOnPlane { get; }
        public Vector3d Normal { get; }
    }
}
