/*
 * Places one point directly above or below the reference point, with the offset left unchanged.
 * GetGeometry takes DeltaElev as a relative change. Outside layout mode, a named ElevationTarget
 * that parses replaces it with an absolute elevation. The result is one point with codes, and no
 * links or shapes.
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
    [GeometryTypeCode(GeometryTypeCodeEnum.Vertical)]
    [GeometrySubcategory("OffsetElevation")]
    public class Vertical : PointGeometryBase
    {
        public Vertical()
            : base()
        {
            // A default delta of 0.0 puts the point exactly on the reference point.
            this.DeltaElev = "0.0";
            this.ElevationTarget = string.Empty;
        }

        [Param("Delta Elevation", ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
        public string DeltaElev { get; set; }
        
        [Param("Elevation Target Parameter Name", ParamTypeEnum.ElevationTarget, false, Category = "Target Parameters")]
        public string ElevationTarget { get; set; }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.Vertical;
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

            // The offset change is never assigned, so the point keeps the reference offset.
            double xoffsetnew = 0.0;
            double elevdelta  = 0.0;

            double dblsink;

            if (pt1Exists)
            {
                dblsink = double.NaN;
                if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.DeltaElev, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side),
                                out dblsink))
                {
                    // Relative change: DeltaElev 1.5 with a reference at 10 gives elevation 11.5.
                    // If parsing fails the change stays 0.
                    elevdelta = dblsink;
                }

                // Only outside layout mode, and only when a target name is given, can the absolute
                // target replace the delta.
                if (Mode != SaMode.LayoutMode)
                {
                    dblsink = double.NaN;
                    if (this.ElevationTarget != string.Empty)
                        if (ConversionUtils.TryParseDouble(
                                            SaRtUtils.GetParamValue()(this.ElevationTarget, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side),
                                            out dblsink))
                        {
                            // The target is absolute, so a target of 9 with a reference at 10
                            // gives a change of -1 and the point ends at 9.
                            elevdelta = dblsink - refp1.Elevation;
                        }
                }
            }

            var thesevects = new Vector(xoffsetnew, elevdelta);
            // Codes stay empty when the reference point is missing. RefPoint must be integer text
            // for int.Parse.
            var mycodes = pt1Exists
                            ? SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), Side)
                            : string.Empty;

            var thispt = new SaPointBase();

            thispt.Exists = pt1Exists;
            thispt.GeometryId = GeometryId;
            thispt.Id = int.Parse(PointId);
            thispt.FromPoint(refp1.ToPoint() + thesevects);
            thispt.Codes = mycodes;
            thispt.SetGeom(this);

            Points = new ISaPointBase[] { thispt };
            // Links and Shapes are returned as null, so callers must check for null.
            Links = null;
            Shapes = null;

            return true;
        }

    }
}
