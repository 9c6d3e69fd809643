/*
 * Places one point at a given distance from the reference point, in a direction found by adding a
 * delta angle to the direction from the reference point toward the slope reference point. It
 * follows the same steps as DeflectionAngleDistance, except that this base direction points the
 * opposite way. The angle follows Side, and an invalid point collapses the distance to zero.
 */
#region Using

using System;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.Properties;
using BelviRen.SaGeometryBase;
using BelviRen.TxtHlpr;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

using System.Collections.Generic;

using System.Windows;


#endregion // Using

namespace BelviRen.GsaGeometry.Points_Complex
{
    #region DeltaAngleDistance

    [Serializable]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    [GeometryTypeCode(GeometryTypeCodeEnum.DeltaAngleDistance)]
    public class DeltaAngleDistance : AngleDistance
    { 
        #region Constructor

        public DeltaAngleDistance() : base()
        {
            SlopeRefPt = "-1";
        }

        #endregion // Constructor

        #region GetMyGeometryTypeCode

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.DeltaAngleDistance;
        }

        #endregion // GetMyGeometryTypeCode

        #region SlopeRefPt

        [Param("Slope Reference Point", ParamAttribute.ParamTypeEnum.PointId, false, Category = "_References")]
        public string SlopeRefPt { get; set; }

        #endregion // SlopeRefPt

        #region GetPropertyDisplayNameOverride

        /// <summary>
        /// Renames only the inherited Angle parameter and returns false for every other property.
        /// </summary>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            NewDisplayName = string.Empty;

            if (propertyName == "Angle")
            {
                NewDisplayName = "Delta Angle";
            }

            return NewDisplayName != string.Empty;
        }

        #endregion // GetPropertyDisplayNameOverride

        #region GetGeometry

        public override bool GetGeometry(
            SaMode Mode,
            SubassemblyRuntimeUtilities SaRtUtils,
            out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            double Side = SaRtUtils.GetSide()();

            double DistanceVal = 0.0;
            ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.Distance, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side), out DistanceVal);

            bool RefPointValid = false;
            var RefPointVal = SaRtUtils.GetRefPoint()(this.RefPoint, out RefPointValid);

            var SlopeRef = SaRtUtils.GetPoint()(this.SlopeRefPt);

            double AngleDegVal = 0.0;
            ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.Angle, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side), out AngleDegVal);
            // With Side -1 the delta angle turns the other way.
            AngleDegVal *= Side; // adjust for side...
            double AngleRadVal = AngleDegVal * (Math.PI / 180);

            // The base direction points from the reference point toward SlopeRef, so a zero angle
            // heads straight at the slope reference point. Coinciding points give a zero vector,
            // for which Atan2 returns 0.
            Vector SlopeRefVctr = SlopeRef.ToPoint() - RefPointVal.ToPoint();
            double SlopeAngleRadVal = Math.Atan2(SlopeRefVctr.Y, SlopeRefVctr.X);

            AngleRadVal += SlopeAngleRadVal;

            var OutPt = new SaPointBase();

            // With an invalid reference or slope point, the output sits on the reference point and
            // Exists is false.
            if ((RefPointValid == false) || (SlopeRef.Exists == false))
            {
                DistanceVal = 0.0;
            }

            // Example: reference (10,0), SlopeRef (0,0), Distance 5, Angle 30, Side 1 give base
            // angle 180° and a total of 210°. The result is (10 - 4.33, 0 - 2.5) = (5.67, -2.5).
            OutPt.Offset = RefPointVal.Offset + (DistanceVal * Math.Cos(AngleRadVal));
            OutPt.Elevation = RefPointVal.Elevation + (DistanceVal * Math.Sin(AngleRadVal));
            OutPt.Id = int.Parse(this.PointId);
            OutPt.GeometryId = this.GeometryId;
            OutPt.Codes = SaRtUtils.GetParamValue()(this.PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), Side);
            OutPt.SetGeom(this);
            OutPt.Exists = RefPointValid && SlopeRef.Exists;

            Points = new ISaPointBase[] { OutPt };
            Links = null;
            Shapes = null;

            return true;
        }

        #endregion // GetGeometry
    }

    #endregion // DeltaAngleDistance
}
