/*
 * Builds a dike profile whose front and back faces are each given as separate horizontal and
 * vertical offsets, with a flat top between them. Starting at the origin stored by Dike_Base, it
 * adds the front, top and back vectors in turn, then may drop to the level line. The base class
 * turns these points into links and a shape. Its five dimensions are locked below the Professional
 * and Ultimate editions.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.Windows;

using BelviRen.SaGeometryBase;

using SybeTraAppUtils.Collections;
using SybeTraAppUtils.Conversion;

using BelviRen.Enumerations;

namespace BelviRen.GsaGeometry.Points_Complex
{
    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.Dike_CaltransTypeA)]
    [GeometrySubcategory("CalTrans")]
    public class Dike_CaltransTypeA : Dike_Base
    {
        #region Constuctor
        public Dike_CaltransTypeA()
        {
            // Initialize defaults
            FrontFace_dx = "3\"";
            FrontFace_dy = "6\"";
            BackFace_dx = "3\"";
            BackFace_dy = "6\"";
            TopWidth = "5\"";

            this.PointCodes = "DikeTypeA";
        }
        #endregion

        #region Parameters
        [Param("Front Face dx", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public virtual string FrontFace_dx { get; set; }

        [Param("Front Face dy", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public virtual string FrontFace_dy { get; set; }

        [Param("Back Face dx", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public virtual string BackFace_dx { get; set; }

        [Param("Back Face dy", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public virtual string BackFace_dy { get; set; }

        [Param("Top Width", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public virtual string TopWidth { get; set; }
        #endregion

        /// <summary>
        /// Adds the five dimension names to whatever the base locks, for every edition except
        /// Professional and Ultimate.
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
                lockedProps.Add("FrontFace_dx");
                lockedProps.Add("FrontFace_dy");
                lockedProps.Add("BackFace_dx");
                lockedProps.Add("BackFace_dy");
                lockedProps.Add("TopWidth");
            }

            return lockedProps.ToArray();
        }

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.Dike_CaltransTypeA;
        }

        /// <summary>
        /// A dimension that fails to parse contributes 0 to its vector, so the profile collapses in
        /// that direction rather than failing.
        /// </summary>
        protected override IEnumerable<Point> GetPointsImplement(GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils)
        {
            List<Point> points = new List<Point>();

            Point o = this.Origin.ToPoint();
            Point p = o;

            double dx = 0.0;
            double dy = 0.0;

            double tempValue = 0.0;

            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.FrontFace_dx, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side), out tempValue))
            {
                // Front dx follows the side, while dy keeps the sign given, so the front face may
                // rise or fall.
                dx = this.side * tempValue;
            }
            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.FrontFace_dy, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side), out tempValue))
            {
                dy = tempValue;
            }

            Vector vFront = new Vector(dx, dy);

            dx = 0.0;
            dy = 0.0;
            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.TopWidth, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side), out tempValue))
            {
                // The width is taken as absolute, so the top always runs away from the origin on
                // the current side.
                dx = this.side * Math.Abs(tempValue);
            }

            Vector vTop = new Vector(dx, dy);

            dx = 0.0;
            dy = 0.0;
            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.BackFace_dx, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side), out tempValue))
            {
                dx = this.side * tempValue;
            }
            if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue().Invoke(this.BackFace_dy, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.Parse(this.RefPoint), side), out tempValue))
            {
                // Back dy is forced downward, whatever sign was given.
                dy = -1.0 * Math.Abs(tempValue);
            }

            Vector vBack = new Vector(dx, dy);

            // Worked example with side +1, origin (0,0), front (3,6), top 5 and back (3,6): the
            // points are (3,6), (8,6) and (11,0).
            p += vFront;
            points.Add(p);
            p += vTop;
            points.Add(p);
            p += vBack;
            points.Add(p);

            // The extra point lands on the line through the origin with the adjusted slope. With
            // raw slope −0.02 and side +1, (11,0) drops 0.22 to (11,−0.22); on side −1, both the
            // slope and x flip sign, giving the same drop. Without a slope, the third point is
            // last and becomes the back base point.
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
