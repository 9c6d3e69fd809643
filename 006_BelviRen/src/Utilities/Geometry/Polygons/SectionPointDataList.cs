/*
 * A list of section points whose bulk operations identify a point by its offset and elevation.
 * AddRangeUnique merges in another list, and SortAndRemoveDuplicates sorts the points and then
 * collapses those at the same location. Both rely on SectionPointData.CompareTo or the same
 * 9-digit rounding, so points that compare equal are treated as one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Windows;

using BelviRen.Extensions;
using BelviRen.Utilities.BaseGeometry;

namespace BelviRen.Utilities.Geometry.Polygons
{
    public class SectionPointDataList : SectionObjectList<SectionPointData>
    {
        #region Methods

        public IEnumerable<GMPoint2d> ToOffsetElevationList()
        {
            var o1e1s = this.Select(p => p.ToOffsetElevation()).ToList();
            return o1e1s;
        }

        public SectionPointDataList AddRangeUnique(SectionPointDataList inList)
        {
            var outList = new SectionPointDataList();

            foreach (var pt in inList)
            {
                // An existing point at the same rounded offset and elevation is reused instead of
                // the incoming one, and unmatched points are appended to this list. The returned
                // list follows inList's order but holds the instances now stored here, so repeats
                // within inList map to the copy added first.
                var index = FindLastIndex(p => p.CompareTo(pt) == 0);
                if (index >= 0)
                {
                    outList.Add(this[index]);
                }
                else
                {
                    Add(pt);
                    outList.Add(pt);
                }
            }
            return outList;
        }
        
        public void SortAndRemoveDuplicates()
        {
            // GroupBy keeps groups in the order their keys first appear, so sorting first makes
            // the deduplicated list come out ordered.
            OrderByOffsetElevation();
            RemoveDuplicates();
        }

        public void OrderByOffsetElevation()
        {
            Sort((p1, p2) => p1.CompareTo(p2));
        }

        public void RemoveDuplicates()
        {
            // Group the points that share the same location
            var groups = this.GroupBy(p =>
            {
                // This uses the same 9-digit rounding as CompareTo, so points that compare equal
                // fall into the same group.
                double k1 = Math.Round(p.Offset, 9);
                double k2 = Math.Round(p.Elevation, 9);
                return new { k1, k2 };
            });

            var outList = new SectionPointDataList();

            foreach (var group in groups)
            {
                // The first non-null point of each group is kept, and the other points are
                // dropped. The kept point's Code is overwritten with the group's distinct
                // non-empty codes joined by ", ", so "EP", "", "EP" and "CL" become "EP, CL".
                var outPoint = group.ToList().Find(p => p.IsNotNull());
                outPoint.Code = String.Join(", ", group.Select(p => p.Code)
                                                       .Where(c => !c.IsNullOrEmpty())
                                                       .Distinct());
                outList.Add(outPoint);
            }

            // Clearing and refilling keeps this same list instance for anyone already holding a
            // reference to it.
            this.Clear();
            this.AddRange(outList);
        }

        #endregion
    }
}
