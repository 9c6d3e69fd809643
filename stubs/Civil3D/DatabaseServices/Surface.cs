// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Surface (see stubs/Civil3D): the base of the surfaces.
namespace Autodesk.Civil.DatabaseServices
{
    public abstract class Surface : Entity
    {
        /// <summary>The plane the surface is laid out in: the XY plane.</summary>
        public Autodesk.AutoCAD.Geometry.Plane GetPlane() => new Autodesk.AutoCAD.Geometry.Plane(Autodesk.AutoCAD.Geometry.Point3d.Origin, Autodesk.AutoCAD.Geometry.Vector3d.ZAxis);

        /// <summary>The surface's elevation at a plan point; throws outside the surface.</summary>
        public abstract double FindElevationAtXY(double x, double y);
    }
}
