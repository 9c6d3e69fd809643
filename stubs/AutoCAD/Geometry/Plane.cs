// Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry.Plane (see stubs/AutoCAD): planes parallel to XY (the stand-in's
// geometry lies in them), their 2D coordinates measured from the origin along X and Y.
namespace Autodesk.AutoCAD.Geometry
{
    public class Plane
    {
        public Plane() : this(Point3d.Origin, Vector3d.ZAxis) { }

        public Plane(Point3d origin, Vector3d normal)
        {
            if (!normal.IsParallelTo(Vector3d.ZAxis)) throw new Runtime.Exception(Runtime.ErrorStatus.NotApplicable, "the stand-in has only planes parallel to XY");
            Origin = origin;
            Normal = normal.GetNormal();
        }

        public Point3d Origin { get; }
        public Vector3d Normal { get; }
    }
}
