/*
 * A plain list of SectionData objects.
 */
using System.Collections.Generic;

namespace BelviRen.Utilities.Geometry.Polygons
{
    public class SectionDataList : List<SectionData>
    {
        public SectionDataList() : base()
        {
        }
    }
}
