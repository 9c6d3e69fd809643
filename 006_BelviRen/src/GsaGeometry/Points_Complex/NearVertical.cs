/*
 * Places one point a small horizontal distance from a reference point. Its vertical change comes
 * from the inherited DeltaElev parameter or, outside Construction mode, from an elevation target.
 * The offset is the evaluated OffsetFromVert multiplied by the side value, so a single parameter
 * mirrors to the other side. When the reference point is missing, both components stay 0, the
 * point lands on whatever GetRefPoint returned, and it carries Exists false and no codes.
 */
#region Imports

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using SybeTraAppUtils.Conversion;
using SybeTraAppUtils.Math;
using SybeTraAppUtils;
using SybeTraAppUtils.Extensions;
using static BelviRen.GsaGeometry.GsaGeometryHelper;

#endregion

namespace BelviRen.GsaGeometry.Points_Complex
{
	//--------------------------------------------------------------------------------
	//--------------------------------------------------------------------------------
	//--------------------------------------------------------------------------------
	/// <summary>
	/// NearVertical Geometry Class
	/// </summary>
	/// <remarks></remarks>
	[Serializable()]
	[MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
	[GeometryTypeCode( GeometryTypeCodeEnum.NearVertical )]
	public class NearVertical : Vertical, IRequiresSetDefaultValuesInEditor
	{

		//--------------------------------------------------------------------------------

		public NearVertical()
		{
			// Defaults to -0.001. SetDefaultValues replaces it with the configured
			// DefaultOffsetFromVertical setting.
			OffsetFromVert = "-0.001";
		}

		public void SetDefaultValues()
		{
			OffsetFromVert = Properties.Settings.Default.DefaultOffsetFromVertical.ToString();
		}

		//--------------------------------------------------------------------------------

		#region Params

		//--------------------------------------------------------------------------------

		[Param("Offset From Vertical", ParamAttribute.ParamTypeEnum.Distance, false, Category = "Geometry")]
		public string OffsetFromVert
		{
			get;
			set;
		}

		#endregion

		//--------------------------------------------------------------------------------

		protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
		{
			return GeometryTypeCodeEnum.NearVertical;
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
			// Side value. It flips the sign of the offset and is passed to every parameter
			// evaluation.
			double DirValid = SaRtUtils.GetSide()();

			ISaPointBase RefPoint = new SaPointBase();
			bool refPointExists = false;
			// Replaces the placeholder created above. The local RefPoint hides the RefPoint id
			// property, which is read as this.RefPoint and parsed with int.Parse, which throws on
			// a non-integer id.
			RefPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out refPointExists);

			double offDistance = 0;
			double elevValue = 0;

			if (refPointExists)
			{
				double tmp = double.NaN;

				// Example: OffsetFromVert -0.001 on side -1 gives offDistance 0.001. A failed
				// parse leaves offDistance at 0.
				if (ConversionUtils.TryParseDouble(
					SaRtUtils.GetParamValue()(OffsetFromVert, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), DirValid), out tmp))
					offDistance = DirValid * tmp;

				tmp = double.NaN;

				// A failed parse leaves elevValue at 0.
				if (ConversionUtils.TryParseDouble(
					SaRtUtils.GetParamValue()(DeltaElev, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), DirValid), out tmp))
					elevValue = tmp;

				// Outside Construction mode, a non-empty ElevationTarget that parses overrides
				// DeltaElev. The target is absolute, so the reference elevation is subtracted to
				// turn it into a delta.
				if (Mode != SaMode.Construction)
				{
					tmp = double.NaN;

					if (ElevationTarget != string.Empty &&
						ConversionUtils.TryParseDouble(
							SaRtUtils.GetParamValue()(ElevationTarget, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), DirValid), out tmp))
						elevValue = tmp - RefPoint.Elevation;
				}
			}

			// Example: a reference at offset 2 and elevation 10, with offDistance 0.001 and
			// elevValue 1.5, gives a point at (2.001, 11.5).
			Vector grad = new Vector(offDistance, elevValue);

			// Codes are evaluated only when the reference exists, because the evaluation needs the
			// parsed reference id.
			string Codes = refPointExists ? SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), DirValid) : string.Empty;

			// Exists mirrors the reference point, so a missing reference still yields a point,
			// flagged as not existing.
			SaPointBase pnt = new SaPointBase() { Exists = refPointExists, GeometryId = this.GeometryId, Id = int.Parse(this.PointId) };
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
