using System.Windows;
using BelviRen.GsaGeometry;
using System.Collections.Generic;

namespace BelviRen.SaGeometryBase
{
    /*
	 * NOTE: Elevation and Offset exist in SA because points ARE X,Y,Z coords in SA, taken to mean elevations and offsets in the runtime
	 * 
	 */
    public interface ISaPointBase : ISaGeometryBase
    {
        /// <summary>
        /// Elevation and Offset are the point's coordinates in the runtime, as the note above says.
        /// </summary>
        double Elevation { get; set; }
        bool IsAttachment { get; set; }
        bool IsDeferred { get; set; }
        bool IsOrigin { get; set; }
        bool IsVirtual { get; set; }
        bool IsLinkMidpoint { get; set; }
        double Offset { get; set; }
        /// <summary>
        /// Converts the point to a 2D WPF Point.
        /// </summary>
        Point ToPoint();
        Vector ToVector();
        GsaGeometryBase GetGeom();
        void SetGeom(GsaGeometryBase Geom);
        PointTypeEnum PointType { get; set; }
        void FromPoint(Point pt);
        void Translate(Vector v);
        /// <summary>
        /// Sets an existence flag used for calculations in SaS, which is separate from Exists.
        /// </summary>
        void SetActualExistsForCalcInSaS(bool val);
        bool ActualExistsForCalcInSaS();
        bool IsReferencedByLinks();
        IEnumerable<int> ReferencedByLinks();
        /// <summary>
        /// Records that a link with this id refers to the point; ReferencedByLinks returns these
        /// ids.
        /// </summary>
        void SetLinkRef(int linkId);
    }
}
