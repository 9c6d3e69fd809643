/*
 * An axis-aligned rectangle stored as four min/max doubles, used to collect the extent of points
 * and boxes and then query, move or resize it. An "empty" box is one whose min exceeds its max;
 * Reset creates this state so the first Update sets all four edges. Most mutators change the
 * instance and return it so calls can be chained, while the Get* variants work on a copy made with
 * the copy constructor. Point tests allow a tolerance of GMPoint2d.PointEqualTol beyond each edge.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace BelviRen.Utilities.BaseGeometry
{
    [Serializable]
    public class Bounds
    {
        /// <summary>
        /// Every call returns its own copy of the empty bounds, so Update, Translate or Set on it
        /// leaves what later callers get empty.
        /// </summary>
        public static Bounds Empty { get { return new Bounds(_Empty); } }
        private static Bounds _Empty = new Bounds();

        public double minX { get; set; }

        public double minY { get; set; }

        public double maxX { get; set; }

        public double maxY { get; set; }

        /// <summary>
        /// Sets min to double.MaxValue and max to double.MinValue so any real coordinate beats
        /// both; e.g. after Reset, Update(3, 5) gives minX = maxX = 3 and minY = maxY = 5.
        /// </summary>
        public Bounds Reset()
        {
            minX = minY = double.MaxValue;
            maxX = maxY = double.MinValue;
            return this;
        }

        public Bounds()
        {
            Reset();
        }

        public Bounds(double minX, double minY, double maxX, double maxY)
        {
            this.minX = minX;
            this.minY = minY;
            this.maxX = maxX;
            this.maxY = maxY;
        }

        public Bounds(Bounds other)
        {
            Set(other);
        }

        public Bounds(IEnumerable<GMPoint2d> pts)
        {
            Reset();
            Update(pts);
        }

        public Bounds Set(Bounds other)
        {
            minX = other.minX;
            minY = other.minY;
            maxX = other.maxX;
            maxY = other.maxY;
            return this;
        }

        public bool IsEmpty()
        {
            // A box that holds a single point has min equal to max and is not empty.
            return minX > maxX || minY > maxY;
        }

        public Bounds Update(Bounds other)
        {
            if (other.minX < minX) minX = other.minX;
            if (other.minY < minY) minY = other.minY;
            if (other.maxX > maxX) maxX = other.maxX;
            if (other.maxY > maxY) maxY = other.maxY;
            return this;
        }

        public Bounds Update(Point pt)
        {
            return Update(pt.X, pt.Y);
        }

        public Bounds Update(GMPoint2d pt)
        {
            return Update(pt.X, pt.Y);
        }

        public Bounds Update(IEnumerable<GMPoint2d> pts)
        {
            // The sequence is copied into a list before the loop, so it is enumerated once.
            pts.ToList().ForEach(pt => Update(pt));
            return this;
        }

        public Bounds Update(double x, double y)
        {
            if (x < minX) minX = x;
            if (y < minY) minY = y;
            if (x > maxX) maxX = x;
            if (y > maxY) maxY = y;
            return this;
        }

        public GMPoint2d BottomLeft { get { return new GMPoint2d(minX, minY); } }

        public GMPoint2d BottomRight { get { return new GMPoint2d(maxX, minY); } }

        public GMPoint2d TopLeft { get { return new GMPoint2d(minX, maxY); } }

        public GMPoint2d TopRight { get { return new GMPoint2d(maxX, maxY); } }

        public GMPoint2d Center { get { return new GMPoint2d(minX + 0.5 * Width, minY + 0.5 * Height); } }

        public GMPoint2d BottomCenter { get { return new GMPoint2d(minX + 0.5 * Width, minY); } }

        public GMPoint2d TopCenter { get { return new GMPoint2d(minX + 0.5 * Width, maxY); } }

        public GMPoint2d LeftCenter { get { return new GMPoint2d(minX, minY + 0.5 * Height); } }

        public GMPoint2d RightCenter { get { return new GMPoint2d(maxX, minY + 0.5 * Height); } }

        public IEnumerable<GMPoint2d> CornerPoints { get { return new[] { BottomLeft, BottomRight, TopRight, TopLeft }; } }

        public IEnumerable<GMPoint2d> BorderPoints { get { return new[] { BottomLeft, BottomRight, TopRight, TopLeft, BottomLeft }; } }

        public Bounds GetTranslated(double x, double y)
        {
            return new Bounds(this).Translate(x, y);
        }

        public Bounds Translate(double x, double y)
        {
            minX += x;
            maxX += x;
            minY += y;
            maxY += y;
            return this;
        }

        public Bounds GetScaled(double sf)
        {
            return new Bounds(this).Scale(sf);
        }

        /// <summary>
        /// Scales about the box centre rather than the origin. For (0,0)-(4,2) with sf 2: the
        /// centre is (2,1), shifting gives (-2,-1)-(2,1), scaling gives (-4,-2)-(4,2), and shifting
        /// back gives (-2,-1)-(6,3).
        /// </summary>
        public Bounds Scale(double sf)
        {
            var centX = 0.5 * (minX + maxX);
            var centY = 0.5 * (minY + maxY);
            Translate(-centX, -centY);

            minX = minX * sf;
            maxX = maxX * sf;
            minY = minY * sf;
            maxY = maxY * sf;

            Translate(centX, centY);

            return this;
        }

        public Bounds GetExpandedBy(double borderWidth)
        {
            return new Bounds(this).ExpandBy(borderWidth);
        }

        /// <summary>
        /// A negative width shrinks the box instead.
        /// </summary>
        public Bounds ExpandBy(double borderWidth)
        {
            minX -= borderWidth;
            maxX += borderWidth;
            minY -= borderWidth;
            maxY += borderWidth;
            return this;
        }

        public Bounds GetShrunkBy(double borderWidth)
        {
            return new Bounds(this).ShrinkBy(borderWidth);
        }

        /// <summary>
        /// If the border exceeds half the width or height, min passes max and IsEmpty becomes true.
        /// For example, width 4 with ShrinkBy(3) gives minX 3 and maxX 1, so Width reads 0.
        /// </summary>
        public Bounds ShrinkBy(double borderWidth)
        {
            minX += borderWidth;
            maxX -= borderWidth;
            minY += borderWidth;
            maxY -= borderWidth;
            return this;
        }

        public bool IsLessThan(Bounds other)
        {
            // True when any edge of this box lies inside the matching edge of other, so this box
            // does not cover other on at least one side.
            return minX > other.minX || maxX < other.maxX || minY > other.minY || maxY < other.maxY;
        }

        public bool IsPointInside(GMPoint2d pt)
        {
            // Points up to PointEqualTol outside an edge still count as inside.
            return !IsPointLeftOf(pt) && !IsPointRightOf(pt) && !IsPointAbove(pt) && !IsPointBelow(pt);
        }

        public bool IsPointLeftOf(GMPoint2d pt)
        {
            return pt.X - minX < -GMPoint2d.PointEqualTol;
        }

        public bool IsPointRightOf(GMPoint2d pt)
        {
            return pt.X - maxX > GMPoint2d.PointEqualTol;
        }

        public bool IsPointBelow(GMPoint2d pt)
        {
            return pt.Y - minY < -GMPoint2d.PointEqualTol;
        }

        public bool IsPointAbove(GMPoint2d pt)
        {
            return pt.Y - maxY > GMPoint2d.PointEqualTol;
        }

        public bool IsLineOutside(IEnumerable<GMPoint2d> linePts)
        {
            // True only when every point is beyond the same edge. Points spread over different
            // sides give false even if the line misses the box, and an empty sequence gives true.
            return linePts.All(p => IsPointLeftOf(p)) ||
                linePts.All(p => IsPointRightOf(p)) ||
                linePts.All(p => IsPointBelow(p)) ||
                linePts.All(p => IsPointAbove(p));
        }

        /// <summary>
        /// Empty boxes report 0 rather than the large negative difference left by Reset.
        /// </summary>
        public double Width { get { return IsEmpty() ? 0.0 : maxX - minX; } }

        public double Height { get { return IsEmpty() ? 0.0 : maxY - minY; } }
    }
}
