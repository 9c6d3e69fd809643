using System;
using System.Collections.Generic;
using BelviRen.Enumerations;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;
using SybeTraAppUtils.Conversion;
using System.Linq;

using static BelviRen.GsaGeometry.GsaGeometryHelper;
namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// A combined micro-alignment which in layout mode first offsets a reference point to obtain a survey point, determines which marked point is leftmost (according to the side property)
    /// and then emits a single point to the right at that elevation with an exists state of true. This allows the user to follow a comparison operation with another offset point definition
    /// to place the returned point on that surface in design mode. This geometry falls in that class of utilities which 'pick off' points from many potential candidates.
    /// </summary>
    [Serializable]
    [GeometryTypeCode(GeometryTypeCodeEnum.MergeFlowLeftMostPoint)]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    public class MergeFlowLeftMostPoint : MergeFlow
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="MergeFlowLeftMostPoint"/> class.
        /// </summary>
        public MergeFlowLeftMostPoint()
        {
            UseAbsoluteCoordinates = "Yes";
        }

        /// <summary>
        /// true to consider the left- and right sides of the alignment to be determined absolutely, when making this
        /// comparison; false to consider the left- and right sides as determined by the application of this
        /// individual subassembly.
        /// </summary>
        [Param("UseAbsoluteCoordinates", ParamAttribute.ParamTypeEnum.BoolYesNo, false, Category = "Logical Properties")]
        public string UseAbsoluteCoordinates { get; set; }

        /// <summary>
        /// Gets the geometry type code for this instance.
        /// </summary>
        /// <returns>
        /// The geometry type code for this instance.
        /// </returns>
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.MergeFlowLeftMostPoint;
        }

        /// <summary>
        /// Sets the end point.
        /// </summary>
        /// <param name="Pt">The Pt.</param>
        /// <param name="RefPts">The ref PTS.</param>
        /// <param name="side">The side.</param>
        /// <param name="Mode">The Mode.</param>
        /// <param name="SaRtUtils">The sa rt utils.</param>
        protected override void SetEndPoint(SaPointBase Pt, IEnumerable<ISaPointBase> RefPts, double side,
            SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils)
        {
            var hostIsSaS = SaRtUtils.GetHostIsSaS()();

            ISaPointBase foundPt = null;

            // With absolute coordinates, leftmost means the smallest offset. Otherwise the side
            // flips the comparison, so on side -1 the largest offset wins.
            var localSide = UseAbsoluteCoordinates.ToLower().StartsWith("y") ? 1.0 : side;

            foreach (var pt in RefPts)
            {
                if (Mode == SaMode.Layout && pt.ActualExistsForCalcInSaS()
                    || Mode != SaMode.Layout && pt.Exists)
                {
                    // Candidates are compared by their offset scaled by localSide, and ties keep
                    // the first candidate in the enumeration.
                    if (foundPt == null || localSide * pt.Offset < localSide * foundPt.Offset)
                    {
                        foundPt = pt;
                    }
                }
            }

            if (foundPt != null)
            {
                Pt.Offset = foundPt.Offset;
                Pt.Elevation = foundPt.Elevation;
                Pt.Exists = true;

                if (hostIsSaS)
                {
                    // The SaS flag is copied from the chosen point only when the host is SaS.
                    Pt.SetActualExistsForCalcInSaS(foundPt.ActualExistsForCalcInSaS());
                }
            }
            else
            {
                Pt.Exists = false;
                Pt.SetActualExistsForCalcInSaS(false);
            }

            if (Mode == SaMode.Layout)
            {
                if (Pt.Exists || hostIsSaS && Pt.ActualExistsForCalcInSaS())
                {
                    var xOff = 0.0;
                    ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutHorizontalSeparation,
                    GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out xOff);

                    // The layout shift uses the real side, not localSide, so it always moves
                    // outward from the alignment.
                    Pt.Offset += side * xOff;
                }
            }

        }

        /// <summary>
        /// Gets a value indicating whether this instance wants to supply its own label text.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance uses get label text; otherwise, <c>false</c>.
        /// </value>
        public override bool UseGetLabelText()
        {
            return true;
        }

        /// <summary>
        /// Gets the point label text.
        /// </summary>
        /// <param name="Id">The identifier.</param>
        /// <returns></returns>
        public override string GetPointLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
        {
            return string.Format("({0}) - (LeftPt)", PointId);
        }
    }
}
