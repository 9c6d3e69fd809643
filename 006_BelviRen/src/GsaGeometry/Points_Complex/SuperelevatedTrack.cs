/*
 * Builds a rail track cross-section: two rails, each with a top and a bottom point, resting on a
 * four-sided sleeper, plus a sleeper centroid point, all placed from one reference point. String
 * parameters hold point, link and shape ids, code lists, dimensions and slope sources. GetGeometry
 * resolves them through the runtime utilities, picks a cross slope, and places each point by
 * vector arithmetic along and across that slope. The id setters, id getters and offset methods all
 * walk a fixed order of ids, so numbering stays consistent when ids are seeded or shifted. The
 * label methods turn an id back into display text with its resolved codes.
 */
using SybeTraAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;

namespace BelviRen.GsaGeometry.Points_Complex
{
	/// <summary>
	/// Exposes nine points, four links and one shape; the inherited PointId is the sleeper
	/// centroid, and GetPropertyDisplayNameOverride renames it for display.
	/// </summary>
	[Serializable()]
	[GeometryTypeCode(GeometryTypeCodeEnum.SuperelevatedTrack)]
	[MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
	[GeometrySubcategory("Rail")]
    [GeometrySubcategory("Structural")]
    public class SuperelevatedTrack : PointGeometryBase
	{
		/// <summary>
		/// Defaults are stored as text and parsed only when GetGeometry resolves them. The id
		/// properties are left unset here. They must get numbers, for example through
		/// SetMyPointIds, SetMyLinkIds and SetMyShapeIds, before GetGeometry runs, because it
		/// parses them with int.Parse, which throws on null or non-numeric text.
		/// </summary>
		public SuperelevatedTrack()
		{
			// Code lists start as empty strings rather than null because the label methods call
			// Trim on them.
			ActualSlopeTargetVariable = string.Empty;
			BottomOfSleeperLinkCodes = string.Empty;
			DefaultSlope = "0.0";
			LeftBottomOfRailPointCodes = string.Empty;
			LeftBottomOfSleeperPointCodes = string.Empty;
			LeftTopOfRailPointCodes = string.Empty;
			LeftTopOfSleeperPointCodes = string.Empty;
			PointCodes = string.Empty;
			RailHeight = "0.1";
			RightBottomOfRailPointCodes = string.Empty;
			RightBottomOfSleeperPointCodes = string.Empty;
			RightTopOfRailPointCodes = string.Empty;
			RightTopOfSleeperPointCodes = string.Empty;
			RotateAboutTopOfRail = "Yes";
			SleeperDepth = "0.5";
			SleeperShapeCodes = string.Empty;
			SleeperWidthLeft = "1.0";
			SleeperWidthRight = "1.0";
			// Takes the text after the last dot of the enum value's name; a defined enum value's
			// ToString holds no dots, so this yields just "DoNotUse".
			Superelevation = SuperelevationTypeEnum.DoNotUse.ToString().Split(".".ToCharArray()).Last();
			TopOfSleeperLinkCodes = string.Empty;
			TrackWidth = "1.5";
            LeftSideOfSleeperLinkCodes = string.Empty;
            RightSideOfSleeperLinkCodes = string.Empty;
        }

		[Param("Right Top Of Rail Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
		public string RightTopOfRailPointId { get; set; }

		[Param("Left Top Of Rail Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
		public string LeftTopOfRailPointId { get; set; }

		[Param("Right Bottom Of Rail Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
		public string RightBottomOfRailPointId { get; set; }

		[Param("Left Bottom Of Rail Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
		public string LeftBottomOfRailPointId { get; set; }

		[Param("Right Top Of Rail Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
		public string RightTopOfRailPointCodes { get; set; }

		[Param("Left Top Of Rail Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
		public string LeftTopOfRailPointCodes { get; set; }

		[Param("Right Bottom Of Rail Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
		public string RightBottomOfRailPointCodes { get; set; }

		[Param("Left Bottom Of Rail Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
		public string LeftBottomOfRailPointCodes { get; set; }

		[Param("Right Top Of Sleeper Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
		public string RightTopOfSleeperPointId { get; set; }

		[Param("Left Top Of Sleeper Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
		public string LeftTopOfSleeperPointId { get; set; }

		[Param("Right Bottom Of Sleeper Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
		public string RightBottomOfSleeperPointId { get; set; }

		[Param("Left Bottom Of Sleeper Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
		public string LeftBottomOfSleeperPointId { get; set; }

		[Param("Right Top Of Sleeper Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
		public string RightTopOfSleeperPointCodes { get; set; }

		[Param("Left Top Of Sleeper Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
		public string LeftTopOfSleeperPointCodes { get; set; }

		[Param("Right Bottom Of Sleeper Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
		public string RightBottomOfSleeperPointCodes { get; set; }

		[Param("Left Bottom Of Sleeper Point Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
		public string LeftBottomOfSleeperPointCodes { get; set; }

		/// <summary>
		/// Dimension parameters are resolved and parsed to a double in GetGeometry and then used
		/// only as magnitudes, so a typed sign is dropped.
		/// </summary>
		[Param("Track Width", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
		public string TrackWidth { get; set; }

		[Param("Rail Height", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
		public string RailHeight { get; set; }

		[Param("Sleeper Width Left", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
		public string SleeperWidthLeft { get; set; }

		[Param("Sleeper Width Right", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
		public string SleeperWidthRight { get; set; }

		[Param("Sleeper Depth", ParamAttribute.ParamTypeEnum.DeltaDistance, Category = "Geometry")]
		public string SleeperDepth { get; set; }

		/// <summary>
		/// Superelevation takes priority over DefaultSlope, but GetGeometry consults it only in
		/// runtime mode.
		/// </summary>
		[Param("Superelevation", ParamAttribute.ParamTypeEnum.Superelevation, Category = "Geometry")]
		public string Superelevation { get; set; }

		[Param("Default Slope", ParamAttribute.ParamTypeEnum.Slope, Category = "Geometry")]
		public string DefaultSlope { get; set; }

		/// <summary>
		/// When non-blank, names the variable that GetGeometry writes the resolved slope into.
		/// </summary>
		[Param("Actual Slope Target Variable", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
		public string ActualSlopeTargetVariable { get; set; }

		/// <summary>
		/// Read as yes when the resolved text starts with Y in either case; any other text means
		/// the rails rotate about their bottom.
		/// </summary>
		[Param("Rotate About Top of Rail", ParamAttribute.ParamTypeEnum.BoolYesNo, Category = "Logical Properties")]
		public string RotateAboutTopOfRail { get; set; }

		[Param("Bottom of Sleeper Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
		public string BottomOfSleeperLinkId { get; set; }

		[Param("Top of Sleeper Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
		public string TopOfSleeperLinkId { get; set; }

		[Param("Right Side of Sleeper Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
		public string RightSideOfSleeperLinkId { get; set; }

		[Param("Left Side of Sleeper Link Id", ParamAttribute.ParamTypeEnum.LinkId, true, Category = "_Identity")]
		public string LeftSideOfSleeperLinkId { get; set; }

		[Param("Top of Sleeper Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
		public string TopOfSleeperLinkCodes { get; set; }

		[Param("Bottom of Sleeper Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
		public string BottomOfSleeperLinkCodes { get; set; }

		[Param("Left Side of Sleeper Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
		public string LeftSideOfSleeperLinkCodes { get; set; }

		[Param("Right Side of Sleeper Link Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
		public string RightSideOfSleeperLinkCodes { get; set; }

		[Param("Sleeper Shape Id", ParamAttribute.ParamTypeEnum.ShapeId, true, Category = "_Identity")]
		public string SleeperShapeId { get; set; }

		[Param("Sleeper Shape Codes", ParamAttribute.ParamTypeEnum.CodeList, Category = "Codes")]
		public string SleeperShapeCodes { get; set; }

		/// <summary>
		/// Renames the inherited PointId and PointCodes because that point is the sleeper centroid
		/// computed in GetGeometry. Returns true only when a rename applies; otherwise
		/// NewDisplayName stays empty.
		/// </summary>
		public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
		{
			NewDisplayName = string.Empty;
			if (propertyName == "PointId")
			{
				NewDisplayName = "Sleeper Centroid Point Id";
			}
			else if (propertyName == "PointCodes")
			{
				NewDisplayName = "Sleeper Centroid Point Codes";
			}
			return NewDisplayName != string.Empty;
		}

		public override bool ExcludeOutputParams()
		{
			return true;
		}

		public override bool AllowAddLink()
		{
			return false;
		}

		protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
		{
			return GeometryTypeCodeEnum.SuperelevatedTrack;
		}

		public override bool IsGetGeometryImplemented()
		{
			return true;
		}

		/// <summary>
		/// Always returns nine points and true. Links and the sleeper shape are produced only when
		/// the reference point exists; otherwise Links is an empty list and Shapes is null.
		/// </summary>
		public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
		{
			bool Exists;
			// Exists reports whether the reference point was found. It is copied onto every point
			// and link and decides whether codes and positions are computed.
			var p0 = SaRtUtils.GetRefPoint()(RefPoint, out Exists);
			// side is used only as a sign multiplier below; the worked examples use 1 and -1.
			var side = SaRtUtils.GetSide()();
			var RetPoints = new List<ISaPointBase>();
			var RetLinks = new List<ISaLinkBase>();
			List<ISaShapeBase> RetShapes = null;
			// Every id is parsed with int.Parse, so a blank or non-numeric id throws here before
			// any geometry is built.
			var iPointId = int.Parse(PointId);
			var iLeftBottomOfRailPointId = int.Parse(LeftBottomOfRailPointId);
			var iLeftBottomOfSleeperPointId = int.Parse(LeftBottomOfSleeperPointId);
			var iLeftTopOfRailPointId = int.Parse(LeftTopOfRailPointId);
			var iLeftTopOfSleeperPointId = int.Parse(LeftTopOfSleeperPointId);
			var iRightBottomOfRailPointId = int.Parse(RightBottomOfRailPointId);
			var iRightBottomOfSleeperPointId = int.Parse(RightBottomOfSleeperPointId);
			var iRightTopOfRailPointId = int.Parse(RightTopOfRailPointId);
			var iRightTopOfSleeperPointId = int.Parse(RightTopOfSleeperPointId);
			var iRefPoint = int.Parse(RefPoint);
			var iBottomOfSleeperLinkId = int.Parse(BottomOfSleeperLinkId);
			var iLeftSideOfSleeperLinkId = int.Parse(LeftSideOfSleeperLinkId);
			var iRightSideOfSleeperLinkId = int.Parse(RightSideOfSleeperLinkId);
			var iTopOfSleeperLinkId = int.Parse(TopOfSleeperLinkId);
			var iSleeperShapeId = int.Parse(SleeperShapeId);
			// Points enter the list in this order: centroid, left rail bottom, left rail top, left
			// sleeper bottom, left sleeper top, then the same four on the right. This differs from
			// the order used by SetMyPointIds and GetMyPointIds.
			var pCtSl = new SaPointBase
			{
				Id = iPointId
			};
			RetPoints.Add(pCtSl);
			var pLeftBOR = new SaPointBase
			{
				Id = iLeftBottomOfRailPointId
			};
			RetPoints.Add(pLeftBOR);
			var pLeftTOR = new SaPointBase
			{
				Id = iLeftTopOfRailPointId
			};
			RetPoints.Add(pLeftTOR);
			var pLeftBOSl = new SaPointBase
			{
				Id = iLeftBottomOfSleeperPointId
			};
			RetPoints.Add(pLeftBOSl);
			var pLeftTOSl = new SaPointBase
			{
				Id = iLeftTopOfSleeperPointId
			};
			RetPoints.Add(pLeftTOSl);
			var pRightBOR = new SaPointBase
			{
				Id = iRightBottomOfRailPointId
			};
			RetPoints.Add(pRightBOR);
			var pRightTOR = new SaPointBase
			{
				Id = iRightTopOfRailPointId
			};
			RetPoints.Add(pRightTOR);
			var pRightBOSl = new SaPointBase
			{
				Id = iRightBottomOfSleeperPointId
			};
			RetPoints.Add(pRightBOSl);
			var pRightTOSl = new SaPointBase
			{
				Id = iRightTopOfSleeperPointId
			};
			RetPoints.Add(pRightTOSl);
			// Every point starts at the reference point with this geometry's id, owner and
			// existence flag; when the reference point is missing, they stay there.
			foreach (SaPointBase pnt in RetPoints)
			{
				pnt.GeometryId = GeometryId;
				pnt.SetGeom(this);
				pnt.Exists = Exists;
				pnt.FromPoint(p0.ToPoint());
			}
			if (Exists)
			{
				// Each code list goes through the runtime parameter lookup before it is attached;
				// the short local names are matched to their points just below.
				var codes = SaRtUtils.GetParamValue()(PointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side);
				var lC = SaRtUtils.GetParamValue()(LeftBottomOfRailPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side);
				var lS = SaRtUtils.GetParamValue()(LeftBottomOfSleeperPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side);
				var lT = SaRtUtils.GetParamValue()(LeftTopOfRailPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side);
				var lF = SaRtUtils.GetParamValue()(LeftTopOfSleeperPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side);
				var rC = SaRtUtils.GetParamValue()(RightBottomOfRailPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side);
				var rS = SaRtUtils.GetParamValue()(RightBottomOfSleeperPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side);
				var rT = SaRtUtils.GetParamValue()(RightTopOfRailPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side);
				var rF = SaRtUtils.GetParamValue()(RightTopOfSleeperPointCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side);
				var w = SaRtUtils.GetParamValue()(BottomOfSleeperLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side);
				var l = SaRtUtils.GetParamValue()(LeftSideOfSleeperLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side);
				var r = SaRtUtils.GetParamValue()(RightSideOfSleeperLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side);
				var t = SaRtUtils.GetParamValue()(TopOfSleeperLinkCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side);
				var s = SaRtUtils.GetParamValue()(SleeperShapeCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side);
				pCtSl.Codes = codes;
				pLeftBOR.Codes = lC;
				pLeftBOSl.Codes = lS;
				pLeftTOR.Codes = lT;
				pLeftTOSl.Codes = lF;
				pRightBOR.Codes = rC;
				pRightBOSl.Codes = rS;
				pRightTOR.Codes = rT;
				pRightTOSl.Codes = rF;
				// The resolved text is upper-cased before the test, so "Yes", "y" and "YES" all
				// pivot on the top of rail.
				var rotateAboutTopOfRail = SaRtUtils.GetParamValue()(RotateAboutTopOfRail, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side).ToUpper().StartsWith("Y");
				var railHeight = 0.0;
				// Math.Abs makes each dimension non-negative, so direction comes only from side
				// and from the signs applied to the sleeper widths.
				ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(RailHeight, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side), out railHeight);
				railHeight = Math.Abs(railHeight);
				var sleeperDepth = 0.0;
				ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(SleeperDepth, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side), out sleeperDepth);
				sleeperDepth = Math.Abs(sleeperDepth);
				var leftSleeperWidth = 0.0;
				ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(SleeperWidthLeft, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side), out leftSleeperWidth);
				// The left width takes the sign opposite to side and the right width the sign of
				// side, and the sleeper arithmetic below depends on this. With width 1.0, side 1
				// gives -1.0 and 1.0, and side -1 gives 1.0 and -1.0.
				leftSleeperWidth = side * -1 * Math.Abs(leftSleeperWidth);
				var rightSleeperWidth = 0.0;
				ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(SleeperWidthRight, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side), out rightSleeperWidth);
				rightSleeperWidth = side * Math.Abs(rightSleeperWidth);
				var trackWidth = 0.0;
				ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(TrackWidth, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side), out trackWidth);
				trackWidth = Math.Abs(trackWidth);
				// NaN marks that no slope has been found yet. Superelevation is tried first, in
				// runtime mode only. If that is skipped or does not parse, the default slope is
				// tried. If that also fails to parse, the slope becomes 0.
				var theSlope = double.NaN;
				var foundSe = false;
				if (Exists && Mode == SaMode.Runtime)
				{
					var se = 0.0;
					if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(SEReferenceUtilities.AdjustSERefForLiteral(Superelevation), GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side), out se))
					{
						foundSe = true;
						// theSlope carries the sign of side. Wherever it is used it is multiplied
						// by side again, which for side 1 or -1 gives back the value as read.
						theSlope = side * se;
					}
				}
				if (!foundSe)
				{
					var sl = 0.0;
					if (ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(DefaultSlope, GetParentSubassembly(), SaRtUtils.GetPoint(), iRefPoint, side), out sl))
					{
						theSlope = side * sl;
					}
				}
				if (double.IsNaN(theSlope))
				{
					theSlope = 0;
				}
				// Writes theSlope * side, which for side 1 or -1 is the slope as read rather than
				// the side-signed value; a blank name skips the write.
				if (ActualSlopeTargetVariable.Trim() != string.Empty)
				{
					SaRtUtils.SetVariableValue()(ActualSlopeTargetVariable, theSlope * side, GetParentSubassembly());
				}
				// The four links run top left to right, right side top to bottom, bottom right to
				// left, and left side bottom to top. Together they form one closed loop around the
				// sleeper, which the shape below is built from.
				var linkTos = new SaLinkBase
				{
					Id = iTopOfSleeperLinkId,
					Codes = t,
					GeometryId = GeometryId,
					P0 = pLeftTOSl,
					P1 = pRightTOSl,
					Exists = Exists
				};
				RetLinks.Add(linkTos);
				var linkRs = new SaLinkBase
				{
					Id = iRightSideOfSleeperLinkId,
					Codes = r,
					GeometryId = GeometryId,
					P0 = pRightTOSl,
					P1 = pRightBOSl,
					Exists = Exists
				};
				RetLinks.Add(linkRs);
				var linkBs = new SaLinkBase
				{
					Id = iBottomOfSleeperLinkId,
					Codes = w,
					GeometryId = GeometryId,
					P0 = pRightBOSl,
					P1 = pLeftBOSl,
					Exists = Exists
				};
				RetLinks.Add(linkBs);
				var linkLs = new SaLinkBase
				{
					Id = iLeftSideOfSleeperLinkId,
					Codes = l,
					GeometryId = GeometryId,
					P0 = pLeftBOSl,
					P1 = pLeftTOSl,
					Exists = Exists
				};
				RetLinks.Add(linkLs);
				// The reference elevation is where the pinned rail point sits, whichever rail and
				// whichever end of the rail is pinned.
				var originAlongElevation = p0.Elevation;
				// V is the unit direction along the sloped rail plane: V.X has the sign of side,
				// and V.Y is side * theSlope before normalising. For example, side 1 and slope
				// 0.04 give V ≈ (0.9992, 0.0400).
				var V = new Vector(side, side * theSlope);
				V.Normalize();
				// W is V turned a quarter turn. Multiplying by side keeps its vertical part equal
				// to |V.X|, so W always points upward on either side. For V ≈ (0.9992, 0.0400), W
				// ≈ (-0.0400, 0.9992).
				var W = side * new Vector(-V.Y, V.X);
				W.Normalize();
				// depthToTop is taken before W is scaled by rail height, so it is a step of
				// exactly sleeperDepth, downward and perpendicular to the slope; it turns sleeper
				// top corners into bottom corners.
				var depthToTop = -sleeperDepth * W;
				W *= railHeight;
				// dw is the track width signed by side; half of it sets the offset of the pinned
				// rail from the reference offset.
				var dw = side * trackWidth;
				if (rotateAboutTopOfRail)
				{
					// The rail on the low side of the slope is pinned at the reference elevation,
					// and the other rail is placed trackWidth along V, so the high rail rises.
					// With side 1, trackWidth 1.5, slope 0.04 and the reference at (0, 0), the
					// left top of rail goes to (-0.75, 0) and the right to about (0.749, 0.060).
					// The rails are 1.5 apart along the slope, not horizontally.
					if (theSlope * side > 0)
					{
						pLeftTOR.Offset = p0.Offset - dw / 2;
						pLeftTOR.Elevation = originAlongElevation;
						pRightTOR.FromPoint(pLeftTOR.ToPoint() + trackWidth * V);
					}
					else
					{
						pRightTOR.Offset = p0.Offset + dw / 2;
						pRightTOR.Elevation = originAlongElevation;
						pLeftTOR.FromPoint(pRightTOR.ToPoint() - trackWidth * V);
					}
					// The rail bottoms sit railHeight below the tops along W, so the rails tilt
					// with the slope rather than standing vertical.
					pLeftBOR.FromPoint(pLeftTOR.ToPoint() - W);
					pRightBOR.FromPoint(pRightTOR.ToPoint() - W);
				}
				else
				{
					// The same placement as above, but the bottom of rail is pinned at the
					// reference elevation and the tops are raised along W.
					if (theSlope * side > 0)
					{
						pLeftBOR.Offset = p0.Offset - dw / 2;
						pLeftBOR.Elevation = originAlongElevation;
						pRightBOR.FromPoint(pLeftBOR.ToPoint() + trackWidth * V);
					}
					else
					{
						pRightBOR.Offset = p0.Offset + dw / 2;
						pRightBOR.Elevation = originAlongElevation;
						pLeftBOR.FromPoint(pRightBOR.ToPoint() - trackWidth * V);
					}
					pLeftTOR.FromPoint(pLeftBOR.ToPoint() + W);
					pRightTOR.FromPoint(pRightBOR.ToPoint() + W);
				}
				// slw and srw are how far each sleeper edge extends past its rail base along V,
				// since each sleeper width is measured from the track centre. For side 1, widths
				// 1.0 and track 1.5, slw = 1.0 - 0.75 = 0.25 and srw = 1.0 - 0.75 = 0.25, so the
				// sleeper top spans 2.0, the sum of both widths. For side -1 both come out as
				// -0.25, and the extra side factor restores 0.25.
				var slw = rightSleeperWidth - dw / 2;
				var srw = -leftSleeperWidth - dw / 2;
				// The sleeper top corners lie on the line through the rail bottoms, so the rails
				// rest directly on the sleeper top.
				pRightTOSl.FromPoint(pRightBOR.ToPoint() + side * slw * V);
				pLeftTOSl.FromPoint(pLeftBOR.ToPoint() - side * srw * V);
				// Both bottom corners use the same perpendicular step, so the sleeper is a
				// parallelogram whose sides are square to the slope.
				pRightBOSl.FromPoint(pRightTOSl.ToPoint() + depthToTop);
				pLeftBOSl.FromPoint(pLeftTOSl.ToPoint() + depthToTop);
				// The centroid is the plain average of the four corners, which for this
				// parallelogram is its centre.
				pCtSl.Offset = (pLeftTOSl.Offset + pLeftBOSl.Offset + pRightTOSl.Offset + pRightBOSl.Offset) / 4;
				pCtSl.Elevation = (pLeftTOSl.Elevation + pLeftBOSl.Elevation + pRightTOSl.Elevation + pRightBOSl.Elevation) / 4;
				var sleeperShape = new SaShapeBase
				{
					Id = iSleeperShapeId,
					Codes = s,
					GeometryId = GeometryId
				};
				// The shape references the four links in their loop order.
				sleeperShape.SetSaLinks(new List<ISaLinkBase>(new ISaLinkBase[] { linkTos, linkRs, linkBs, linkLs }));
				RetShapes = new List<ISaShapeBase>();
				RetShapes.Add(sleeperShape);
			}
			else
			{
				// The points were already placed on the reference point above. No codes, links or
				// shape are produced on this path.
				foreach (SaPointBase pnt in RetPoints)
				{
					pnt.FromPoint(p0.ToPoint());
				}
			}
			Points = RetPoints;
			Links = RetLinks;
			Shapes = RetShapes;
			return true;
		}

		/// <summary>
		/// Adds no checks of its own. Returns the base errors, or an empty list when the base
		/// returns null or nothing.
		/// </summary>
		public override IEnumerable<string> FindErrors()
		{
			var ret = new List<string>();
			var baseErrors = base.FindErrors();
			if (baseErrors != null)
			{
				if (baseErrors.Count() > 0)
				{
					ret.AddRange(baseErrors);
				}
			}
			return ret;
		}

		public override bool UseGetLabelText()
		{
			return true;
		}

		/// <summary>
		/// Compares Id as a string against each link id in turn. On a match it returns "[id]",
		/// followed by " Codes: " and the resolved codes when that link's code list is non-blank.
		/// An unknown Id yields an empty string, and if two ids were equal the first branch wins.
		/// </summary>
		public override string GetLinkLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
		{
			var txt = string.Empty;
			if (Id == BottomOfSleeperLinkId)
			{
				var sb = new StringBuilder();
				sb = sb.Append("[" + BottomOfSleeperLinkId + "]");
				if (BottomOfSleeperLinkCodes.Trim() != string.Empty)
				{
					var codes = GsaGeometryHelper.GetParamValueGseLayout(BottomOfSleeperLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1);
					sb = sb.Append(" Codes: " + codes);
				}
				txt = sb.ToString();
				sb.Length = 0;
				sb = null;
			}
			else if (Id == TopOfSleeperLinkId)
			{
				var sb = new StringBuilder();
				sb = sb.Append("[" + TopOfSleeperLinkId + "]");
				if (TopOfSleeperLinkCodes.Trim() != string.Empty)
				{
					var codes = GsaGeometryHelper.GetParamValueGseLayout(TopOfSleeperLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1);
					sb = sb.Append(" Codes: " + codes);
				}
				txt = sb.ToString();
				sb.Length = 0;
				sb = null;
			}
			else if (Id == RightSideOfSleeperLinkId)
			{
				var sb = new StringBuilder();
				sb = sb.Append("[" + RightSideOfSleeperLinkId + "]");
				if (RightSideOfSleeperLinkCodes.Trim() != string.Empty)
				{
					var codes = GsaGeometryHelper.GetParamValueGseLayout(RightSideOfSleeperLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1);
					sb = sb.Append(" Codes: " + codes);
				}
				txt = sb.ToString();
				sb.Length = 0;
				sb = null;
			}
			else if (Id == LeftSideOfSleeperLinkId)
			{
				var sb = new StringBuilder();
				sb = sb.Append("[" + LeftSideOfSleeperLinkId + "]");
				if (LeftSideOfSleeperLinkCodes.Trim() != string.Empty)
				{
					var codes = GsaGeometryHelper.GetParamValueGseLayout(LeftSideOfSleeperLinkCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1);
					sb = sb.Append(" Codes: " + codes);
				}
				txt = sb.ToString();
				sb.Length = 0;
				sb = null;
			}
			return txt;
		}

		/// <summary>
		/// Follows the GetLinkLabelText pattern, but wraps the id in parentheses; it covers the
		/// centroid and all eight rail and sleeper points.
		/// </summary>
		public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
		{
			var txt = string.Empty;
			if (Id == PointId)
			{
				var sb = new StringBuilder();
				sb = sb.Append("(" + PointId + ")");
				if (PointCodes.Trim() != string.Empty)
				{
					var codes = GsaGeometryHelper.GetParamValueGseLayout(PointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1);
					sb = sb.Append(" Codes: " + codes);
				}
				txt = sb.ToString();
				sb.Length = 0;
				sb = null;
			}
			else if (Id == LeftBottomOfRailPointId)
			{
				var sb = new StringBuilder();
				sb = sb.Append("(" + LeftBottomOfRailPointId + ")");
				if (LeftBottomOfRailPointCodes.Trim() != string.Empty)
				{
					var codes = GsaGeometryHelper.GetParamValueGseLayout(LeftBottomOfRailPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1);
					sb = sb.Append(" Codes: " + codes);
				}
				txt = sb.ToString();
				sb.Length = 0;
				sb = null;
			}
			else if (Id == LeftTopOfRailPointId)
			{
				var sb = new StringBuilder();
				sb = sb.Append("(" + LeftTopOfRailPointId + ")");
				if (LeftTopOfRailPointCodes.Trim() != string.Empty)
				{
					var codes = GsaGeometryHelper.GetParamValueGseLayout(LeftTopOfRailPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1);
					sb = sb.Append(" Codes: " + codes);
				}
				txt = sb.ToString();
				sb.Length = 0;
				sb = null;
			}
			else if (Id == LeftBottomOfSleeperPointId)
			{
				var sb = new StringBuilder();
				sb = sb.Append("(" + LeftBottomOfSleeperPointId + ")");
				if (LeftBottomOfSleeperPointCodes.Trim() != string.Empty)
				{
					var codes = GsaGeometryHelper.GetParamValueGseLayout(LeftBottomOfSleeperPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1);
					sb = sb.Append(" Codes: " + codes);
				}
				txt = sb.ToString();
				sb.Length = 0;
				sb = null;
			}
			else if (Id == LeftTopOfSleeperPointId)
			{
				var sb = new StringBuilder();
				sb = sb.Append("(" + LeftTopOfSleeperPointId + ")");
				if (LeftTopOfSleeperPointCodes.Trim() != string.Empty)
				{
					var codes = GsaGeometryHelper.GetParamValueGseLayout(LeftTopOfSleeperPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1);
					sb = sb.Append(" Codes: " + codes);
				}
				txt = sb.ToString();
				sb.Length = 0;
				sb = null;
			}
			else if (Id == RightBottomOfRailPointId)
			{
				var sb = new StringBuilder();
				sb = sb.Append("(" + RightBottomOfRailPointId + ")");
				if (RightBottomOfRailPointCodes.Trim() != string.Empty)
				{
					var codes = GsaGeometryHelper.GetParamValueGseLayout(RightBottomOfRailPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1);
					sb = sb.Append(" Codes: " + codes);
				}
				txt = sb.ToString();
				sb.Length = 0;
				sb = null;
			}
			else if (Id == RightTopOfRailPointId)
			{
				var sb = new StringBuilder();
				sb = sb.Append("(" + RightTopOfRailPointId + ")");
				if (RightTopOfRailPointCodes.Trim() != string.Empty)
				{
					var codes = GsaGeometryHelper.GetParamValueGseLayout(RightTopOfRailPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1);
					sb = sb.Append(" Codes: " + codes);
				}
				txt = sb.ToString();
				sb.Length = 0;
				sb = null;
			}
			else if (Id == RightBottomOfSleeperPointId)
			{
				var sb = new StringBuilder();
				sb = sb.Append("(" + RightBottomOfSleeperPointId + ")");
				if (RightBottomOfSleeperPointCodes.Trim() != string.Empty)
				{
					var codes = GsaGeometryHelper.GetParamValueGseLayout(RightBottomOfSleeperPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1);
					sb = sb.Append(" Codes: " + codes);
				}
				txt = sb.ToString();
				sb.Length = 0;
				sb = null;
			}
			else if (Id == RightTopOfSleeperPointId)
			{
				var sb = new StringBuilder();
				sb = sb.Append("(" + RightTopOfSleeperPointId + ")");
				if (RightTopOfSleeperPointCodes.Trim() != string.Empty)
				{
					var codes = GsaGeometryHelper.GetParamValueGseLayout(RightTopOfSleeperPointCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1);
					sb = sb.Append(" Codes: " + codes);
				}
				txt = sb.ToString();
				sb.Length = 0;
				sb = null;
			}
			return txt;
		}

		/// <summary>
		/// Follows the seeding order of SetMyPointIds: centroid first, then right rail top and
		/// bottom, right sleeper top and bottom, then the same four on the left.
		/// </summary>
		public override List<string> GetMyPointIds()
		{
			return new string[]
			{
				PointId,
				RightTopOfRailPointId,
				RightBottomOfRailPointId,
				RightTopOfSleeperPointId,
				RightBottomOfSleeperPointId,
				LeftTopOfRailPointId,
				LeftBottomOfRailPointId,
				LeftTopOfSleeperPointId,
				LeftBottomOfSleeperPointId
			}.ToList();
		}

		/// <summary>
		/// Follows SetMyLinkIds: top, right side, bottom, left side.
		/// </summary>
		public override List<string> GetMyLinkIds()
		{
			return new string[]
			{
				TopOfSleeperLinkId,
				RightSideOfSleeperLinkId,
				BottomOfSleeperLinkId,
				LeftSideOfSleeperLinkId
			}.ToList();
		}

		/// <summary>
		/// Shifts the shape id by Offset only when it parses and is at least StartAt. With StartAt
		/// 5 and Offset 3, "7" becomes "10" and "4" is unchanged; non-numeric text is left as is.
		/// </summary>
		public override void OffsetShapeIds(int Offset, int StartAt)
		{
			int i;
			if (int.TryParse(SleeperShapeId, out i) && i >= StartAt)
			{
				i += Offset;
				SleeperShapeId = i.ToString();
			}
		}
		public override List<string> GetMyShapeIds()
		{
			return new string[]
				{
					SleeperShapeId,
				}.ToList();
		}

		/// <summary>
		/// The single sleeper shape takes seed itself, so one id is used.
		/// </summary>
		public override void SetMyShapeIds(int seed)
		{
			SleeperShapeId = seed.ToString();
		}

		/// <summary>
		/// Follows the GetLinkLabelText pattern with braces, for the single sleeper shape id.
		/// </summary>
		public override string GetShapeLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
		{
			var txt = string.Empty;
			if (Id == SleeperShapeId)
			{
				var sb = new StringBuilder();
				sb = sb.Append("{" + SleeperShapeId + "}");
				if (SleeperShapeCodes.Trim() != string.Empty)
				{
					var codes = GsaGeometryHelper.GetParamValueGseLayout(SleeperShapeCodes, GetParentSubassembly(), null, GetPointCodesMethod, 1);
					sb = sb.Append(" Codes: " + codes);
				}
				txt = sb.ToString();
				sb.Length = 0;
				sb = null;
			}
			return txt;
		}

		/// <summary>
		/// Hands out consecutive ids from seed in the order GetMyPointIds reports. Seed 10 gives
		/// the centroid "10", the right top of rail "11", and so on through the left bottom of
		/// sleeper "18", using nine ids.
		/// </summary>
		public override void SetMyPointIds(int seed)
		{
            PointId = seed.ToString();
            seed++;
			RightTopOfRailPointId = seed.ToString();
			seed++;
			RightBottomOfRailPointId = seed.ToString();
			seed++;
			RightTopOfSleeperPointId = seed.ToString();
			seed++;
			RightBottomOfSleeperPointId = seed.ToString();
			seed++;
			LeftTopOfRailPointId = seed.ToString();
			seed++;
			LeftBottomOfRailPointId = seed.ToString();
			seed++;
			LeftTopOfSleeperPointId = seed.ToString();
			seed++;
			LeftBottomOfSleeperPointId = seed.ToString();
		}

		/// <summary>
		/// Uses seed through seed + 3 in the order GetMyLinkIds reports, so seed 20 gives the top
		/// "20" and the left side "23".
		/// </summary>
		public override void SetMyLinkIds(int seed)
		{
			TopOfSleeperLinkId = seed.ToString();
			seed++;
			RightSideOfSleeperLinkId = seed.ToString();
			seed++;
			BottomOfSleeperLinkId = seed.ToString();
			seed++;
			LeftSideOfSleeperLinkId = seed.ToString();
		}

		/// <summary>
		/// The base implementation runs first. Then each of the eight ids declared here follows the
		/// OffsetShapeIds rule: shifted only when it parses and is at least StartAt.
		/// </summary>
		public override void OffsetPointIds(int Offset, int StartAt)
		{
			base.OffsetPointIds(Offset, StartAt);
			int i = int.MinValue;
			if (int.TryParse(RightTopOfRailPointId, out i) && i >= StartAt)
			{
				i += Offset;
				RightTopOfRailPointId = i.ToString();
			}
			if (int.TryParse(RightBottomOfRailPointId, out i) && i >= StartAt)
			{
				i += Offset;
				RightBottomOfRailPointId = i.ToString();
			}
			if (int.TryParse(RightTopOfSleeperPointId, out i) && i >= StartAt)
			{
				i += Offset;
				RightTopOfSleeperPointId = i.ToString();
			}
			if (int.TryParse(RightBottomOfSleeperPointId, out i) && i >= StartAt)
			{
				i += Offset;
				RightBottomOfSleeperPointId = i.ToString();
			}
			if (int.TryParse(LeftTopOfRailPointId, out i) && i >= StartAt)
			{
				i += Offset;
				LeftTopOfRailPointId = i.ToString();
			}
			if (int.TryParse(LeftBottomOfRailPointId, out i) && i >= StartAt)
			{
				i += Offset;
				LeftBottomOfRailPointId = i.ToString();
			}
			if (int.TryParse(LeftTopOfSleeperPointId, out i) && i >= StartAt)
			{
				i += Offset;
				LeftTopOfSleeperPointId = i.ToString();
			}
			if (int.TryParse(LeftBottomOfSleeperPointId, out i) && i >= StartAt)
			{
				i += Offset;
				LeftBottomOfSleeperPointId = i.ToString();
			}
		}

		/// <summary>
		/// Applies the same parse, threshold and shift rule to the four sleeper link ids, checked
		/// independently, so some may shift while others do not.
		/// </summary>
		public override void OffsetLinkIds(int Offset, int StartAt)
		{
			int i = int.MinValue;
			if (int.TryParse(TopOfSleeperLinkId, out i) && i >= StartAt)
			{
				i += Offset;
				TopOfSleeperLinkId = i.ToString();
			}
			if (int.TryParse(RightSideOfSleeperLinkId, out i) && i >= StartAt)
			{
				i += Offset;
				RightSideOfSleeperLinkId = i.ToString();
			}
			if (int.TryParse(BottomOfSleeperLinkId, out i) && i >= StartAt)
			{
				i += Offset;
				BottomOfSleeperLinkId = i.ToString();
			}
			if (int.TryParse(LeftSideOfSleeperLinkId, out i) && i >= StartAt)
			{
				i += Offset;
				LeftSideOfSleeperLinkId = i.ToString();
			}
		}
	}
}
