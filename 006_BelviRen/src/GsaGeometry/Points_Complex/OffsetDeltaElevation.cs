/*
 * Places one point at an absolute offset and an elevation relative to the reference point.
 * GetGeometry converts Offset into a change from the reference offset and uses DeltaElev as given.
 * Outside layout mode, a named OffsetTarget or ElevationTarget can replace these; the elevation
 * target is taken as an absolute elevation. The result is one point with codes, and no links or
 * shapes.
 */
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.GsaGeometry;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System;
using System.Collections.Generic;
using System.Windows;
using ParamAttribute = BelviRen.ParamAttribute;
using ParamTypeEnum = BelviRen.ParamAttribute.ParamTypeEnum;

namespace BelviRen.GsaGeometry.Points_Complex
{
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.OffsetDeltaElevation)]
    [GeometrySubcategory("OffsetElevation")]
    public class OffsetDeltaElevation : PointGeometryBase
    {
        public OffsetDeltaElevation()
            : base()
        {
            // With both defaults at 0.0 the point sits at offset 0 and at the reference elevation.
            this.DeltaElev = "0.0";
            this.Offset = "0.0";
            this.OffsetTarget = string.Empty;
            this.ElevationTarget = string.Empty;
        }

        [Param("Delta Elevation", ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public string DeltaElev { get; set; }

        [Param("Elevation Target Parameter Name", ParamTypeEnum.ElevationTarget, false, Category = "Target Parameters")]
        public string ElevationTarget { get; set; }

        [Param("Offset", ParamTypeEnum.Distance, false, Category = "Geometry")]
        public string Offset { get; set; }

        [Param("Offset Target Parameter Name", ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public string OffsetTarget { get; set; }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.OffsetDeltaElevation;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            var Side = SaRtUtils.GetSide()();

            ISaPointBase refp1 = new SaPointBase();
            bool pt1Exists = false;
            refp1 = SaRtUtils.GetRefPoint()(this.RefPoint, out pt1Exists);

            double xoffsetnew = 0.0;
            double elevdelta = 0.0;


            double dblsink;

            if (pt1Exists)
            {
                dblsink = double.NaN;
                if (ConversionUtils.TryParseDouble(
                                                SaRtUtils.GetParamValue()(this.Offset, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side),
                                                out dblsink))
                {
                    // Offset is absolute. Example: Side 1, Offset 5, reference offset 2 gives a
                    // change of 3, so the point lands at offset 5.
                    xoffsetnew = (Side * dblsink) - refp1.Offset;
                }

                dblsink = double.NaN;
                if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.DeltaElev, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side),
                                                out dblsink))
                {
                    // Unlike the offset, the delta elevation is used unchanged. Example: DeltaElev
                    // -0.5 with a reference at 10 puts the point at 9.5.
                    elevdelta = dblsink;
                }

                // Targets apply only outside layout mode. An empty target name or a value that
                // does not parse leaves the earlier result in place.
                if (Mode != SaMode.LayoutMode)
                {
                    dblsink = double.NaN;
                    if (this.OffsetTarget != string.Empty)
                        if (ConversionUtils.TryParseDouble(
                                            SaRtUtils.GetParamValue()(this.OffsetTarget, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side),
                                            out dblsink))
                        {
                            xoffsetnew = (Side * dblsink) - refp1.Offset;
                        }

                    dblsink = double.NaN;
                    if (this.ElevationTarget != string.Empty)
                        if (ConversionUtils.TryParseDouble(
                                            SaRtUtils.GetParamValue()(this.ElevationTarget, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side),
                                            out dblsink))
                        {
                            // The elevation target is absolute, so a target of 11 with a reference
                            // at 10 gives a change of 1 and overrides DeltaElev.
                            elevdelta = dblsink - refp1.Elevation;
                        }
                }
            }

            // X holds the offset change and Y the elevation change. Both stay 0 when the reference
            // point is missing.
            var thesevects = new Vector(xoffsetnew, elevdelta);
            var mycodes = pt1Exists
                            ? SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), Side)
                            : string.Empty;

            var thispt = new SaPointBase();

            thispt.Exists = pt1Exists;
            thispt.GeometryId = GeometryId;
            // PointId and RefPoint must be integer text, or int.Parse throws.
            thispt.Id = int.Parse(PointId);
            thispt.FromPoint(refp1.ToPoint() + thesevects);
            thispt.Codes = mycodes;
            thispt.SetGeom(this);

            Points = new ISaPointBase[] { thispt };
            // Null, not empty: this geometry never produces links or shapes.
            Links = null;
            Shapes = null;

            return true;
        }
    }
}
