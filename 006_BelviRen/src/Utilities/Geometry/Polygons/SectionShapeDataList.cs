/*
 * A list of shapes that carries per-list volume aggregates: the summed absolute areas, the summed
 * volume correction terms, and the incremental and cumulative volumes. The parameterless
 * constructor and ResetVolumeTerms both zero all four aggregates.
 */
using System.Collections;
using System.Collections.Generic;
using System.Windows;

using BelviRen.Utilities.BaseGeometry;

namespace BelviRen.Utilities.Geometry.Polygons
{
    public class SectionShapeDataList : SectionObjectList<SectionShapeData>
    {
        #region Properties

        public double SumOfAreaTerms { get; set; }                                  // Sum of areas
        public double SumOfVolCorrectionTerms { get; set; }     // Volume Correction Term: Sum(|Area| * Centroid-offset)

        public double IncrementalVol { get; set; }                              // Volume increment
        public double CumulativeVol { get; set; }                               // Volume accumulation

        public SectionShapeDataList()
        {
            ResetAggregateVolumeTerms();
        }

        /// <summary>
        /// This constructor does not call ResetAggregateVolumeTerms. The aggregates still start at
        /// 0, which is the default for double.
        /// </summary>
        public SectionShapeDataList(IEnumerable<SectionShapeData> shapes)
        {
            this.AddRange(shapes);
        }

        #endregion

        #region Computations

        private void ResetAggregateVolumeTerms()
        {
            SumOfAreaTerms = 0;
            SumOfVolCorrectionTerms = 0;
            IncrementalVol = 0;
            CumulativeVol = 0;
        }

        #endregion

        /// <summary>
        /// Resetting also clears CumulativeVol, so any total copied from a previous section is
        /// lost.
        /// </summary>
        public void ResetVolumeTerms()
        {
            ResetAggregateVolumeTerms();
        }
    }
}
