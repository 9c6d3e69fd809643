using System;
using System.Collections.Generic;
using System.Linq;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.Parameters;
using BelviRen.SaGeometryBase;

using static BelviRen.GsaGeometry.GsaGeometryHelper;
namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// A combined micro-alignment which in layout mode first offsets a reference point to obtain a survey point, determines which marked point is lowest in elevation
    /// and then emits a single point at that elevation with an exists state of true. This allows the user to follow a comparison operation with another offset point definition
    /// to place the returned point on that surface in design mode. This geometry falls in that class of utilities which 'pick off' points from many potential candidates.
    /// </summary>
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.MergeFlowLowestPoint)]
    public class MergeFlowLowestPoint : MergeFlow
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="MergeFlowLowestPoint"/> class.
        /// </summary>
        public MergeFlowLowestPoint()
        {
        }

        /// <summary>
        /// Gets the geometry type code for this instance.
        /// </summary>
        /// <returns>
        /// The geometry type code for this instance.
        /// </returns>
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.MergeFlowLowestPoint;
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

            // Only candidates that exist for the current mode are compared. Ties keep the first
            // candidate in the enumeration.
            foreach (var pt in RefPts)
            {
                if (Mode == SaMode.Layout && pt.ActualExistsForCalcInSaS()
                    || Mode != SaMode.Layout && pt.Exists)
                {
                    if (foundPt == null || pt.Elevation < foundPt.Elevation)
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
                // With no qualifying candidate the point is flagged as not existing in both
                // senses.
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

                    // In layout mode the result is moved outward by the horizontal separation,
                    // mirrored by the side.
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
            return string.Format("({0}) - LoPt", PointId);
        }
    }
}
