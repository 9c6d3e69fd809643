/*
 * Places one point at a given horizontal distance from a reference point and derives its elevation
 * change as offset times slope. Outside Construction mode the slope comes from the evaluated
 * superelevation reference when one is set and parses; otherwise it comes from the Slope
 * parameter. The slope and the offset are each multiplied by the side value. Outside Construction
 * mode an offset target replaces the offset before the elevation is computed, and an elevation
 * target then replaces the computed elevation. A missing reference leaves the point on the
 * reference location with Exists false and empty codes.
 */
#region Imports

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using SybeTraAppUtils.Conversion;
using SybeTraAppUtils.Math;
using SybeTraAppUtils;
using SybeTraAppUtils.Extensions;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

#endregion

namespace BelviRen.GsaGeometry.Points_Complex
{
    //--------------------------------------------------------------------------------
    //--------------------------------------------------------------------------------
    //--------------------------------------------------------------------------------
    /// <summary>
    /// SlopeDeltaOffset Geometry Class
    /// </summary>
    /// <remarks></remarks>
    [Serializable()]
	[MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
	[GeometryTypeCode(GeometryTypeCodeEnum.SlopeDeltaOffset)]
    public class SlopeDeltaOffset : PointSlopeGeometryBase
    {

        //--------------------------------------------------------------------------------
        public SlopeDeltaOffset()
        {
            // Targets start empty, which GetGeometry treats as not set. DeltaOffset starts at 1.0
            // until SetDefaultValues applies the configured setting.
            DeltaOffset = "1.0";
            ElevationTarget = string.Empty;
            OffsetTarget = string.Empty;
        }

        public override void SetDefaultValues()
        {
			// Base defaults run first, so DeltaOffset is the last value assigned.
			base.SetDefaultValues();
            DeltaOffset = Properties.Settings.Default.DefaultDeltaOffset.ToString();
        }

        //--------------------------------------------------------------------------------

        #region Params

        //--------------------------------------------------------------------------------

        #region DeltaOffset

        //--------------------------------------------------------------------------------

        [Param("Delta Offset", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
        public string DeltaOffset
        {
            get;
            set;
        }

        //--------------------------------------------------------------------------------

        #endregion

        #region OffsetTarget
        
        //--------------------------------------------------------------------------------
        
        [Param("Offset Target Parameter Name", ParamAttribute.ParamTypeEnum.OffsetTarget, false, Category = "Target Parameters")]
        public string OffsetTarget
        {
            get;
            set;
        }

        //--------------------------------------------------------------------------------
        
        #endregion

        #region ElevationTarget
        
        //--------------------------------------------------------------------------------
        
        [Param("Elevation Target Parameter Name", ParamAttribute.ParamTypeEnum.ElevationTarget, false, Category = "Target Parameters")]
        public string ElevationTarget
        {
            get;
            set;
        }

        //--------------------------------------------------------------------------------

        #endregion

        //--------------------------------------------------------------------------------

        #endregion

        //--------------------------------------------------------------------------------

        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
        {
            return GeometryTypeCodeEnum.SlopeDeltaOffset;
        }

        //--------------------------------------------------------------------------------
        public override bool IsGetGeometryImplemented()
        {
            return true;
        }

        //-----------------------------------------------------------------------------------------------------------
        public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils,
                                         out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            double DirValid = SaRtUtils.GetSide()();

			ISaPointBase RefPoint = new SaPointBase();
            bool refPointExists = false;
            // The resolved point goes into a local that hides the RefPoint id property. The id is
            // read as this.RefPoint and parsed with int.Parse, which throws on a non-integer id.
            RefPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out refPointExists);

            double OffsetValue = 0;
            double ElevValue = 0;
            double tmp = double.NaN;
			// zeroSlope is never reassigned in this method, so it stays false and every !zeroSlope
			// test below passes. A zero slope simply multiplies out to an elevation change of 0.
			bool zeroSlope = false;

            if (refPointExists)
            {
                double slopeValue = double.NaN;
                bool SESlopeUsed = false;

				// Superelevation is used only when all of these hold: the mode is not
				// Construction, its text is not blank, the DoNotUse enum name does not end with
				// it, and the evaluated value parses.
				if (((Mode != SaMode.Construction) &&
                     (Superelevation.Trim() != string.Empty) &&
                     (!SuperelevationTypeEnum.DoNotUse.ToString().EndsWith(Superelevation)) &&
                     ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(SEReferenceUtilities.AdjustSERefForLiteral(Superelevation),
						 GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), DirValid), out tmp)))
                {
                    slopeValue = DirValid * tmp;
                    SESlopeUsed = true;
                }

				// Otherwise the Slope parameter is used. If that also fails to parse, slopeValue
				// stays NaN, and so does the computed elevation unless an elevation target
				// replaces it.
				if (!SESlopeUsed &&
                    ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Slope, GetParentSubassembly(), SaRtUtils.GetPoint(),
						int.Parse(this.RefPoint), DirValid), out tmp))
				{
					slopeValue = DirValid * tmp;
				}

                tmp = double.NaN;

				// Example: DeltaOffset 4 on side -1 gives OffsetValue -4. A failed parse leaves 0.
				if (ConversionUtils.TryParseDouble(
					SaRtUtils.GetParamValue()(DeltaOffset, GetParentSubassembly(), SaRtUtils.GetPoint(),
						int.Parse(this.RefPoint), DirValid), out tmp))
					OffsetValue = DirValid * tmp;

				if (Mode != SaMode.Construction)
                {
                    if (OffsetTarget != string.Empty)
                    {
						tmp = double.NaN;

						// The target is absolute, so the side is applied and then the reference
						// offset is subtracted. Example: target 12, side 1 and reference offset 5
						// give 7.
						if (ConversionUtils.TryParseDouble(
							SaRtUtils.GetParamValue()(OffsetTarget, GetParentSubassembly(), SaRtUtils.GetPoint(),
								int.Parse(this.RefPoint), DirValid), out tmp))
						{
							OffsetValue = DirValid * tmp - RefPoint.Offset;
						}
					}
                }
                if (!zeroSlope)
                {
                    // Computed from the offset after any target, so the elevation follows a target
                    // offset too. Example: OffsetValue 4 and slopeValue -0.02 give ElevValue
                    // -0.08.
                    ElevValue = OffsetValue * slopeValue;
                }

                if (Mode != SaMode.Construction)
                {
                    if (ElevationTarget != string.Empty)
                    {
						tmp = double.NaN;

						// Applied last, so a parsed elevation target overrides the slope result.
						// The reference elevation is subtracted to turn the target into a delta.
						if (ConversionUtils.TryParseDouble(
							SaRtUtils.GetParamValue()(ElevationTarget, GetParentSubassembly(), SaRtUtils.GetPoint(),
								int.Parse(this.RefPoint), DirValid), out tmp))
						{
							ElevValue = tmp - RefPoint.Elevation;
						}
					}
                }
			}

			Vector grad = new Vector(OffsetValue, ElevValue);

			// Because zeroSlope stays false here, codes and Exists depend only on whether the
			// reference point resolved.
			string Codes = refPointExists && !zeroSlope ? SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), 
				int.Parse(this.RefPoint), DirValid) : string.Empty;

			SaPointBase pnt = new SaPointBase() { Exists = refPointExists && !zeroSlope, GeometryId = this.GeometryId, Id = int.Parse(this.PointId) };
			// Shifts the resolved reference by (OffsetValue, ElevValue), which are both 0 when the
			// reference is missing.
			pnt.FromPoint(RefPoint.ToPoint() + grad);
			pnt.Codes = Codes;
			pnt.SetGeom(this);

			Points = new SaPointBase[] { pnt };
			Links = null;
			Shapes = null;

			return true;
        }

        //--------------------------------------------------------------------------------
        //--------------------------------------------------------------------------------
        //--------------------------------------------------------------------------------
    }
}
