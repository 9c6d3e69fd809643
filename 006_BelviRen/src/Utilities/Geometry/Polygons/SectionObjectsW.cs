/*
 * Section geometry objects. Links are two-point segments, shapes either collect links or wrap an
 * end-area polygon, and code dictionaries index objects under each comma-separated code. Shapes
 * convert to offset/elevation point lists that can be closed by repeating the first point. The
 * end-area subclass takes its points from the polygon and its style codes from ShapeStyles rather
 * than Code.
 */
using System.Collections.Generic;
using System.Linq;

using BaseGeometry = BelviRen.Utilities.BaseGeometry;

namespace BelviRen.Utilities.Geometry.Polygons
{
    public class SectionShapeData : SectionObjectBase
    {
        /// <summary>
        /// Only this constructor creates Links. The other one leaves Links null, which GetPoints
        /// tolerates.
        /// </summary>
        public SectionShapeData()
        {
            Area = 0.0;
            VolCorrectionTerm = 0.0;
            Links = new SectionLinkDataList();
        }

        public SectionShapeData(double area, BaseGeometry.GMPoint2d centroid, string codes, SectionData sec)
            : base(sec, codes)
        {
            Area = area;
            // Only the centroid's X, the offset, is kept.
            CentroidOffset = centroid.X;
        }

        public IEnumerable<SectionPointData> GetPoints()
        {
            // Returns an empty list when Links is null, skips null links, and concatenates each
            // link's points in order. A point shared by consecutive links therefore appears twice.
            return !Links.IsNotNull() ? new SectionPointDataList() : Links.Where(l => l.IsNotNull()).SelectMany(l=>l.Points);
        }

        public virtual IEnumerable<BaseGeometry.GMPoint2d> ToOffsetElevationList(bool forceClose)
        {
            var retVal = GetPoints().Select(p => p.ToOffsetElevation()).ToList();
            // Appends the first point only when EqualPoint says the last point differs from it.
            // [A,B,C] becomes [A,B,C,A], [A,B,A] stays as it is, and an empty list stays empty.
            if(forceClose && retVal.Count >0)
            {
                if (retVal[0].EqualPoint(retVal[retVal.Count - 1]) == false)
                {
                    retVal.Add(retVal[0]);
                }
            }
            return retVal;
        }

        public double Area { get; set; }
        public double CentroidOffset { get; set; }

        public SectionLinkDataList Links { get; set; }

        internal double VolCorrectionTerm { get; set; }

        public virtual IEnumerable<string> GetStyleCodes()
        {
            return Code.SplitCodeString();
        }
    }

    public class SectionEndAreaShapeData : SectionShapeData
    {
        public GMEndAreaPolygon EndAreaPolygon { get; set; }
        public string ShapeStyles { get; set; }

        /// <summary>
        /// Area and centroid come from the polygon. In SectionAreaManager the codes are the
        /// comma-joined matching material names.
        /// </summary>
        public SectionEndAreaShapeData(GMEndAreaPolygon poly, string codes, string styles, SectionData sec)
            : base(poly.Area, poly.Centroid, codes, sec)
        {
            EndAreaPolygon = poly;
            ShapeStyles = styles;
        }

        public override IEnumerable<string> GetStyleCodes()
        {
            return ShapeStyles.SplitCodeString();
        }

        /// <summary>
        /// Copies the polygon's points into a new list, so appending the closing point leaves
        /// EndAreaPolygon.Points untouched.
        /// </summary>
        public override IEnumerable<BaseGeometry.GMPoint2d> ToOffsetElevationList(bool forceClose)
        {
            var retVal = new List<BaseGeometry.GMPoint2d>();
            foreach (var p in EndAreaPolygon.Points)
            {
                retVal.Add(p);
            }
            if (forceClose && retVal.Count > 0)
            {
                if (retVal[0].EqualPoint(retVal[retVal.Count - 1]) == false)
                {
                    retVal.Add(retVal[0]);
                }
            }

            return retVal;
        }
    }

    public class SectionLinkData : SectionObjectBase
    {
        public SectionLinkData() 
        {
            // Points stays null here, so it must be assigned before P0, P1 or
            // ToOffsetElevationList are used.
            Points = null;
        }

        /// <summary>
        /// The surface name becomes the link's Code and is also passed to both endpoints.
        /// </summary>
        public SectionLinkData(BaseGeometry.GMPoint3d soe1, BaseGeometry.GMPoint3d soe2, SectionData sec, string surfName)
        {
            section = sec;
            var lp1 = new SectionPointData(soe1, sec, surfName);
            var lp2 = new SectionPointData(soe2, sec, surfName);
            Points = new SectionPointDataList() { lp1, lp2 };
            Code = surfName;
        }

        public IEnumerable<BaseGeometry.GMPoint2d> ToOffsetElevationList()
        {
            var retVal = Points.Select(p => p.ToOffsetElevation()).ToList();
            return retVal;
        }

        /// <summary>
        /// First and last point of Points. These are null when the list is empty.
        /// </summary>
        public SectionPointData P0 { get { return Points.FirstOrDefault(); } }
        public SectionPointData P1 { get { return Points.LastOrDefault(); } }

        public SectionPointDataList Points { get; set; }
    }

    public class SectionObjectList<T> : List<T>
        where T:SectionObjectBase
    {
    }


    public class SectionLinkDataList : SectionObjectList<SectionLinkData>
    {
        public IEnumerable<IEnumerable<BaseGeometry.GMPoint2d>> ToOffsetElevationList()
        {
            // Produces one inner list per link, in link order.
            var retVal = new List<List<BaseGeometry.GMPoint2d>>(this.Select(l => l.ToOffsetElevationList().ToList()));
            return retVal;
        }
    }

    public class SectionObjectCodeDictionary<T1, T2> : CollectionDictionary<string, T1, T2>
        where T1 : SectionObjectBase
        where T2 : SectionObjectList<T1>, new()
    {
        public SectionObjectCodeDictionary()
            : base()
        { }

        public virtual IEnumerable<string> GetStyleCodes()
        {
            // Returns the live key collection, so a later Build changes what it shows.
            return this.Keys;
        }

        /// <summary>
        /// Clears the dictionary, then files each item under every comma-separated code after
        /// trimming. For example, Code "TOP, EG" puts the item under "TOP" and under "EG". A code
        /// repeated within one item adds that item twice to the same list.
        /// </summary>
        public virtual void Build(SectionObjectList<T1> list)
        {
            Clear();

            foreach (var item in list)
            {
                var splitCodes = item.Code.Split(new char[] { ',' });
                var codes = splitCodes.Select(s => s.Trim()).ToArray();
                foreach (var c in codes)
                {
                    CheckAndAdd(c, item);
                }
            }
        }
    }

    public class SectionLinkCodeDictionary : SectionObjectCodeDictionary<SectionLinkData, SectionLinkDataList>
    {
        public SectionLinkCodeDictionary()
            : base()
        { }
    }
}
