// Stand-in for Civil 3D's Autodesk.Civil.Roadway.DatabaseServices.FeatureLinePoint (see stubs/Civil3D): one point of a
// corridor feature line.
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.Civil.Roadway.DatabaseServices
{
    public class FeatureLinePoint
    {
        internal FeatureLinePoint(Point3d xyz)
        {
            XYZ = xyz;
        }

        public Point3d XYZ { get; }
    }
}
