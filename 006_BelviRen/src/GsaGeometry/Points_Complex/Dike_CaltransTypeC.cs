/*
 * Builds a dike profile from a height, a top width and two face slopes, each slope given as
 * horizontal run per unit of height. Starting at the origin stored by Dike_Base, it adds the
 * front, top and back vectors, then may drop to the level line. The returned points are turned
 * into links and a shape by the base class. The four dimensions are locked below the Professional
 * and Ultimate editions.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.Windows;
using System.Windows.Media;

using BelviRen.SaGeometryBase;
using SybeTraAppUtils.Collections;
using SybeTraAppUtils.Conversion;

using BelviRen.Enumerations;

namespace BelviRen.GsaGeometry.Points_Complex
{
    [Serializable]
    [GeometrySubcategory("CalTrans")]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.Dike_CaltransTypeC)]
    public class Dike_CaltransTypeC : Dike_Base
    {
        #region Constuctor
        public Dike_CaltransTypeC()
        {
            // Initialize defaults
            Height = "2\"";
            TopWidth = "4\"";
            FrontFaceSlope = "1.0";
            BackFaceSlope = "-1.0";

            PointCodes = "DikeTypeC";
        }
        #endregion

        #region Parameters
        [Param("Height", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public virtual string Height { get; set; }

        [Param("Top Width", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public virtual string TopWidth { get; set; }

        [Param("Front Face Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
        public virtual string FrontFaceSlope { get; set; }

        [Param("Back Face Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
        public virtual string BackFaceSlope { get; set; }


        #endregion

        /// <summary>
        /// Same locking rule as Dike_CaltransTypeA, applied to this class's four dimensions.
        /// </summary>
        public override IEnumerable<string> GetLockedProperties(FeatureSetEnum featureSet)
        {
            IEnumerable<string> e = base.GetLockedProperties(featureSet);

            List<string> lockedProps = new List<string>();
            if (!e.IsNullOrEmpty())
            {
                lockedProps.AddRange(e);
            }

            if ((featureSet != FeatureSetEnum.ProfessionalEdition) && (featureSet != FeatureSetEnum.UltimateEdition))
            {
                lockedProps.Add("Height");
                lockedProps.Add("TopWidth");
                lockedProps.Add("FrontFaceSlope");
                lockedProps.Add("BackFaceSlope");
            }

            return lockedProps.ToArray();
        }
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.Dike_CaltransTypeC;
        }

        /// <summary>
        /// Height is parsed first because both face vectors use it. If it fails to parse, dy stays
        /// 0 and both faces shrink to zero length.
        /// </summary>
        protected override IEnumerable<Point> GetPointsImplement(GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            List<Point> points = new List<Point>();

            Point o = this.Origin.ToPoint();
            Point p = o;

            double dx = 0.0;
            double dy = 0.0;

            double tempValue = 0.0;

            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.Height, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side), out tempValue))
            {
                // The height is taken as absolute, so the front always rises and the back always
                // falls.
                dy = Math.Abs(tempValue);
            }
            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.FrontFaceSlope, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side), out tempValue))
            {
                // Front run = side × slope × height; with slope 1.0 and height 2, the face climbs
                // 2 while moving 2 outward.
                dx = this.side * tempValue * dy;
            }

            Vector vFront = new Vector(dx, dy);

            dx = 0.0;
            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.TopWidth, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side), out tempValue))
            {
                dx = this.side * Math.Abs(tempValue);
            }

            Vector vTop = new Vector(dx, 0.0);

            dx = 0.0;
            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.BackFaceSlope, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side), out tempValue))
            {
                // The back run uses −height, so a negative back slope moves outward: the default
                // −1.0 with height 2 gives side × 2.
                dx = this.side * tempValue * (-1.0 * dy);
            }

            Vector vBack = new Vector(dx, -1.0 * dy);

            // Worked example with the defaults as plain numbers, side +1 and origin (0,0): the
            // vectors are front (2,2), top (4,0) and back (2,−2), giving points (2,2), (6,2) and
            // (8,0).
            p += vFront;
            points.Add(p);
            p += vTop;
            points.Add(p);
            p += vBack;
            points.Add(p);

            // As in Dike_CaltransTypeA, the last point drops onto the line through the origin with
            // the adjusted slope; for example, slope −0.02 moves (8,0) to (8,−0.16).
            if (this.SideAdjustedLevelLineSlope != 0.0)
            {
                Vector vLevelLine = new Vector(0.0, this.SideAdjustedLevelLineSlope * (p.X - o.X));
                p += vLevelLine;
                points.Add(p);
            }


            return points;
        }
    }
}
