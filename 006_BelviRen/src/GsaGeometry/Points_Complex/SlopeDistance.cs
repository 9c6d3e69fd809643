/*
 * Places one point a given distance along a slope from the reference point. GetGeometry resolves
 * the distance, the slope and an optional superelevation value through GetParamValue. A parsable
 * superelevation replaces the slope. The sloped distance is then split into horizontal and
 * vertical parts, which are added to the reference point's offset and elevation. The result is a
 * single point carrying the resolved codes, whose existence is copied from the reference point.
 */
using System;
using System.Collections.Generic;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System.Windows;
using BelviRen.Properties;
using BelviRen.Geometry.Extensions;
using BelviRen.Enumerations;

namespace BelviRen.GsaGeometry.Points_Complex
{
    [Serializable]
    [MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.SlopeDistance)]
    public class SlopeDistance : PointSlopeGeometryBase
    {
        public SlopeDistance()
            : base()
        {
            // Stored as text and resolved through GetParamValue in GetGeometry.
            Distance = "1.0";
        }

        [Param("Distance", ParamAttribute.ParamTypeEnum.DeltaDistance,false, Category = "Geometry")]
        public String Distance { get; set; }

        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        public override bool GetGeometry(BelviRen.Enumerations.SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<BelviRen.SaGeometryBase.ISaPointBase> Points, out IEnumerable<BelviRen.SaGeometryBase.ISaLinkBase> Links, out IEnumerable<BelviRen.SaGeometryBase.ISaShapeBase> Shapes)
        {
            // --------------------------------------------
            // SIDE
            // --------------------------------------------
            double arg_Side = SaRtUtils.GetSide()();

            // --------------------------------------------
            // DISTANCE
            // --------------------------------------------
            double distance = 0.0;
            string str_distance = SaRtUtils.GetParamValue()(this.Distance, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), arg_Side);            
            CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(str_distance, out distance);

            // --------------------------------------------
            // REFERENCE POINT
            // --------------------------------------------
            bool bExists;
            ISaPointBase rp = SaRtUtils.GetRefPoint()(RefPoint, out bExists);


            // --------------------------------------------
            // SLOPE
            // --------------------------------------------
            double slope = 0.0;
            string str_slope = SaRtUtils.GetParamValue()(this.Slope, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), arg_Side);
            CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(str_slope, out slope);


            // --------------------------------------------
            // SUPERELEVATION
            // --------------------------------------------
            string str_super = SaRtUtils.GetParamValue()(SEReferenceUtilities.AdjustSERefForLiteral(this.Superelevation), this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), arg_Side);
            double crossSlope = Double.NaN;
            if (str_super.Trim() != string.Empty)
            {
                // A resolved value whose text equals NaN's own string, in any letter case, is
                // rejected before parsing, so only a parsed number overrides the slope.
                if ((str_super.Trim().ToUpper() != Double.NaN.ToString().ToUpper()) && CdRtAppUtils.Conversion.ConversionUtils.TryParseDouble(str_super, out crossSlope))
                {
                    slope = crossSlope;
                }
            }
            // --------------------------------------------
            // STEADY-STATE Point
            // --------------------------------------------
            SaPointBase spb = new SaPointBase();

            // With side fixed at 1.0 the horizontal part stays unsigned. Direction comes from
            // arg_Side only when the offset is applied, while elevation changes by slope times the
            // unsigned distance on either side.
            double side = 1.0;

            // The horizontal part of a sloped length d is d / sqrt(slope² + 1). E.g. distance 5 at
            // slope 0.75 gives 5 / 1.25 = 4 horizontally and 0.75 × 4 = 3 vertically. A missing
            // reference point gives 0, leaving the point on the reference point.
            double distanceX = !bExists ? 0.0 : (side * distance) / Math.Sqrt(slope * slope + 1.0);
            spb.Offset = rp.Offset + arg_Side*distanceX;
            spb.Elevation = rp.Elevation + slope * distanceX;
            // PointId and RefPoint must hold integer text here and in every GetParamValue call
            // above, since int.Parse throws otherwise.
            spb.Id = int.Parse(this.PointId);
            spb.GeometryId = this.GeometryId;
            spb.Codes = SaRtUtils.GetParamValue()(this.PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), arg_Side);
            spb.SetGeom(this);
            spb.Exists = bExists;



            Points = new ISaPointBase[] { spb };
            Links = null;
            Shapes = null;
            return true;
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return BelviRen.Enumerations.GeometryTypeCodeEnum.SlopeDistance;
        }



    }
}
