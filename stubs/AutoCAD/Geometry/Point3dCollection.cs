// Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry.Point3dCollection (see stubs/AutoCAD).
using System.Collections;
using System.Collections.ObjectModel;

namespace Autodesk.AutoCAD.Geometry
{
    public class Point3dCollection : Collection<Point3d>
    {
        public Point3dCollection() { }

        public Point3dCollection(Point3d[] points)
        {
            foreach (Point3d p in points) Add(p);
        }

        /// <summary>As in AutoCAD, For Each without a type gives Object items.</summary>
        public new IEnumerator GetEnumerator() => base.GetEnumerator();
    }
}
