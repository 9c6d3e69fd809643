/*
 * Represents a point on a cross-section by its station, offset and elevation. It is built either
 * as all zeros or from a 3D point whose X, Y and Z become the station, offset and elevation. The
 * 2D conversions and CompareTo use only offset and elevation, so station plays no part in ordering
 * or matching. The list and extension classes treat that pair as the point's location in the
 * section plane. GetActualElevation is virtual, so derived types can report a different elevation.
 */
using System;
using System.Linq;
using System.Windows;

using fastJSON;

using BelviRen.Extensions;
using BelviRen.Utilities.BaseGeometry;

namespace BelviRen.Utilities.Geometry.Polygons
{
    public class SectionPointData : SectionObjectBase
    {
        #region Properties

        public double Station
        { get; set; } // Local station on the survey line where the station value is known

        public double Offset
        { get; set; } // Lateral offset from survey line

        public double Elevation
        { get; set; }

        #endregion

        #region Constructors

        public SectionPointData()
        {
            Station = 0;
            Offset = 0;
            Elevation = 0;
        }

        /// <summary>
        /// The section and the code string are handed to the base class.
        /// </summary>
        public SectionPointData(GMPoint3d pnt3d, SectionData sec, string codes) : base(sec, codes)
        {
            Station = pnt3d.X;
            Offset = pnt3d.Y;
            Elevation = pnt3d.Z;
        }

        #endregion

        #region Public Methods

        public GMPoint2d ToOffsetElevation()
        {
            return new GMPoint2d(Offset, Elevation);
        }

        /// <summary>
        /// The WPF Point is what the extension methods use for vector subtraction; X holds the
        /// offset and Y the elevation.
        /// </summary>
        internal Point ToPoint()
        {
            return new Point(Offset, Elevation);
        }

        #region Virtual Methods

        public virtual double GetActualElevation()
        {
            return Elevation;
        }

        #endregion

        public int CompareTo(SectionPointData other)
        {
            // Rounding to 9 decimals makes values that differ only beyond that precision equal, so
            // offsets 1.0000000001 and 1.0 compare as 0. Points are ordered by offset, with
            // elevation breaking ties.
            const int roundDigits = 9;

            double o0 = Math.Round(this.Offset, roundDigits);
            double e0 = Math.Round(this.Elevation, roundDigits);
            double o1 = Math.Round(other.Offset, roundDigits);
            double e1 = Math.Round(other.Elevation, roundDigits);

            var cmp = o0.CompareTo(o1);
            if (cmp != 0) return cmp;
            return e0.CompareTo(e1);
        }

        #endregion
    }
}
