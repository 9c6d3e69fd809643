using System.Collections.Generic;
using System.Windows;
using BelviRen.SaGeometryBase;

namespace BelviRen.Utilities.Geometry.Polygons
{
    /// <summary>
    /// Turns section line data back into subassembly geometry.
    /// </summary>
    public static class SectionLinkDataUtilites
    {
        /// <summary>
        /// A link from p0 to p1, with its two new end points, which are also added to points.
        /// The link and its points take the id and geometry id given.
        /// </summary>
        public static SaLinkBase ToSaLink(Point p0, Point p1, int id, int geometryId, List<SaPointBase> points, string codes)
        {
            SaPointBase sp0 = NewPoint(p0, id, geometryId);
            SaPointBase sp1 = NewPoint(p1, id, geometryId);
            points.Add(sp0);
            points.Add(sp1);
            return new SaLinkBase { P0 = sp0, P1 = sp1, Id = id, GeometryId = geometryId, Codes = codes, Exists = true };
        }

        private static SaPointBase NewPoint(Point p, int id, int geometryId)
        {
            SaPointBase pt = new SaPointBase { Id = id, GeometryId = geometryId, Exists = true };
            pt.FromPoint(p);
            return pt;
        }
    }
}
