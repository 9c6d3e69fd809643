/*
 * Places one point at a given distance from the reference point, in a direction set by a
 * deflection angle. The angle is measured from the line that runs from the slope reference point
 * through the reference point. GetGeometry resolves the distance and angle, flips the angle by
 * Side, adds the line's direction, and collapses the distance to zero when either point is
 * invalid.
 */
#region Using

using System;
using System.Collections.Generic;
using System.Windows;

using SybeTraAppUtils.Conversion;

using BelviRen.TxtHlpr;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;

using static BelviRen.GsaGeometry.GsaGeometryHelper;

#endregion // Using

namespace BelviRen.GsaGeometry
{
    #region DeflectionAngleDistance

    [Serializable]
    [GeometryTypeCode(GeometryTypeCodeEnum.DeflectionAngleDistance)]
    [MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
    public class DeflectionAngleDistance : Points_Complex.AngleDistance
    { 
        #region Constructor

        public DeflectionAngleDistance() : base()
        {
            SlopeRefPt = "-1";
        }

        #endregion // Constructor

        #region GetMyGeometryTypeCode

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.DeflectionAngleDistance;
        }

        #endregion // GetMyGeometryTypeCode

        #region SlopeRefPt

        [Param("Slope Reference Point", ParamAttribute.ParamTypeEnum.PointId, false, Category = "_References")]
        public string SlopeRefPt { get; set; }

        #endregion // SlopeRefPt

        #region GetPropertyDisplayNameOverride

        /// <summary>
        /// Renames only the inherited Angle parameter. It returns false for every other property,
        /// so those keep their normal names.
        /// </summary>
        public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
        {
            NewDisplayName = string.Empty;

            if (propertyName == "Angle")
            {
                NewDisplayName = "Deflection Angle";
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
            // Multiplying by Side turns the angle the other way when Side is -1.
            AngleDegVal *= Side; // adjust for side...
            double AngleRadVal = AngleDegVal * (Math.PI / 180);

            // The base direction runs from SlopeRef to the reference point, so a zero angle
            // continues straight on past the reference point. If the two points coincide, the
            // vector is zero and Atan2 returns 0.
            Vector SlopeRefVctr = RefPointVal.ToPoint() - SlopeRef.ToPoint();
            double SlopeAngleRadVal = Math.Atan2(SlopeRefVctr.Y, SlopeRefVctr.X);

            AngleRadVal += SlopeAngleRadVal;

            var OutPt = new SaPointBase();
            
            // With an invalid reference or slope point, the output sits on the reference point and
            // Exists is false.
            if ((RefPointValid == false) || (SlopeRef.Exists == false))
            {
                DistanceVal = 0.0;
            }

            // Example: SlopeRef (0,0), reference (10,0), Distance 5, Angle 30, Side 1 give base
            // angle 0 and a total of 30°, so the result is (14.33, 2.5). With Side -1 it is
            // (14.33, -2.5).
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

    #endregion // DeflectionAngleDistance
}
