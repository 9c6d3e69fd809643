// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.PointCollection (see stubs/Civil3D): the points the running
// subassembly adds at this station.
using System.Collections;
using System.Collections.Generic;

namespace Autodesk.Civil.DatabaseServices
{
    public class PointCollection : IEnumerable<Point>
    {
        private readonly List<Point> points = new List<Point>();

        public int Count => points.Count;
        public Point this[int index] => points[index];

        public Point Add(double offset, double elevation) => Add(offset, elevation, (string)null);

        public Point Add(double offset, double elevation, string code) => Add(offset, elevation, new[] { code });

        public Point Add(double offset, double elevation, string[] codes)
        {
            var point = new Point(points.Count, offset, elevation);
            point.Codes.Add(codes);
            points.Add(point);
            return point;
        }

        public void Clear() => points.Clear();

        public IEnumerator<Point> GetEnumerator() => points.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
