/*
 * Builds a dike cross-section outline from six dimension parameters and a segment count. The
 * constructor seeds default text values, and GetLockedProperties locks the dimensions below the
 * Professional and Ultimate editions. GetPointsImplement parses the values and returns ordered
 * points: around a fillet of Radius1 near the origin, up the front face, over an arc of Radius2 at
 * the top, then down to the base-width point. Horizontal distances take their sign from side, so
 * the shape mirrors when side is negative.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Effects;
using System.Windows.Media.Media3D;
using BelviRen.SaGeometryBase;
using BelviRen.Enumerations;
using SybeTraAppUtils.Conversion;
using SybeTraAppUtils.Collections;
using SybeTraAppUtils.MemoryUtils;
using SybeTraAppUtils.IOUtils;
namespace BelviRen.GsaGeometry.Points_Complex {
	[Serializable]
	[GeometrySubcategory("CalTrans")]
	[GeometryTypeCode(GeometryTypeCodeEnum.Dike_CaltransTypeD)]
	[MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
	public class Dike_CaltransTypeD : Dike_Base {

		#region Constructor
		/// <summary>
		/// The defaults stay as text with an inch mark, and only GetPointsImplement turns them into
		/// numbers; Dike_CaltransTypeE reuses this geometry with its own defaults.
		/// </summary>
		public Dike_CaltransTypeD() {
			Height = "6\"";
			FrontFaceWidth = "20\"";
			BaseWidth = "26\"";
			FrontFaceSlope = "0.25";
			Radius1 = "1\"";
			Radius2 = "1\"";
			NumSegs = "4";
			PointCodes = "DikeTypeD";
		}
		#endregion

		#region Serializable Properties

		[BelviRen.Param("Height", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
		public virtual string Height { get; set; }

		[BelviRen.Param("Base Width", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
		public virtual string BaseWidth { get; set; }

		[BelviRen.Param("Front Face Slope", ParamAttribute.ParamTypeEnum.Slope, false, Category = "Geometry")]
		public virtual string FrontFaceSlope { get; set; }

		[BelviRen.Param("Front Face Width", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
		public virtual string FrontFaceWidth { get; set; }

		[BelviRen.Param("Radius 1", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
		public virtual string Radius1 { get; set; }

		[BelviRen.Param("Radius 2", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
		public virtual string Radius2 { get; set; }

		[BelviRen.Param("Number of Curve Segments", ParamAttribute.ParamTypeEnum.IntegerLiteral, false, Category = "Logical Properties")]
		public string NumSegs { get; set; }

		#endregion

		/// <summary>
		/// Starts from the base class list, which is skipped when null or empty, and appends the
		/// six dimension names for every other edition; NumSegs is never locked here.
		/// </summary>
		public override IEnumerable<string> GetLockedProperties(FeatureSetEnum featureSet) {

			var val = base.GetLockedProperties(featureSet);
			var propertiesNames = new List<string>();
			if (!val.IsNullOrEmpty()) {
				propertiesNames.AddRange(val);
			}

			if ((featureSet != FeatureSetEnum.ProfessionalEdition) && (featureSet != FeatureSetEnum.UltimateEdition)) {
				propertiesNames.Add("Height");
				propertiesNames.Add("BaseWidth");
				propertiesNames.Add("FrontFaceSlope");
				propertiesNames.Add("FrontFaceWidth");
				propertiesNames.Add("Radius1");
				propertiesNames.Add("Radius2");
			}

			return propertiesNames.ToArray();
		}

		#region non-serialized / inner workings

		#region GetPoints routine.

		/// <summary>
		/// Every parameter is resolved through GetParamValue against the parent subassembly and
		/// RefPoint, and a value that fails to parse stays zero; int.Parse(RefPoint) throws when
		/// RefPoint is not an integer string.
		/// </summary>
		protected override IEnumerable<Point> GetPointsImplement(GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils) {

			var pts = new List<Point>();
			double height = 0d, baseWidth = 0d, frontFaceSlope = 0d, frontFaceWidth = 0d, r1 = 0d, r2 = 0d;
			double val = 0d;
			bool useMinPts = false;

			if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Height, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out val)) {
				// Height and both radii are taken as magnitudes, while the widths and the slope
				// also take side as their sign.
				height = Math.Abs(val);
			}
			val = 0d;
			if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(BaseWidth, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out val)) {
				baseWidth = side * Math.Abs(val);
			}
			val = 0d;
			if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(FrontFaceSlope, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out val)) {
				// A zero slope becomes 0.0001, so the slope passed to FilletCurve is never exactly
				// zero.
				if (val == 0) {
					val = 0.0001;
				}
				frontFaceSlope = side * Math.Abs(val);
			}
			val = 0d;
			if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(FrontFaceWidth, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out val)) {
				frontFaceWidth = side * Math.Abs(val);
			}
			val = 0d;
			if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Radius1, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out val)) {
				r1 = Math.Abs(val);
			}
			val = 0d;
			if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Radius2, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out val)) {
				r2 = Math.Abs(val);
			}

			// Example with values 6, 26, 0.25, 20, 1, 1, side 1 and P0 at (0,0): TopP is (20,6),
			// BottomP is (26,0), and topOfR2, the centre of the Radius2 arc, is (20,5).
			var P0 = this.Origin.ToPoint();
			Point TopP = new Point(P0.X + frontFaceWidth, P0.Y + height);
			Point BottomP = new Point(P0.X + baseWidth, P0.Y);
			Point topOfR2 = new Point(TopP.X, TopP.Y - r2);

			double faceLength = height - r2;
			// In the example this distance is about 7.81; if r2 or faceLength exceeds it,
			// Math.Asin returns NaN and the tangent points become NaN.
			double lenBtmP = (topOfR2 - BottomP).Length;

			// This angle is always positive that is why we have the following code to use side as a factor.
			double angle1 = Math.Asin(r2 / lenBtmP);
			// angle2 is the rise of the line from BottomP to the arc centre (39.8° in the
			// example), and angle1 is the angle between that line and the tangent from BottomP
			// (7.4°); their difference from 90° (angle4, 42.8°) points from the centre to TanPnt1.
			double angle2 = Math.Asin(faceLength / lenBtmP);
			double angle3 = 90 * SybeTraAppUtils.Extensions.DoubleExtensions.DegreesToRadians - angle1;
			double angle4 = angle3 - angle2;

			double dx = side * r2 * Math.Cos(angle4);
			double dy = r2 * Math.Sin(angle4);

			// TanPnt1 is where the line down to BottomP touches the Radius2 arc, about (20.73,
			// 5.68) in the example.
			Point TanPnt1 = new Point(topOfR2.X + dx, topOfR2.Y + dy);

			// The angle of the front face below the horizon line, taken as a positive value.
			double rads1 = Math.Abs(Math.Atan(Math.Abs(frontFaceSlope)));
			// Then we subtract that from 90 degrees. 
			double rads2 = 90 * SybeTraAppUtils.Extensions.DoubleExtensions.DegreesToRadians - rads1;
			// Now we have the angle we need to find point 2. 
			// Since we know all the angles and one side of the triangle we can determine the other sides
			dx = r2 * -1 * side * Math.Cos(rads2);
			dy = r2 * Math.Sin(rads2);
			// TanPnt2 lies on the arc where the radius is perpendicular to the front face slope;
			// for slope 0.25 it is about (19.76, 5.97).
			Point TanPnt2 = new Point(topOfR2.X + dx, topOfR2.Y + dy);

			Point centerPnt = default(Point), intersectPnt = default(Point);
			Point cornerPnt = default(Point), cornerPnt2 = default(Point);

			// The outline is built only when FilletCurve reports success and fills centerPnt,
			// intersectPnt and the two corner points used by the Radius1 sweep; 99999 is passed
			// unchanged as the first slope.
			if (GsaGeometryHelper.FilletCurve(P0, TanPnt2, 99999, frontFaceSlope, r1, out centerPnt, out intersectPnt, out cornerPnt, out cornerPnt2)) {

				double numSegs = 4;
				val = 0;
				// If NumSegs does not parse, the count stays 4; a parsed value is made positive
				// and raised to at least 2.
				if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(NumSegs, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out val)) {
					numSegs = Math.Abs(val);
					if (numSegs < 2) {
						numSegs = 2;
					}
				}
				// The Radius1 centre is added only when it lies above P0's elevation.
				if (centerPnt.Y > P0.Y) { pts.Add(centerPnt); }
				// The order of these calls sets the order of the outline, from the Radius1 arc up
				// to TanPnt2, over the Radius2 arc to TanPnt1, then down to BottomP.
				pts.AddRange(GsaGeometryHelper.SweepCurve(r1, cornerPnt, centerPnt, intersectPnt, numSegs).ToArray());
				pts.Add(intersectPnt);
				pts.Add(TanPnt2);
				pts.AddRange(GsaGeometryHelper.SweepCurve(r2, topOfR2, TanPnt2, TanPnt1, numSegs).ToArray());
				pts.Add(TanPnt1);
				pts.Add(BottomP);
			} else {
				// When the level line slope is zero, a failed fillet gives an empty list.
				if (SideAdjustedLevelLineSlope == 0) {
					// This should fail only due to levelline extended beyond base point.
					useMinPts = true; // later down in the code we will reset the point list.
				}
			}

			if (!useMinPts && SideAdjustedLevelLineSlope != 0) {
				// The last point is BottomP moved vertically by the level line slope times its
				// horizontal distance from P0; for example, slope -0.02 over 26 gives -0.52.
				var offset = new Vector(0, SideAdjustedLevelLineSlope * (BottomP.X - P0.X));
				pts.Add(BottomP + offset);
			}

			if (useMinPts) {
				pts.Clear();
			}
			return pts;
		}
		#endregion


		#region "Non-Geometry Implementation"
		protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() {
			return GeometryTypeCodeEnum.Dike_CaltransTypeD;
		}
		#endregion

		#endregion
	}
}
