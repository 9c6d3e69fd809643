/*
 * Maps codes to shape lists and handles style codes and volume terms across those lists.
 * GetStyleCodes unions the style codes of every shape, and ResetVolumeTerms zeroes each list's
 * aggregates. computeVolumeTerms must set each shape's correction term before it sums the lists,
 * because the sums read those terms. copyShapesByCodeFromPreviousSection adds empty lists for
 * codes that exist only in the previous section.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace BelviRen.Utilities.Geometry.Polygons
{
    public class SectionShapeCodeDictionary : SectionObjectCodeDictionary<SectionShapeData, SectionShapeDataList>
    {
        #region Public Methods

        public override IEnumerable<string> GetStyleCodes()
        {
            // The HashSet drops codes repeated across shapes or lists, and its enumeration order
            // is not defined.
            HashSet<string> codes = new HashSet<string>();

            foreach (var list in this)
            {
                codes.UnionWith(list.Value.SelectMany(sh => sh.GetStyleCodes()));
            }

            return codes;
        }

        public void ResetVolumeTerms()
        {
            this.Values.ToList()
                       .ForEach(l => l.ResetVolumeTerms());
        }

        #endregion

        #region Computations

        private void computeVolumeTerms()
        {
            foreach (var list in this)
            {
                foreach (var shape in list.Value)
                {
                    // A shape's term is its absolute area times its centroid offset, so an area of
                    // -4 at offset 2.5 gives 10.
                    shape.VolCorrectionTerm = Math.Abs(shape.Area) * shape.CentroidOffset;
                }
            }

            foreach (var list in this)
            {
                // Areas are summed as absolute values, so negatively signed areas add to the total
                // instead of cancelling.
                list.Value.SumOfAreaTerms = list.Value.Select(sh => Math.Abs(sh.Area))
                                                       .Sum();
                list.Value.SumOfVolCorrectionTerms = list.Value.Select(sh => sh.VolCorrectionTerm)
                                                                .Sum();
            }
        }

        private static void copyShapesByCodeFromPreviousSection(SectionData prevSec, SectionData currSec)
        {
            foreach (var codeAndShapes in prevSec.ShapesByCode)
            {
                // Only codes missing from the current section get a new, empty list, which copies
                // the previous CumulativeVol. Lists already present in the current section are
                // left untouched.
                if (!currSec.ShapesByCode.ContainsKey(codeAndShapes.Key))
                    currSec.ShapesByCode.Add(codeAndShapes.Key, new SectionShapeDataList()
                                                                {   CumulativeVol = codeAndShapes.Value.CumulativeVol});
            }
        }

        #endregion
    }
}
