/*
 * Fits a circular arc of a given radius into the corner between two sloped lines, each starting at
 * its own reference point. GetGeometry intersects the lines to find the PI, then steps back along
 * each line by the tangent length to place the two tangent points. It intersects the normals at
 * those points to find the arc centre and, when links are included, samples the arc into deferred
 * midpoints of one link. Optional named variables receive the PI and centre coordinates, and an
 * SaS host also gets both as construction points. The other overrides manage the two point ids,
 * the link id and their labels.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Effects;
using System.Windows.Media.Media3D;

using BelviRen.SaGeometryBase;
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;

using SybeTraAppUtils.IOUtils;
using SybeTraAppUtils.Collections;
using SybeTraAppUtils.MemoryUtils;
namespace BelviRen.GsaGeometry.Points_Complex {
	[Serializable]
	[MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
	[GeometryTypeCode(GeometryTypeCodeEnum.FilletCurve)]
	[GeometrySubcategory("Curves")]

	public class FilletCurve : IntersectSlopesBase, IRequiresSetDefaultValuesInEditor {

		#region Constructor
		/// <summary>
		/// Every id starts as "-1" until SetMyPointIds and SetMyLinkIds assign real ones.
		/// </summary>
		public FilletCurve() {
			IncludeLinks = "Yes";
			LinkCodes = string.Empty;
			LinkId = "-1";
			FlipSlope2 = "No";
			Radius = "1.0";
			Point2Id = "-1";
			Point2Codes = string.Empty;
			NumSegs = "16";
			PIElevationVariableName = string.Empty;
			PIOffsetVariableName = string.Empty;
			ArcCenterElevationVariableName = string.Empty;
			ArcCenterOffsetVariableName = string.Empty;
		}
		/// <summary>
		/// Replaces the constructor's 16 segments with the application setting
		/// CurveLinkTessNumDivisions.
		/// </summary>
		public void SetDefaultValues() {
			NumSegs = Properties.Settings.Default.CurveLinkTessNumDivisions.ToString();
		}
		#endregion

		#region Serializable Properties

		[BelviRen.Param("Include Link", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
		public string IncludeLinks { get; set; }

		[BelviRen.Param("Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
		public string LinkCodes { get; set; }

		[BelviRen.Param("LinkId", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
		public string LinkId { get; set; }

		[BelviRen.Param("Flip Slope 2", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
		public string FlipSlope2 { get; set; }

		[BelviRen.Param("Radius", ParamAttribute.ParamTypeEnum.DeltaDistance, false, Category = "Geometry")]
		public string Radius { get; set; }

		[BelviRen.Param("Tangent Point 2 Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
		public string Point2Id { get; set; }

		[BelviRen.Param("Tangent Point 2 Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
		public string Point2Codes { get; set; }

		[BelviRen.Param("Number of Segments", ParamAttribute.ParamTypeEnum.IntegerLiteral, false, Category = "Logical Properties")]
		public string NumSegs { get; set; }

		[BelviRen.Param("PI Offset Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
		public string PIOffsetVariableName { get; set; }

		[BelviRen.Param("PI Elevation Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
		public string PIElevationVariableName { get; set; }

		[BelviRen.Param("Arc Center Offset Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
		public string ArcCenterOffsetVariableName { get; set; }

		[BelviRen.Param("Arc Center Elevation Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
		public string ArcCenterElevationVariableName { get; set; }
		
		#endregion

		#region Non-serialized
		/// <summary>
		/// GetGeometry resets failed on each call and sets it when a reference point is missing or
		/// either intersection fails.
		/// </summary>
		protected bool failed = false;
		/// <summary>
		/// P0Exists reports whether RefPoint resolved and P1Exists whether RefPoint2 resolved; the
		/// tangent points exist only when both are true.
		/// </summary>
		protected bool P0Exists = false;
		protected bool P1Exists = false;

		/// <summary>
		/// The angle of the first tangent line
		/// </summary>
		protected double ThetaStart = 0;

		/// <summary>
		/// The angle of the second tangent line
		/// </summary>
		protected double ThetaEnd = 0;

		/// <summary>
		/// Flag whether Theta is reversed. If so add Pi to the value to recognize the correct direction.
		/// </summary>
		protected bool IsReversed = false;

		// Intersection of the slope lines and center of the arc.
		protected Point IntPnt = new Point();
		protected Point CtrPnt = new Point();

		// Value read from current side length of the subassembly (could be negitive for Right Side).
		protected double side = 1;
		/// <summary>
		/// theta0 and theta1 hold the directions, in radians, from each reference point toward the
		/// PI; r holds the parsed radius, or NaN when it does not parse.
		/// </summary>
		protected double theta0 = double.NaN;
		protected double theta1 = double.NaN;
		protected double r = double.NaN;

		#endregion

		#region Framework API Method Overrides

		/// <summary>
		/// PointId and PointCodes are relabelled as the first tangent point, and other names go to
		/// the base override; true is returned only when a non-empty name results.
		/// </summary>
		public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName) {
			NewDisplayName = string.Empty;

			if (propertyName == "PointId") {
				NewDisplayName = "Tangent Point 1 Id";
			} else if (propertyName == "PointCodes") {
				NewDisplayName = "Tangent Point 1 Codes";
			} else {
				base.GetPropertyDisplayNameOverride(propertyName, out NewDisplayName);
			}

			return NewDisplayName != string.Empty;
		}

		/// <summary>
		/// Overriding this in derived classes allows them to remember the left/right points for linkage to tranistions (i.e. Flood Analysis)
		/// </summary>
		/// <param name="tp0"></param>
		/// <param name="tp1"></param>
		protected virtual void CacheTanPoints(ISaPointBase tp0, ISaPointBase tp1) { }


		/// <summary>
		/// Always returns true, with the two tangent points first in Points; on any failure they
		/// are reset to the origin with Exists false, and Links and Shapes stay null.
		/// </summary>
		public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points,
			out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes) {

			// Values read from slope and theta1 and theta2 subassembly variables.
			double val = 0;
			// These locals hold slopes; the local theta1 hides the field of the same name, so that
			// field is written below as this.theta1.
			double theta1 = 0;
			double theta2 = 0;

			this.side = SaRtUtils.GetSide()();
			var P1 = SaRtUtils.GetRefPoint()(RefPoint, out P0Exists);
			var P2 = SaRtUtils.GetRefPoint()(RefPoint2, out P1Exists);

			var Pt0 = new SaPointBase();
			var Pt1 = new SaPointBase();

			Pt0.Id = int.Parse(PointId);
			Pt0.GeometryId = this.GeometryId;
			Pt0.Codes = SaRtUtils.GetParamValue()(PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side);
			Pt0.SetGeom(this);

			// A tangent point exists only when both reference points resolved.
			Pt0.Exists = P0Exists && P1Exists;

			Pt1.Id = int.Parse(Point2Id);
			Pt1.GeometryId = this.GeometryId;
			Pt1.Codes = SaRtUtils.GetParamValue()(Point2Codes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side);
			Pt1.SetGeom(this);

			Pt1.Exists = P0Exists && P1Exists;

			var Pts = new List<ISaPointBase>();
			Pts.Add(Pt0);
			Pts.Add(Pt1);

			// By default return null indicating no links or shapes where generated.
			Links = null;
			Shapes = null;
			failed = false;
			if (P0Exists && P1Exists) {
				if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Slope1, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out val)) {
					theta1 = val;
				}
				val = 0;
				if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Slope2, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out val)) {
					theta2 = val;
				}
				// Multiplying by side mirrors each grade, so -0.25 becomes 0.25 when side is -1.
				theta1 *= side; // take side into account on grade
				theta2 *= side;

				r = double.NaN;
				// A radius that does not parse leaves r as NaN, and tangentLength then falls back
				// to distances from the PI.
				if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(Radius, GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(RefPoint), side), out val)) {
					r = val;
				}
				// Any value starting with y or Y reverses the second slope after the side
				// adjustment.
				if (FlipSlope2.ToLower().StartsWith("y")) {
					theta2 *= -1;
				}
				if (GsaGeometryHelper.IntersectLines(P1.ToPoint(), P2.ToPoint(), theta1, theta2, out IntPnt)) {

					if (!string.IsNullOrEmpty(PIOffsetVariableName)) {
						// Offsets are posted multiplied by side, so a PI at X -10 with side -1 is
						// stored as 10; elevations are posted unchanged.
						SaRtUtils.SetVariableValue()(PIOffsetVariableName, IntPnt.X * this.side, this.GetParentSubassembly());
					}
					if (!string.IsNullOrEmpty(PIElevationVariableName)) {
						SaRtUtils.SetVariableValue()(PIElevationVariableName, IntPnt.Y, this.GetParentSubassembly());
					}

					// Construction points carry Id -1 and are added only when GetHostIsSaS reports
					// true.
					if (SaRtUtils.GetHostIsSaS()()) {
						SaPointBase PI = new SaPointBase();
						PI.FromPoint(IntPnt);
						PI.GeometryId = this.GeometryId;
						PI.Id = -1;
						PI.SetGeom(this);

						PI.PointType = PointTypeEnum.ConstructionPoint;
						Pts.Add(PI);
					}

					// A NaN or infinite slope is taken as a 90° direction; otherwise the direction
					// runs from the reference point to the PI. Example: P1 (0,0), P2 (10,0) and PI
					// (5,5) give theta0 45° and theta1 135°, so theta is 90°.
					theta0 = (double.IsNaN(theta1) || double.IsInfinity(theta1)) ? (90 * SybeTraAppUtils.Extensions.DoubleExtensions.DegreesToRadians) : CalcTheta(P1.ToPoint(), IntPnt);
					this.theta1 = (double.IsNaN(theta2) || double.IsInfinity(theta2)) ? (90 * SybeTraAppUtils.Extensions.DoubleExtensions.DegreesToRadians) : CalcTheta(P2.ToPoint(), IntPnt);
					var theta = this.theta1 - theta0;
					var theta_by_2 = theta / 2;

					Vector v0 = (IntPnt - P1.ToPoint());
					Vector v1 = (IntPnt - P2.ToPoint());

					// With r 2 and theta 90°, tangentLength is |2 / tan 45°| = 2; with no usable
					// radius it is the shorter distance to the PI, so the nearer reference point
					// becomes a tangent point.
					var tangentLength = Math.Abs((double.IsNaN(r) || double.IsInfinity(r)) ? ((v0.Length > v1.Length) ? v1.Length : v0.Length) : (r / Math.Tan((theta_by_2))));

					Vector revV0 = -v0;
					Vector revV1 = -v1;

					revV0.Normalize();
					revV1.Normalize();

					revV0 *= tangentLength;
					revV1 *= tangentLength;

					// Each tangent point lies tangentLength back from the PI toward its own
					// reference point, (3.59, 3.59) and (6.41, 3.59) in the example.
					Pt0.FromPoint(IntPnt + revV0);
					Pt1.FromPoint(IntPnt + revV1);
					
					// The hook runs after the tangent points are placed and before the centre is
					// found, so an override sees them even if the centre search then fails.
					CacheTanPoints(Pt0, Pt1);

					// Each normal is its line direction turned 90°, and the normals through the
					// two tangent points cross at the arc centre, (5, 2.17) in the example.
					var np0 = new Vector(-v0.Y, v0.X);
					np0.Normalize();
					var np1 = new Vector(-v1.Y, v1.X);
					np1.Normalize();

					var corners = new List<ISaPointBase>();
					if (GsaGeometryHelper.IntersectLines(Pt0.ToPoint(), Pt1.ToPoint(), np0, np1, out CtrPnt)) {

						if (!string.IsNullOrEmpty(ArcCenterOffsetVariableName)) {
							SaRtUtils.SetVariableValue()(ArcCenterOffsetVariableName, CtrPnt.X * this.side, this.GetParentSubassembly());
						}
						if (!string.IsNullOrEmpty(ArcCenterElevationVariableName)) {
							SaRtUtils.SetVariableValue()(ArcCenterElevationVariableName, CtrPnt.Y, this.GetParentSubassembly());
						}

						if (SaRtUtils.GetHostIsSaS()()) {
							SaPointBase ArcCenter = new SaPointBase();
							ArcCenter.FromPoint(CtrPnt);
							ArcCenter.GeometryId = this.GeometryId;
							ArcCenter.Id = -1;
							ArcCenter.SetGeom(this);

							ArcCenter.PointType = PointTypeEnum.ConstructionPoint;
							Pts.Add(ArcCenter);
						}

						// Only a value starting with y builds the link and the arc midpoints;
						// otherwise Links stays null while the points are still returned.
						if (IncludeLinks.ToLowerInvariant().StartsWith("y")) {

							var Lnk0 = new SaLinkBase();

							Lnk0.P0 = Pt0;
							Lnk0.P1 = Pt1;
							// Link codes are resolved with reference point -1 rather than
							// RefPoint.
							Lnk0.Codes = SaRtUtils.GetParamValue()(LinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), -1, side);

							Lnk0.Id = int.Parse(LinkId);
							Lnk0.GeometryId = this.GeometryId;

							// In the example the start angle is 135° and the end angle is 45°.
							ThetaStart = CalcTheta(CtrPnt, Pt0.ToPoint()); // Starting angle
							ThetaEnd = CalcTheta(CtrPnt, Pt1.ToPoint()); // Ending angle for circumference
							IsReversed = false;

							// Shifting one end by 2π keeps the sweep the short way round: a start
							// of 170° and an end of -170° differ by -340°, so the start becomes
							// -190° and the sweep spans 20°.
							var thetaDiff = ThetaEnd - ThetaStart;
							if (thetaDiff > Math.PI) {
								ThetaEnd -= SybeTraAppUtils.Extensions.DoubleExtensions.TwoPi;
							} else if (thetaDiff < -Math.PI) {
								ThetaStart -= SybeTraAppUtils.Extensions.DoubleExtensions.TwoPi;
							}

							// Theta increment
							var dTh = Math.Abs((ThetaEnd - ThetaStart) / ConversionUtils.ParseDouble(NumSegs));

							// If startAngle is the greater angle then reverse the starting and ending angles so we sweep 
							// the angle in the correct direction and reverse the corners list when we are finished.
							if (ThetaEnd < ThetaStart) {
								// Swapping lets the loop always count upward; in the example the
								// start becomes 45° and the end 135°.
								IsReversed = true;
								var temp = ThetaStart;
								ThetaStart = ThetaEnd;
								ThetaEnd = temp;
							}

							// Avoid Divide By Zero value for dTheta.
							if (dTh != 0d) {
								// The radius falls back to the distance from the centre to Pt0.
								// With a 90° span and NumSegs 4, dTh is 22.5° and the loop emits
								// 67.5°, 90° and 112.5°, which is NumSegs − 1 points.
								var arcR = (double.IsNaN(r) || double.IsInfinity(r)) ? (Pt0.ToPoint() - CtrPnt).Length : r;
								// This emits interior points only and stops half a step
								// before the end, so the tangent points are never duplicated.
								for (double angle = ThetaStart + dTh; Math.Abs(ThetaEnd - angle) > Math.Abs(dTh) / 2; angle += dTh) {
									var cornerX = CtrPnt.X + arcR * Math.Cos(angle);
									var cornerY = CtrPnt.Y + arcR * Math.Sin(angle);
									var point = new SaPointBase();
									point.Offset = cornerX;
									point.Elevation = cornerY;
									// Midpoints get no Id and are marked deferred.
									point.IsDeferred = true;
									point.SetGeom(this);
									corners.Add(point);
								}
								// Check if this arc is Reversed then make sure that we
								// reverse the list so that the corners are in the check counter clockwise order.
								if (IsReversed) {
									// Reversing puts the midpoints back in order from Pt0 toward
									// Pt1 after the swap.
									corners.Reverse();
								}
							}
							// The same midpoint objects go both to the link and to the returned
							// point list.
							Lnk0.AddMidpoints(corners);

							Pts.AddRange(corners);
							Lnk0.Exists = true;
							Links = new ISaLinkBase[] { Lnk0 };
						}
					} else {
						// The PI construction point and any posted PI variables from above remain
						// in place when this fails.
						failed = true;
					}
				} else {
					failed = true;
				}
			} else {
				failed = true;
			}
			if (failed) {
				// Both tangent points go back to the origin, so no partly computed coordinates
				// remain.
				Pt0.FromPoint(new Point());
				Pt1.FromPoint(new Point());
				Pt0.Exists = false;
				Pt1.Exists = false;
			}

			Points = Pts;

			return true;
		}

		/// <summary>
		/// Gives the direction of p as seen from Ctr, in radians between -π and π.
		/// </summary>
		protected double CalcTheta(Point Ctr, Point p) {
			var v = p - Ctr;
			var theta = Math.Atan2(v.Y, v.X);
			return theta;
		}

		public override bool UseGetLabelText() {
			return true;
		}
		/// <summary>
		/// Only this geometry's LinkId gets a label, "[id]" followed by the resolved codes when
		/// LinkCodes is not blank; any other id gives an empty string.
		/// </summary>
		public override string GetLinkLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod) {
			var msg = string.Empty;
			StringBuilder sb = null;
			if (Id == LinkId) {
				sb = new StringBuilder();
				sb = sb.Append("[" + this.LinkId + "]");
				if (this.LinkCodes.Trim() != string.Empty) {
					var codes = GsaGeometryHelper.GetParamValueGseLayout(LinkCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1);
					sb = sb.Append(" Codes: " + codes);
				}
				msg = sb.ToString();
				sb.Length = 0;
				sb = null;
			}
			return msg;

		}

		public override bool IsGetGeometryImplemented() {
			return true;
		}

		/// <summary>
		/// Only the numbered items are listed; construction points and midpoints from GetGeometry
		/// have Id -1 or none.
		/// </summary>
		public override List<string> GetMyLinkIds() {
			return new string[] { LinkId }.ToList();
		}
		public override void SetMyLinkIds(int seed) {
			this.LinkId = seed.ToString();
		}

		/// <summary>
		/// Only ids at or above StartAt move, and a LinkId that is not an integer is left
		/// unchanged.
		/// </summary>
		public override void OffsetLinkIds(int Offset, int StartAt) {
			var val = -1;
			if (int.TryParse(LinkId, out val)) {
				if (val >= StartAt) {
					val = val + Offset;
					LinkId = val.ToString();
				}
			}
		}

		public override List<string> GetMyPointIds() {
			return new string[] { PointId, Point2Id }.ToList();
		}
		/// <summary>
		/// The two tangent points take consecutive ids, so seed 10 gives 10 and 11.
		/// </summary>
		public override void SetMyPointIds(int seed) {
			this.PointId = seed.ToString();
			this.Point2Id = (seed + 1).ToString();
		}
		/// <summary>
		/// Point2Id is shifted here with the same rule, and the remaining ids are left to the base
		/// override.
		/// </summary>
		public override void OffsetPointIds(int Offset, int StartAt) {
			var val = -1;
			if (int.TryParse(Point2Id, out val)) {
				if (val >= StartAt) {
					val = val + Offset;
					Point2Id = val.ToString();
				}
			}
			base.OffsetPointIds(Offset, StartAt);
		}

		/// <summary>
		/// Each tangent point id gets "(id)" followed by its own resolved codes when they are not
		/// blank; any other id gives an empty string.
		/// </summary>
		public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod) {
			var msg = string.Empty;
			if (Id == PointId) {
				StringBuilder sb = new StringBuilder();
				sb = sb.Append("(" + this.PointId + ")");
				if (this.PointCodes.Trim() != string.Empty) {
					var codes = GsaGeometryHelper.GetParamValueGseLayout(PointCodes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1);
					sb = sb.Append(" Codes: " + codes);
				}
				msg = sb.ToString();
				sb.Length = 0;
				sb = null;
			} else if (Id == Point2Id) {
				StringBuilder sb = new StringBuilder();
				sb = sb.Append("(" + this.Point2Id + ")");
				if (this.Point2Codes.Trim() != string.Empty) {
					var codes = GsaGeometryHelper.GetParamValueGseLayout(Point2Codes, this.GetParentSubassembly(), null, GetPointCodesMethod, 1);
					sb = sb.Append(" Codes: " + codes);
				}
				msg = sb.ToString();
				sb.Length = 0;
				sb = null;
			}
			return msg;
		}
		#endregion

		#region "Non-Geometry Implementation"
		protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() {
			return GeometryTypeCodeEnum.FilletCurve;
		}
		#endregion

	}
}
