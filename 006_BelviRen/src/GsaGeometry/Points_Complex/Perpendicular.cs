/*
 * Places one point at a set distance from a reference point, in the direction perpendicular to the
 * line from that reference point to a second slope reference point. The perpendicular is mirrored
 * by the side value and scaled to unit length, then multiplied by the evaluated Distance. The
 * point exists only when both references resolve. Construction mode still applies the offset
 * without them, while other modes fall back onto the reference point.
 */
#region Imports

using System;
using System.Collections.Generic;
using System.Linq;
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
    /// Perpendicular Geometry Class
    /// </summary>
    /// <remarks></remarks>
	[Serializable()]
	[MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
	[GeometryTypeCode(GeometryTypeCodeEnum.Perpendicular)]
	[GeometrySubcategory("Angle")]
	public class Perpendicular : PointGeometryBase, IRequiresSetDefaultValuesInEditor
    {
		public Perpendicular()
		{
			Distance = "1.0";
			// SlopeRefPoint is a point id string like RefPoint. GetMyRefPointIds adds it to the
			// reference list.
			SlopeRefPoint = "-1";
		}

		public void SetDefaultValues()
		{
			// Only Distance takes a configured default. SlopeRefPoint keeps its constructor value.
			Distance = Properties.Settings.Default.DefaultDistance.ToString();
		}

		#region Params

		//--------------------------------------------------------------------------------

		#region Distance

		//--------------------------------------------------------------------------------

		[Param("Distance", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
		public string Distance
		{
			get;
			set;
		}

		//--------------------------------------------------------------------------------

		#endregion

		//--------------------------------------------------------------------------------

		#region SlopeRefPoint

		//--------------------------------------------------------------------------------

		[Param("Slope RefPoint", ParamAttribute.ParamTypeEnum.PointId, Category = "_References")]
		public string SlopeRefPoint
		{
			get;
			set;
		}

		//--------------------------------------------------------------------------------

		#endregion

		//--------------------------------------------------------------------------------

		#endregion

		//--------------------------------------------------------------------------------

		public override IEnumerable<string> GetMyRefPointIds()
		{
			// Union also drops SlopeRefPoint if it equals an id the base already reports.
			return base.GetMyRefPointIds().Union(new string[] { SlopeRefPoint });
		}

		//--------------------------------------------------------------------------------

		protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
		{
			return GeometryTypeCodeEnum.Perpendicular;
		}

		public override bool GetGeometry( SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils,
			out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
		{
			double DirValid = SaRtUtils.GetSide()();

			// Both references are resolved before any existence check. Their returned points feed
			// the vector math below whatever the flags say.
			ISaPointBase slopePoint = SaRtUtils.GetRefPoint()(SlopeRefPoint, out bool slopePointExists);
			ISaPointBase refPoint = SaRtUtils.GetRefPoint()(RefPoint, out bool refPointExists);

			Vector normal = slopePoint.ToPoint() - refPoint.ToPoint();
			// Rotating (x, y) to (-y, x) turns the reference-to-slope direction 90 degrees
			// counterclockwise, and the side value then mirrors it. Example: reference (0,0) and
			// slope point (3,4) on side 1 give (-4,3), normalized to (-0.8,0.6).
			Vector NormalizedNormal = new Vector( -normal.Y, normal.X );
			NormalizedNormal = NormalizedNormal * SaRtUtils.GetSide()();
			NormalizedNormal.Normalize();

			// With Distance 5, the example above places the point at (-4,3). int.Parse throws on a
			// non-integer RefPoint.
			ConversionUtils.TryParseDouble( SaRtUtils.GetParamValue()(Distance, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), DirValid), out double tmp );

			// Construction mode always applies the offset, even when a reference is missing. Other
			// modes offset only when both references exist, and otherwise put the point on the
			// reference point.
			Point PointOnCenterLine2 = (Mode == SaMode.Construction) || (slopePointExists && refPointExists)
				? refPoint.ToPoint() + tmp * NormalizedNormal
				: refPoint.ToPoint();

			SaPointBase pnt = new SaPointBase();
			pnt.FromPoint( PointOnCenterLine2 );
			pnt.Id = int.Parse(PointId);
			pnt.GeometryId = this.GeometryId;
			// Codes are evaluated even when a reference is missing.
			pnt.Codes = SaRtUtils.GetParamValue()(this.PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), DirValid);
			pnt.SetGeom(this);
			// Requires both references, so in Construction mode a point can be positioned and
			// still be flagged as not existing.
			pnt.Exists = slopePointExists && refPointExists ? true : false;

			Points = new SaPointBase[] { pnt };
			Shapes = null;
			Links = null;

			return true;

		}

        //--------------------------------------------------------------------------------

		public override bool IsGetGeometryImplemented()
		{
			return true;
		}
	}
}
