/*
 * Places one point on a slope from a reference point so that it reaches a given absolute
 * elevation, solving the horizontal offset as the elevation difference divided by slope. Outside
 * Construction mode the slope comes from the evaluated superelevation reference when one is set
 * and parses; otherwise it comes from the Slope parameter. Either value is multiplied by the side
 * value. Outside Construction mode an elevation target replaces Elev before the offset is solved,
 * and an offset target then replaces the solved offset. A zero slope or a missing reference marks
 * the point as not existing with empty codes.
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
	/// SlopeElevation Geometry Class
	/// </summary>
	/// <remarks></remarks>
	[Serializable()]
	[GeometryTypeCode(GeometryTypeCodeEnum.SlopeElevation)] 
	[MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
	public class SlopeElevation : PointSlopeGeometryBase
	{
		//--------------------------------------------------------------------------------

        public SlopeElevation()
		{
			// Elev is an absolute elevation rather than a delta, and it defaults to 0.0. The
			// targets start empty, which means unused.
			Elev = "0.0";
            ElevationTarget = string.Empty;
            OffsetTarget = string.Empty;
		}

        //--------------------------------------------------------------------------------

		#region Params

		//--------------------------------------------------------------------------------

		#region Elev

		//--------------------------------------------------------------------------------

		[Param("Elevation", ParamAttribute.ParamTypeEnum.Elevation, false, Category = "Geometry")]
		public string Elev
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
			return GeometryTypeCodeEnum.SlopeElevation;
		}

		//--------------------------------------------------------------------------------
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
            // The local RefPoint hides the RefPoint id property. The id is read as this.RefPoint
            // and parsed with int.Parse, which throws on a non-integer id.
            RefPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out refPointExists);

            double OffsetValue = 0;
            double ElevValue = 0;
			double tmp = double.NaN;
			bool zeroSlope = false;

            if (refPointExists)
            {
				// Converts the absolute elevation into a rise from the reference. Example: Elev
				// 100 with reference elevation 102 gives ElevValue -2. A failed parse leaves 0.
				if (ConversionUtils.TryParseDouble(
					SaRtUtils.GetParamValue()(Elev, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), DirValid), out tmp))
					ElevValue = tmp - RefPoint.Elevation;

				double slopeValue = double.NaN;
				bool SESlopeUsed = false;

				tmp = double.NaN;

				// The superelevation source applies only when all of these hold: the mode is not
				// Construction, the text is not blank, the DoNotUse enum name does not end with
				// it, and its evaluated value parses.
				if (((Mode != SaMode.Construction) && 
					(Superelevation.Trim() != string.Empty) && 
					(!SuperelevationTypeEnum.DoNotUse.ToString().EndsWith(Superelevation)) && 
					ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(SEReferenceUtilities.AdjustSERefForLiteral(Superelevation), 
						GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), DirValid), out tmp)))
				{
					slopeValue = DirValid * tmp;
					SESlopeUsed = true;
				}
				// Otherwise the Slope parameter supplies the slope, also multiplied by the side
				// value.
				if (!SESlopeUsed && 
					ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Slope, GetParentSubassembly(), SaRtUtils.GetPoint(), 
						int.Parse(this.RefPoint), DirValid), out tmp))
				{
					slopeValue = DirValid * tmp;
				}

                // A NaN slope, meaning neither source parsed, is not equal to 0. It is therefore
                // not treated as zero, and the division below yields NaN.
                zeroSlope = slopeValue == 0;

                if (Mode != SaMode.Construction)
                {
                    // Applied before the division, so the solved offset reaches the target
                    // elevation. The reference elevation is subtracted because the target is
                    // absolute.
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
                    // Example: ElevValue -2 and slopeValue -0.02 give OffsetValue 100.
                    OffsetValue = ElevValue / slopeValue;
                }

                if (Mode != SaMode.Construction)
                {
                    // Applied after the division. A parsed target replaces the solved offset with
                    // the side-adjusted target minus the reference offset, so the slope no longer
                    // sets the offset.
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

			// With a zero slope, codes stay empty and Exists is false. The point still carries the
			// elevation change at the reference offset unless an offset target moved it.
			string Codes = refPointExists && !zeroSlope ? SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(),
				int.Parse(this.RefPoint), DirValid) : string.Empty;

			SaPointBase pnt = new SaPointBase() { Exists = refPointExists && !zeroSlope, GeometryId = this.GeometryId, Id = int.Parse(this.PointId) };
			// Shifts the resolved reference by (OffsetValue, ElevValue).
			pnt.FromPoint(RefPoint.ToPoint() + grad);
			pnt.Codes = Codes;
			pnt.SetGeom(this);

			Points = new SaPointBase[] { pnt };
			Links = null;
			Shapes = null;

			return true;
        }

        //--------------------------------------------------------------------------------
    }
}
