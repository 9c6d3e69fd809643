/*
 * Models a link as a chain of points: endpoint P0, then an ordered list of midpoints, then
 * endpoint P1. Setting an endpoint or adding a midpoint flags the point and records this link's
 * current Id on it through SetLinkRef. Set Id before attaching points; a later Id change does not
 * update references already recorded. Length, the step vectors, the elevation range and
 * translation all walk this chain. InsertMidpoint uses the DistToLine extensions to place a new
 * point in the segment whose line lies closest to it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace BelviRen.SaGeometryBase
{
    /// <summary>
    /// Represents a GSA Link in a Sub-assembly
    /// </summary>
    [Serializable]
    public class SaLinkBase
        : SaGeometryBase, ISaLinkBase
    {
        /// <summary>
        /// New links start with the Normal link type.
        /// </summary>
        public SaLinkBase() : base()
        {
            LinkType = LinkTypeEnum.Normal;
        }

        /// <summary>
        /// The endpoints appear labelled P1 and P2 in the text, and a missing endpoint prints as
        /// &lt;Null&gt;.
        /// </summary>
        public override string ToString()
        {
            return string.Format("LinkId = {0}; Code = {1}; Exists = {2}; P1 = {3}; P2 = {4}",
                Id.ToString(),
                Codes.ToString(),
                Exists.ToString(),
                (P0 == null ? "<Null>" : P0.Id.ToString() + "(" + P0.ToPoint().ToString() + ")"),
                (P1 == null ? "<Null>" : P1.Id.ToString() + "(" + P1.ToPoint().ToString() + ")"));
        }

        /// <summary>
        /// Assigning a point records this link's Id on it. Reassigning leaves the old point's
        /// record in place, and assigning the same point twice records the Id twice.
        /// </summary>
        public ISaPointBase P0
        {
            get { return this._P0; }
            set
            {
                this._P0 = value;
                if (this._P0 != null)
                {
                    this._P0.SetLinkRef(this.Id);
                }
            }
        }

        public ISaPointBase P1
        {
            get { return this._P1; }
            set
            {
                this._P1 = value;
                if (this._P1 != null)
                {
                    this._P1.SetLinkRef(this.Id);
                }
            }
        }
        private ISaPointBase _P0;
        private ISaPointBase _P1;

        /// <summary>
        /// Order matters: index 0 is the midpoint nearest P0 along the chain.
        /// </summary>
        protected List<ISaPointBase> MidPoints = new List<ISaPointBase>();

        public void ClearMidpoints()
        {
            MidPoints.Clear();
        }

        public LinkTypeEnum LinkType { get; set; }

        /// <summary>
        /// Returns 0 unless both endpoints are set and exist. With midpoints, the result is the sum
        /// of segment lengths: P0 (0,0), midpoint (3,4) and P1 (3,10) give 5 + 6 = 11. Without
        /// midpoints it is the straight P0 to P1 distance.
        /// </summary>
        public double Length()
        {
            double totalLength = 0.0;

            if (this.P0 != null && this.P1 != null && this.P0.Exists && this.P1.Exists)
            {
                if (this.IsComplex())
                {
                    List<Point> linkPts = new List<Point>();
                    linkPts.AddRange(this.MidPoints.Select(p => p.ToPoint()));
                    linkPts.Add(this.P1.ToPoint());
                    Point lastPt = this.P0.ToPoint();
                    foreach (Point linkPt in linkPts)
                    {
                        Vector midVect = linkPt - lastPt;
                        totalLength += midVect.Length;
                        lastPt = linkPt;
                    }
                }
                else
                {
                    Vector v = this.ToVector();
                    totalLength = v.Length;
                }
            }
            return totalLength;
        }

        /// <summary>
        /// Ignores midpoints and gives the straight difference P1 minus P0. If either endpoint is
        /// null, it returns the zero vector.
        /// </summary>
        public Vector ToVector()
        {
            if (this.P0 != null && this.P1 != null)
                return (this.P1.ToPoint() - this.P0.ToPoint());
            else
                return new Vector(0.0, 0.0);
        }

        /// <summary>
        /// The steps along the link, point to point: from P0 to P1, or from P1 back to P0 when
        /// fromP1.
        /// </summary>
        public List<Vector> ToVector2Ds(bool fromP1)
        {
            List<Point> pts = GetAllPoints().Select(p => p.ToPoint()).ToList();
            if (fromP1) pts.Reverse();
            // n chain points give n−1 steps. For example, P0 (0,0) and P1 (3,4) give [(3,4)], or
            // [(−3,−4)] when fromP1 is set.
            return Enumerable.Range(1, Math.Max(pts.Count - 1, 0)).Select(i => pts[i] - pts[i - 1]).ToList();
        }

        /// <summary>
        /// Hands out the live list, so changes made by the caller change this link.
        /// </summary>
        public List<ISaPointBase> GetMidPoints()
        {
            return MidPoints;
        }

        public void AddMidpoints(IEnumerable<ISaPointBase> points)
        {
            if (points != null && points.Count() > 0)
            {
                // Materialising the sequence ensures the flagged points are the same objects
                // appended below. New midpoints go at the end, next to P1. Null or empty input
                // does nothing.
                points = points.ToList();
                foreach (var p in points)
                {
                    p.IsLinkMidpoint = true;
                    p.SetLinkRef(this.Id);
                }

                this.MidPoints.AddRange(points);
            }
        }

        public void AddMidpoint(ISaPointBase point)
        {
            point.IsLinkMidpoint = true;
            point.SetLinkRef(this.Id);
            this.MidPoints.Add(point);
        }

        /// <summary>
        /// A link counts as complex as soon as it has one midpoint.
        /// </summary>
        public bool IsComplex()
        {
            return this.MidPoints.Count > 0;
        }

        public bool GetHighLowZ(out double HighZ, out double LowZ)
        {
            HighZ = double.NaN;
            LowZ = double.NaN;
            // Only links with positive length are scanned, so a zero-length link returns false
            // with both outputs NaN.
            if (this.Length() > 0)
            {
                // Union drops repeated references and nulls are filtered. Elevations 2, 5 and 3
                // give HighZ = 5 and LowZ = 2.
                IEnumerable<ISaPointBase> pts = new ISaPointBase[] { this.P0, this.P1 }.Union(this.MidPoints);

                foreach (ISaPointBase p in pts.Where(p => p != null))
                {
                    if (double.IsNaN(HighZ) || p.Elevation > HighZ)
                        HighZ = p.Elevation;

                    if (double.IsNaN(LowZ) || p.Elevation < LowZ)
                        LowZ = p.Elevation;
                }
            }

            return !(double.IsNaN(HighZ) || double.IsNaN(LowZ));
        }

        public void Translate(Vector vect)
        {
            // Union ensures a point object that appears twice in the chain is moved only once.
            // Points are moved whether or not they exist.
            IEnumerable<ISaPointBase> pts = new ISaPointBase[] { this.P0, this.P1 }.Union(this.MidPoints);

            foreach (ISaPointBase pt in pts.Where(p => p != null))
                pt.FromPoint(pt.ToPoint() + vect);
        }

        public bool LinkEndpointsExist()
        {
            return (this.P0 != null && this.P0.Exists && this.P1 != null && this.P1.Exists);
        }

        /// <summary>
        /// Always returns a new list of at least two entries in chain order. Endpoints are included
        /// even when null.
        /// </summary>
        public List<ISaPointBase> GetAllPoints()
        {
            List<ISaPointBase> ptList = new List<ISaPointBase>();
            ptList.Add(P0);
            if (MidPoints != null && MidPoints.Count > 0)
            {
                ptList.AddRange(MidPoints);
            }
            ptList.Add(P1);
            return ptList;
        }

        /// <summary>
        /// Removes only the first occurrence. The point keeps its midpoint flag and its link
        /// references.
        /// </summary>
        public void RemoveMidpoint(ISaPointBase point)
        {
            if (MidPoints.Contains(point))
            {
                MidPoints.Remove(point);
            }
        }

        public void RemoveMidpoints(IEnumerable<ISaPointBase> points)
        {
            if (points != null && points.Count() > 0)
            {
                // Removes every occurrence of each given point.
                MidPoints.RemoveAll(p => points.Contains(p));
            }
        }

        public override void ConvertToInvoked(string InvokedSaName, int ActualId, int ActualGeomId)
        {
            base.ConvertToInvoked(InvokedSaName, ActualId, ActualGeomId);

            // Only midpoints with a negative Id are converted, each with the same actual Id and
            // geometry Id as the link. Endpoints are not touched here.
            foreach (ISaPointBase midPt in this.GetMidPoints().Where(p => p.Id < 0))
            {
                midPt.ConvertToInvoked(InvokedSaName, ActualId, ActualGeomId);
            }
        }

        public void InsertMidpoint(ISaPointBase point)
        {
            IEnumerable<ISaPointBase> ptList = GetAllPoints();
            int seg = -1;
            double lastDist = double.NaN;
            // Segment k joins chain point k to chain point k+1. It is measured to the infinite
            // line through those points, not to the segment itself. On a tie the earlier segment
            // wins.
            for (int i = 1; i < ptList.Count(); i++)
            {
                double dist = point.DistToLine(ptList.ElementAt(i - 1), ptList.ElementAt(i));
                if (double.IsNaN(lastDist) || dist < lastDist)
                {
                    lastDist = dist;
                    seg = i - 1;
                }
            }

            if (seg >= 0)
            {
                point.IsLinkMidpoint = true;
                point.SetLinkRef(this.Id);

                // Because chain point 0 is P0, inserting at midpoint index k places the point
                // between chain points k and k+1. For example, with P0, m0 and P1, seg 1 lands
                // after m0, which equals the count and so is appended.
                if (seg == MidPoints.Count)
                {
                    MidPoints.Add(point);
                }
                else
                {
                    MidPoints.Insert(seg, point);
                }
            }
        }
    }

    static class TempPtGeomExtensions
    {
        public static double DistToLine(this ISaPointBase refPt, ISaPointBase P0, ISaPointBase P1)
        {
            return DistToLine(refPt.ToPoint(), P0.ToPoint(), P1.ToPoint());
        }

        /// <summary>
        /// A vertical line (equal X, including coincident points) returns the horizontal gap to P0.
        /// Otherwise the slope-intercept form is used. For example, the line through (0,0) and
        /// (2,2) has m = 1 and b = 0, so (0,2) lies 2/√2 ≈ 1.414 away.
        /// </summary>
        public static double DistToLine(this Point refPt, Point P0, Point P1)
        {
            Vector v = P1 - P0;
            if (v.X == 0)
                return Math.Abs(refPt.X - P0.X);

            double m = v.Y / v.X;
            double b = P1.Y - (m * P1.X);

            return Math.Abs(refPt.Y - (m * refPt.X) - b) / Math.Sqrt(m * m + 1);
        }
    }
}
