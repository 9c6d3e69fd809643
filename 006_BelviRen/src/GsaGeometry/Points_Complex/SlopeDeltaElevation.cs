/*
 * Places one point by rising or falling a given elevation from a reference point along a slope,
 * solving the horizontal offset as elevation divided by slope. Outside Construction mode the slope
 * is the evaluated superelevation reference when one is set and parses; otherwise it is the Slope
 * parameter. Either value is multiplied by the side value. Outside Construction mode, an elevation
 * target replaces the delta before the offset is solved, and an offset target then replaces the
 * solved offset. A zero slope leaves the offset at 0 unless an offset target applies and marks the
 * point as not existing; a missing reference leaves it on the reference location.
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
	/// SlopeDeltaElevation Geometry Class
	/// </summary>
	/// <remarks></remarks>
	[Serializable()]
	[MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
	[GeometryTypeCode(GeometryTypeCodeEnum.SlopeDeltaElevation)]
	public class SlopeDeltaElevation : PointSlopeGeometryBase
	{

		//--------------------------------------------------------------------------------

        public SlopeDeltaElevation()
		{
			// Empty targets count as unused in GetGeometry.
			DeltaElev = "1.0";
            ElevationTarget = string.Empty;
            OffsetTarget = string.Empty;
		}

        public override void SetDefaultValues()
        {
			// Base defaults are applied first, then DeltaElev is taken from the configured
			// setting.
			base.SetDefaultValues();
            DeltaElev = Properties.Settings.Default.DefaultDeltaElevation.ToString();
        }

        //--------------------------------------------------------------------------------

		#region Params

		//--------------------------------------------------------------------------------

		#region DeltaElev

		//--------------------------------------------------------------------------------

		[Param("Delta Elevation", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
		public string DeltaElev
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
            return GeometryTypeCodeEnum.SlopeDeltaElevation;
        }

		public override bool IsGetGeometryImplemented()
		{
			return true;
		}

		//--------------------------------------------------------------------------------

		public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils,
                                         out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
        {
            double DirValid = SaRtUtils.GetSide()();

			ISaPointBase RefPoint = new SaPointBase();
            bool refPointExists = false;
			// The local RefPoint holds the resolved point and hides the RefPoint id property. The
			// id is read as this.RefPoint and parsed with int.Parse, which throws on a non-integer
			// id.
			RefPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out refPointExists);

			double OffsetValue = 0;
			double ElevValue = 0;
			double tmp = double.NaN;
			bool zeroSlope = false;

			if (refPointExists)
			{
				tmp = double.NaN;

				// If DeltaElev does not parse, ElevValue stays 0.
				if (ConversionUtils.TryParseDouble(
					SaRtUtils.GetParamValue()(DeltaElev, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), DirValid), out tmp))
					ElevValue = tmp;

				double slopeValue = double.NaN;
				bool SESlopeUsed = false;

				tmp = double.NaN;

				// The superelevation source is used only when all of these hold: the mode is not
				// Construction, Superelevation is not blank, the DoNotUse enum name does not end
				// with its text, and the evaluated value parses. AdjustSERefForLiteral prepares
				// the text before evaluation.
				if (((Mode != SaMode.Construction) &&
                     (Superelevation.Trim() != string.Empty) &&
                     (!SuperelevationTypeEnum.DoNotUse.ToString().EndsWith(Superelevation)) &&
                     ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(SEReferenceUtilities.AdjustSERefForLiteral(Superelevation),
						 GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), DirValid), out tmp)))
                {
                    slopeValue = DirValid * tmp;
                    SESlopeUsed = true;
                }

				// Falls back to the Slope parameter only when the superelevation branch supplied
				// nothing. Example: Slope -0.02 on side -1 gives slopeValue 0.02.
				if (!SESlopeUsed &&
                    ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Slope, GetParentSubassembly(), SaRtUtils.GetPoint(),
						int.Parse(this.RefPoint), DirValid), out tmp))
				{
					slopeValue = DirValid * tmp;
				}

				// If neither source parsed, slopeValue is still NaN. NaN is not equal to 0, so
				// zeroSlope stays false and the division below yields NaN.
				zeroSlope = slopeValue == 0;

                if (Mode != SaMode.Construction)
                {
                    // Applied before the division, so the solved offset follows the target
                    // elevation along the same slope. The reference elevation is subtracted
                    // because the target is absolute.
                    if (ElevationTarget != string.Empty)
                    {
						tmp = double.NaN;

						if (ConversionUtils.TryParseDouble(
							SaRtUtils.GetParamValue()(ElevationTarget, GetParentSubassembly(), SaRtUtils.GetPoint(),
								int.Parse(this.RefPoint), DirValid), out tmp))
						{
							ElevValue = tmp - RefPoint.Elevation;
						}
					}
                }
                if (!zeroSlope)
                {
                    // Example: ElevValue 1.0 and slopeValue -0.02 give OffsetValue -50. On the
                    // other side the slope is 0.02 and the offset is 50.
                    OffsetValue = ElevValue / slopeValue;
                }

                if (Mode != SaMode.Construction)
                {
                    // Applied after the division, so a parsed offset target replaces the solved
                    // offset, and with both targets set the slope no longer affects the position.
                    // Example: target 12 on side 1 with reference offset 5 gives 7.
                    if (OffsetTarget != string.Empty)
                    {
						tmp = double.NaN;

						if (ConversionUtils.TryParseDouble(
							SaRtUtils.GetParamValue()(OffsetTarget, GetParentSubassembly(), SaRtUtils.GetPoint(),
								int.Parse(this.RefPoint), DirValid), out tmp))
						{
							OffsetValue = DirValid * tmp - RefPoint.Offset;
						}
					}
                }
			}

			Vector grad = new Vector(OffsetValue, ElevValue);

			// Codes are evaluated only for a point that exists, so a zero slope or a missing
			// reference leaves them empty.
			string Codes = refPointExists && !zeroSlope ? SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), DirValid) : string.Empty;

			SaPointBase pnt = new SaPointBase() { Exists = refPointExists && !zeroSlope, GeometryId = this.GeometryId, Id = int.Parse(this.PointId) };
			// Shifts the resolved reference by (OffsetValue, ElevValue). With a missing reference
			// both are 0.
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
