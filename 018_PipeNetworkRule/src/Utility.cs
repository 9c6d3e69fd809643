using Autodesk.AutoCAD.Geometry;

namespace C3DPipeNetworkRules
{
    /// <summary>
    /// Geometry helpers of the rules.
    /// </summary>
    public static class Utility
    {
        /// <summary>
        /// The point at the distance from the base point in the plan direction angle (radians from the X axis); Z is kept.
        /// </summary>
        public static Point3d PolarPoint(Point3d basePoint, double angle, double distance)
        {
            return new Point3d(basePoint.X + distance * System.Math.Cos(angle), basePoint.Y + distance * System.Math.Sin(angle), basePoint.Z);
        }
    }
}
