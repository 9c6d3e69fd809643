/*
 * Places one point at an absolute offset and an absolute elevation. Both values are measured from
 * the baseline rather than from the reference point. GetGeometry resolves Offset and Elev through
 * GetParamValue, turns them into a change from the reference point, and outside layout mode lets
 * the non-empty target parameters replace them. The point is the reference point moved by that
 * change, with codes resolved from PointCodes. It comes back as a one-element array with no links
 * or shapes.
 */
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.GsaGeometry.Points_Complex;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System;
using System.Collections.Generic;
using System.Windows;
using ParamAttribute = BelviRen.ParamAttribute;
using ParamTypeEnum = BelviRen.ParamAttribute.ParamTypeEnum;

namespace BelviRen.GsaGeometry
{
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.OffsetElevation)]
    [GeometrySubcategory("OffsetElevation")]
    public class OffsetElevation : PointGeometryBase
    {
        #region " Constructors "

        public OffsetElevation()
            : base()
        {
            // Defaults of 0.0 put the point at offset 0 and elevation 0, not on the reference
            // point.
            this.Elev = "0.0";
            this.Offset = "0.0";
            this.OffsetTarget = string.Empty;
            this.ElevationTarget = string.Empty;
        }

        #endregion //Constructors



        #region " Custom Function Parameters "

        [Param("Elevation", ParamTypeEnum.Elevation, false, Category = "Geometry")]
        public string Elev { get; set; }

        [Param("Elevation Target Parameter Name", ParamTypeEnum.ElevationTarget, false, Category = "Target Parameters")]
        public string ElevationTarget { get; set; }

        [Param("Offset", ParamTypeEnum.Distance, false, Category = "Geometry")]
        public string Offset { get; set; }

        [Param("Offset Target Parameter Name", ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public string OffsetTarget { get; set; }

        #endregion //Custom Function Parameters



        #region " Geometry Function Overrides "

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.OffsetElevation;
        }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry(
            SaMode Mode,
            SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points,
            out IEnumerable<ISaLinkBase> Links,
            out IEnumerable<ISaShapeBase> Shapes)
        {
            var Side = SaRtUtils.GetSide()();

            ISaPointBase refp1 = new SaPointBase();
            bool pt1Exists = false;
            refp1 = SaRtUtils.GetRefPoint()(this.RefPoint, out pt1Exists);

            double xoffsetnew = 0.0;
            double elevdelta = 0.0;


            double dblsink;

            // When the reference point is missing, both changes stay 0, the point lands on
            // whatever GetRefPoint returned, Exists is false and Codes is empty.
            if (pt1Exists)
            {
                dblsink = double.NaN;
                if (ConversionUtils.TryParseDouble(
                                SaRtUtils.GetParamValue()(this.Offset, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side),
                                out dblsink))
                {
                    // The value is converted to a change from the reference point. Example: Side
                    // 1, Offset 5, reference offset 2 gives 3, so the point ends at offset 5. If
                    // Side is -1 the change is -7 and the point ends at -5.
                    xoffsetnew = (Side * dblsink) - refp1.Offset;
                }

                dblsink = double.NaN;
                if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.Elev, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side),
                                out dblsink))
                {
                    // Elevation is absolute too. Example: Elev 12 with a reference at 10 gives a
                    // change of 2. If parsing fails the change stays 0 and the point keeps the
                    // reference elevation.
                    elevdelta = dblsink - refp1.Elevation;
                }

                // The target parameters are read only outside layout mode. When a target is named
                // and parses, it overrides the value computed above; an empty target name skips
                // it.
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
                            elevdelta = dblsink - refp1.Elevation;
                        }
                }
            }

            // The vector's X is the offset change and its Y the elevation change. Both are added
            // to the reference point below.
            var thesevects = new Vector(xoffsetnew, elevdelta);
            var mycodes = pt1Exists
                            ? SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), Side)
                            : string.Empty;

            var thispt = new SaPointBase();

            // RefPoint and PointId must both hold integer text, since int.Parse throws on anything
            // else.
            thispt.Exists = pt1Exists;
            thispt.GeometryId = GeometryId;
            thispt.Id = int.Parse(PointId);
            thispt.FromPoint(refp1.ToPoint() + thesevects);
            thispt.Codes = mycodes;
            thispt.SetGeom(this);

            Points = new ISaPointBase[] { thispt };
            // Links and Shapes are null rather than empty, so callers must check for null.
            Links = null;
            Shapes = null;

            return true;
        }

        #endregion //Geometry Function Overrides

    }
}
