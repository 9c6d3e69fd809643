using System;
using System.Windows;
using BelviRen.SaGeometryBase;
using System.Collections.Generic;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;

using static BelviRen.GsaGeometry.GsaGeometryHelper;
namespace BelviRen.GsaGeometry.Logical
{
    /// <summary>
    /// This type allows the user to adjust the given point along the X or Y axis during Layout mode
    /// </summary>
    [Serializable]
    [GeometrySubcategory("Layout")]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.LayoutDeltaElevationDeltaOffset)]

    public class LayoutDeltaElevationDeltaOffset : SinglePointFlowBase
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="LayoutDeltaElevationDeltaOffset"/> class.
        /// </summary>
        public LayoutDeltaElevationDeltaOffset()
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
            return GeometryTypeCodeEnum.LayoutDeltaElevationDeltaOffset;
        }

        /// <summary>
        /// This tells the infrastructure whether the GetGeometry method of this instance is implemented.
        /// </summary>
        /// <returns><c>true</c> if implemented; otherwise <c>false</c></returns>
        public override bool IsGetGeometryImplemented() { return true; }

        /// <summary>
        /// This method gets called by the Corridor Modeling Engine when a road design is applied. It tells it what points,
        /// links and shapes this instance is contributing to the subassembly footprint.
        /// </summary>
        /// <param name="Mode">The mode in which the Corridor Modeling Engine is running.</param>
        /// <param name="SaRtUtils">The Runtime utilities give the geometry access to runtime values such as the road
        /// name, the selected alignment, surface names and so forth. When Corridor Modeler is calling a geometry during
        /// road design, it provides a literal set of runtime services specific to the geometry import being performed.
        /// This service block provides geometry APIs to actions such as getting a variable value -- which will actually
        /// obtain the value in the appropriate context for the running design operation, or writing a variable value, or
        /// getting a reference point, or getting an interpolated marked point.</param>
        /// <param name="Points">The points collected.</param>
        /// <param name="Links">The links collected.</param>
        /// <param name="Shapes">The shapes collected.</param>
        /// <returns></returns>
        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            bool ptExists = false;

            var refPt = SaRtUtils.GetRefPoint()(RefPoint, out ptExists);

            SaPointBase pt = new SaPointBase();
            var side = SaRtUtils.GetSide()();

            pt.Id = int.Parse(PointId);
            pt.SetGeom(this);
            pt.GeometryId = GeometryId;
            // The point takes the reference point's existence and id before its position is known.
            // Points is assigned first so that each branch only has to adjust it.
            pt.Exists = ptExists; 
            Points = new[] { pt };

            if (Mode == SaMode.Layout)
            {
                // With no reference point in layout mode, nothing is emitted at all.
                if (refPt != null )
                {
                    // The layout deltas apply when the host is SaS or when the reference point
                    // exists. Otherwise the point stays on the reference point.
                    if (SaRtUtils.GetHostIsSaS()() || ptExists)
                    {
                        var deltaOffset = 0.0;
                        var deltaElevation = 0.0;

                        // A delta that does not parse stays 0, so that axis is left unshifted.
                        ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutDeltaOffset,
                            GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out deltaOffset);

                        ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(LayoutDeltaElevation,
                            GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out deltaElevation);

                        // The offset delta is mirrored by the side, so a positive value moves
                        // outward on either side. For example, side -1 and delta 2 from offset -5
                        // gives -7.
                        pt.Offset = refPt.Offset + side * deltaOffset;
                        pt.Elevation = refPt.Elevation + deltaElevation;

                        Vector deltaVector = new Vector(deltaOffset, deltaElevation);

                        // An extension line is drawn only when at least one delta is non-zero, so
                        // it never has zero length.
                        if (deltaVector.Length > 0.0)
                        {
                            SaLinkBase lk = new SaLinkBase();
                            lk.Id = -1;
                            lk.LinkType = LinkTypeEnum.TargetPointExtensionLine;
                            lk.GeometryId = GeometryId;
                            lk.P0 = refPt;
                            lk.P1 = pt;

                            Links = new[] { lk };
                        }
                        else
                        {
                            Links = null;
                        }
                    }
                    else
                    {
                        pt.FromPoint(refPt.ToPoint());
                        Links = null;
                    }
                }
                else
                {
                    Points = null;
                    Links = null;
                }

            }
            else
            {
                // Outside layout mode the deltas are ignored and the point sits exactly on the
                // reference point.
                if (refPt != null)
                {
                    pt.FromPoint(refPt.ToPoint());
                }
                else
                {
                    Points = null;
                }

                Links = null;
            }

            Shapes = null;

            return true;
        }
    }
}
