/*
 * Builds the end-area shapes of a section. Each link's segment in offset/elevation space is added
 * to a GMEndAreasCalculator under the link's codes. When CloseEnds is set, consecutive code line
 * strings are closed off in pairs. Each resulting polygon whose classifications match materials in
 * the section's material table becomes a SectionEndAreaShapeData appended to sec.Shapes. The
 * calculator itself is stored on the section.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.Utilities.BaseGeometry;

using GMEndAreaPolygon = BelviRen.Utilities.Geometry.Polygons.GMEndAreaPolygon;
using GMEndAreasCalculator = BelviRen.Utilities.Geometry.Polygons.GMEndAreasCalculator;

namespace BelviRen.Utilities.Geometry.Polygons
{
    class SectionAreaManager
    {
        /// <summary>
        /// Set at the start of each ComputeSectionEndAreaPolygons call and read later in that same
        /// call.
        /// </summary>
        SectionData _sec;

        public void ComputeSectionEndAreaPolygons(SectionData sec)
        {
            _sec = sec;

            // Splits a code object into separate codes only when it is a string. Any other object
            // yields an empty list.
            GMEndAreasCalculator.ParseLineCodesFunction parseFunc = lc => lc is string ?
                (lc as string).SplitCodeString() : new List<string>();
            var areaCalculator = new GMEndAreasCalculator(parseFunc);
            sec.EndAreaCalculator = areaCalculator;

            sec.GetOffsetElevationBounds();

            // ToList forces the lazy SelectMany to run, so every link is added to the calculator
            // before any line strings are closed off. Links with an empty Code add nothing.
            var addedLineStringCodes = sec.Links.SelectMany(l => AddLinkToAreaCalculator(l, l.Code, areaCalculator)).Distinct().ToList();

            if (_sec.CloseEnds)
            {
                // close off EndAreaCalculator with pairs of line strings
                if (addedLineStringCodes.Count > 1)
                {
                    // each line string is paired with the next one in the list
                    Enumerable.Range(0, addedLineStringCodes.Count - 1).ToList().ForEach(i =>
                    {
                        // For codes [A,B,C] this closes (A,B) and then (B,C), giving count-1
                        // pairs. With a single code no pair is closed.
                        areaCalculator.CloseOffLineStrings(addedLineStringCodes[i], addedLineStringCodes[i + 1]);
                    });
                }
            }

            foreach (GMEndAreaPolygon p in areaCalculator.ComputeEndAreaPolygons())
            {
                var matMatches = _sec.GetMaterialTable().GetMatchingMaterials(p.Classifications);
                // Polygons with no matching material produce no shape.
                if (matMatches.IsNullOrEmpty())
                {
                    continue;
                }

                // Names and styles are joined from the same match sequence, so the n-th style
                // belongs to the n-th name.
                var matNames = string.Join(",", matMatches.Select(m => m.Name));
                var matStyles = string.Join(",", matMatches.Select(m => m.ShapeStyle));
                // The shape list is created on the first matching polygon.
                if (sec.Shapes.IsNull())
                {
                    sec.Shapes = new SectionShapeDataList();
                }
                sec.Shapes.Add(new SectionEndAreaShapeData(p, matNames, matStyles, sec));
            }
        }

        /// <summary>
        /// Adds the segment from Points[0] to Points[1] under the link's codes and returns those
        /// codes deduplicated and with empty entries removed. The link needs at least two points.
        /// An empty code string adds nothing and returns an empty sequence.
        /// </summary>
        private IEnumerable<string> AddLinkToAreaCalculator(SectionLinkData link, string selectedCodes, GMEndAreasCalculator areaCalculator)
        {
            var retVal = new List<string>();
            if (!selectedCodes.IsNullOrEmpty())
            {
                areaCalculator.AddLine(new GMPoint2d(link.Points[0].Offset, link.Points[0].Elevation), new GMPoint2d(link.Points[1].Offset, link.Points[1].Elevation), selectedCodes);
                retVal.AddRange(selectedCodes.SplitCodeString());
            }

            return retVal.Distinct().Where(s => !s.IsNullOrEmpty());
        }
    }
}
