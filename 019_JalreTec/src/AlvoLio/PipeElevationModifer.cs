/*
 * Sets the Z of a pipe's start or end point to a given elevation while keeping that end's X and Y,
 * by assigning a new Point3d; with a private constructor, only these static calls are used.
 */
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Runtime;
using Autodesk.AutoCAD.Geometry;

namespace AlvoLio
{
    public class PipeElevationModifer
    {
        private PipeElevationModifer()
        {
        }

        public static void StartElevation(Pipe pipe, double value)
        {
            pipe.StartPoint = new Point3d(pipe.StartPoint.X, pipe.StartPoint.Y, value);
        }

        public static void EndElevation(Pipe pipe, double value)
        {
            pipe.EndPoint = new Point3d(pipe.EndPoint.X, pipe.EndPoint.Y, value);
        }
    }
}
