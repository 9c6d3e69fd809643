using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.Utilities.BaseGeometry;

namespace BelviRen.Utilities.Geometry.Polygons
{
    /// <summary>
    /// The points of a line grid, each with an id (its index) and the caller's info. When asked,
    /// a point within GMPoint2d.PointEqualTol of one already held is merged into it: the existing
    /// id is returned and the duplicate handler is told.
    /// </summary>
    public class GMPointGrid2d
    {
        public class GridPoint
        {
            public GridPoint(int id, GMPoint2d point, object info)
            {
                Id = id;
                Point = point;
                Info = info;
            }

            public int Id { get; private set; }

            public GMPoint2d Point { get; private set; }

            public object Info { get; set; }
        }

        private const double CellWidth = GMPoint2d.PointEqualTol * 16;
        private readonly List<GridPoint> points = new List<GridPoint>();
        private readonly Dictionary<Tuple<long, long>, List<int>> cells = new Dictionary<Tuple<long, long>, List<int>>();
        private readonly object sync = new object();

        public GMPointGrid2d()
        {
            Bounds = new Bounds();
        }

        public Bounds Bounds { get; private set; }

        public IEnumerable<GridPoint> GridPoints
        {
            get { return points; }
        }

        public IEnumerable<int> PointIndices
        {
            get { return Enumerable.Range(0, points.Count); }
        }

        /// <summary>The coordinates of the point with this id.</summary>
        public GMPoint2d this[int id]
        {
            get { return points[id].Point; }
        }

        public GridPoint GetPoint(int id)
        {
            return points[id];
        }

        public void Reset()
        {
            points.Clear();
            cells.Clear();
            Bounds.Reset();
        }

        public string GetSpaceStatistics(string caption)
        {
            return string.Format("GMPointGrid2d {0}\n\tPoints count = {1}\n\tCells count = {2}\n", caption, points.Count, cells.Count);
        }

        public int AddPoint(GMPoint2d pt, object info, bool mergeDuplicates, Action<GridPoint, object> duplicatePointHandler = null)
        {
            lock (sync)
            {
                long cx = (long)Math.Floor(pt.X / CellWidth), cy = (long)Math.Floor(pt.Y / CellWidth);
                if (mergeDuplicates)
                {
                    for (long i = cx - 1; i <= cx + 1; i++)
                        for (long j = cy - 1; j <= cy + 1; j++)
                        {
                            List<int> ids;
                            if (!cells.TryGetValue(Tuple.Create(i, j), out ids)) continue;
                            foreach (int id in ids)
                                if (points[id].Point.EqualPoint(pt))
                                {
                                    if (duplicatePointHandler != null) duplicatePointHandler(points[id], info);
                                    return id;
                                }
                        }
                }
                int newId = points.Count;
                points.Add(new GridPoint(newId, pt, info));
                List<int> cell;
                Tuple<long, long> key = Tuple.Create(cx, cy);
                if (!cells.TryGetValue(key, out cell)) cells[key] = cell = new List<int>();
                cell.Add(newId);
                Bounds.Update(pt);
                return newId;
            }
        }

        /// <summary>Adds the points in order and returns their ids in the same order.</summary>
        public IEnumerable<int> AddPoints_Concurrent(IEnumerable<GMPoint2d> pts, bool mergeDuplicates)
        {
            return pts.Select(p => AddPoint(p, null, mergeDuplicates)).ToList();
        }
    }
}
