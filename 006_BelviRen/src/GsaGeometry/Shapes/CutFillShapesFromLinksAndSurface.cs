using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using BelviRen.Utilities;
using BelviRen.Utilities.Geometry.Polygons;
using BelviRen.GsaGeometry.Links;
using GeometryUtilities = BelviRen.Utilities;

namespace BelviRen.GsaGeometry.Shapes
{
	/// <summary>
	/// Use local links and cross sections in the current subassembly point list and a target surface given by the surface
	/// linear element name and the target station to calculate a series of fill polygons to be stored as GSA Shapes.
	/// The local links to enter as code lines can be defined by code or by label ID number or both.
	/// The target surface is given as the parameter name of a linear element written by another subassembly so that the correct station value can be selected when geometry is generated (after the subordinate subassembly has been updated).
	/// </summary>
	[Serializable]
	[GeometryTypeCode(GeometryTypeCodeEnum.CutFillShapesFromLinksAndSurface)]
	[GeometrySubcategory("Calculated Shapes")]
	[MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
	public class CutFillShapesFromLinksAndSurface : ShapeGeometryBase
	{
		#region --- Construction -----------------------------------------------------------
		public CutFillShapesFromLinksAndSurface()
		{
			// initialize parameters to empty string
			TargetLinkCodes = string.Empty;
			TargetLinkIds = string.Empty;
			TargetSurface = string.Empty;
			CutShapeCodes = string.Empty;
			FillShapeCodes = string.Empty;
		}

		protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
		{
			return GeometryTypeCodeEnum.CutFillShapesFromLinksAndSurface;
		}
		#endregion

		#region --- properties (Parameters) ------------------------------------------------

		/// <summary>
		/// Code separated by comma or semicolon
		/// </summary>
		[Param("Target Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Geometry")]
		public string TargetLinkCodes { get; set; }

		/// <summary>
		/// Link ID numbers separated by commas, eg "1000, 1001, 1002"
		/// </summary>
		[Param("Target Link Ids", ParamAttribute.ParamTypeEnum.NullableLinkIdList, false, Category = "Geometry")]
		public string TargetLinkIds { get; set; }

		/// <summary>
		/// Name of the surface parameter which is written by another subassembly.
		/// </summary>
		[Param("Target Surface Parameter Name", ParamAttribute.ParamTypeEnum.TargetSurface, false, Category = "Target Parameters")]
		public string TargetSurface { get; set; }

		/// <summary>
		/// Code to be entered in the GSA shapes which has a value above the target surface
		/// </summary>
		[Param("Cut Shape Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
		public string CutShapeCodes { get; set; }

		/// <summary>
		/// Code to be entered in the GSA shapes which lie below the target surface
		/// </summary>
		[Param("Fill Shape Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
		public string FillShapeCodes { get; set; }
        #endregion

		#region --- Method Implementations -------------------------------------------------



		/// <summary>
		/// Returns the point and link geometry needed to define this geometry subassembly
		/// </summary>
		/// <param name="Points">The full set of all points in the model with new </param>
		/// <returns></returns>
		public override bool GetGeometry(SaMode Mode,
										  SubassemblyRuntimeUtilities SaRtUtils,
											out IEnumerable<ISaPointBase> Points,
										   out IEnumerable<ISaLinkBase> Links,
										   out IEnumerable<ISaShapeBase> Shapes)
		{
			bool retVal = true;
			Points = null;
			Links = null;
			Shapes = null;
			// This geometry subassembly creates link geometry with common start and end points
			// the points and links created here will be deferred and inserted at the appropriate time later in this CPL subassembly parsing process
			var debug = false;

			// Nothing is computed in the default mode; all three outputs are then null and the
			// method still returns true.
			if ((Mode != default(SaMode)) || (debug))
			{
				// we need at leas a surface linear parameter name in TargetSurface and links in the local working area
				if ((!TargetSurface.IsNullOrWhitespace()) || debug)
				{
					// get the links specified in TargetLinkCodes or TargetLinkIds parameters. Each surface can have more than one part
					var lnkList = new List<ISaLinkBase>();
					// first process the TargetLinkIds
					if (!string.IsNullOrWhiteSpace(TargetLinkIds))
					{
						// Only commas split this list; a semicolon makes the whole entry fail to
						// parse.
						var TargetLinkIdItems = TargetLinkIds.Split(",".ToCharArray());
						// Entries that fail to parse, and negative numbers, become -1 and are
						// filtered out. Example: "1000, x, -5" leaves only 1000.
						var TargetLinkItemIds = TargetLinkIdItems.Select(id => GetIdFromString(id)).Where(id => (id >= 0)).ToArray();
						// The ID is passed back to text for the lookup. Links not found or not
						// existing are dropped without any error.
						var linksFromIds = TargetLinkItemIds.Select(id => SaRtUtils.GetLink()(id.ToString())).Where(lnk => ((lnk != null) && (lnk.Exists)));
						// if there are links found we append them to the list of links
						if (linksFromIds.Count() > 0)
						{
							lnkList.AddRange(linksFromIds);
						}
					}
					// now add the links found using any code(s) specified in the TargetLinkCodes parameter
					if(!string.IsNullOrWhiteSpace(TargetLinkCodes))
                    {
						// A link selected by both ID and code is added twice, so its segments
						// appear twice in the section data.
						var linksMatchingRules = SaRtUtils.GetAllLinks()().Where(lnk => (lnk.Exists) && LinkUtilities.ValidateLinkCodes(lnk.Codes, TargetLinkCodes));
						if (linksMatchingRules.Count() > 0)
						{
							lnkList.AddRange(linksMatchingRules);
						}

					}
					// now if there are links in this list, we will process them to make cut fill shapes as they are valid input
					if (lnkList.HasItems())
					{
						// get all the points of these links
						// use a 'Bounds' object to find the max and min along the Alignment
						var ptsBounds = new GeometryUtilities.BaseGeometry.Bounds();
						// Bounds covers every point of every selected link, so the surface is
						// sampled across the full width of all links together.
						lnkList.ForEach(l => l.GetAllPoints().ToList().ForEach(p => ptsBounds.Update(p.ToPoint())));
						// now get the target points for the surface at this maxX and minX range.
						// NOTE that this function allow both min and max values to be the same and will then return the point within the surface closest (broadside) to this X value
						var tPts = SaRtUtils.GetSurfacePoints()(TargetSurface, GetParentSubassembly(), ptsBounds.minX, ptsBounds.maxX);

						var mgr = new GeometryUtilities.Geometry.Polygons.SectionAreaManager();
						// we need to make a section cut section data
						var csd = new cfSectionData();
						var station = SaRtUtils.GetCurrentStation()();
						var lnkData = new GeometryUtilities.Geometry.Polygons.SectionLinkDataList();

						// append these links into the sectionData
						foreach (var l in lnkList.Where(l => l.Exists))
						{
							var pts = l.GetAllPoints();
							// A link with fewer than two points adds no segments. Each pair of
							// neighbouring points becomes one DATUM segment at the current
							// station.
							for (int i = 1; i < pts.Count(); i++)
							{
								var p0 = pts.ElementAt(i - 1);
								var p1 = pts.ElementAt(i);
								var lk = new GeometryUtilities.Geometry.Polygons.SectionLinkData(new GeometryUtilities.BaseGeometry.GMPoint3d(station, p0.Offset, p0.Elevation),
									new GeometryUtilities.BaseGeometry.GMPoint3d(station, p1.Offset, p1.Elevation), csd, cfSectionData.DatumCode);
								lnkData.Add(lk);
							}
						}

						// Surface segments are added only when at least one datum segment exists.
						// If tPts has fewer than two points, no SURFACE segments are added.
						if (lnkData.HasItems())
						{
							// now add the surface points as link data too
							for (int i = 1; i < tPts.Count(); i++)
							{

								var p0 = tPts.ElementAt(i - 1);
								var p1 = tPts.ElementAt(i);
								// Surface points carry X as offset and Y as elevation, matching
								// the Offset/Elevation order used for the datum links.
								var lk = new GeometryUtilities.Geometry.Polygons.SectionLinkData(new GeometryUtilities.BaseGeometry.GMPoint3d(station, p0.X, p0.Y),
									new GeometryUtilities.BaseGeometry.GMPoint3d(station, p1.X, p1.Y), csd, cfSectionData.SurfaceCode);
								lnkData.Add(lk);
							}
							// assign the link data to the section data
							csd.Links = lnkData;
							var shapes = new List<SaShapeBase>();
							// Now we are ready to compute the section polygons.
							// These will have material codes of CUT and FILL which will have to be replaced with the actual user codes for this Geometry
							mgr.ComputeSectionEndAreaPolygons(csd);
							if(csd.Shapes.HasItems())
                            {
								// get the code for the cut and fill blocks from the parameters
								var Side = SaRtUtils.GetSide()();
								// Cut and fill codes are resolved through GetParamValue with
								// Int32.MaxValue and the current side, so the parameter text is
								// passed in as a name or expression rather than used as the code
								// directly.
								var cutC = SaRtUtils.GetParamValue()(CutShapeCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.MaxValue, Side);
								var fillC = SaRtUtils.GetParamValue()(FillShapeCodes, GetParentSubassembly(), SaRtUtils.GetPoint(), Int32.MaxValue, Side);
								// assemble the list of link blocks and common points
								var LinkBlocks = new List<SaLinkBase>();
								var CommonPts = new List<SaPointBase>();
								foreach (var shape in csd.Shapes)
								{
									// list of points
									var ptList = new List<SaPointBase>();
									// deferred shape
									var saShp = new SaShapeBase();
									// Any shape whose code is not exactly "CUT" gets the fill
									// codes, including codes other than "FILL" the section manager
									// might return.
									saShp.Codes = shape.Code == "CUT" ? cutC : fillC;
									saShp.GeometryId = this.GeometryId;
									// deferred shape requires an Id of -999. This value will be replaced at a late stage of CPL
									saShp.Id = -999;
									// links
									var shpLnks = new List<ISaLinkBase>();
									{
										// deal with possible end area
										var endAreaShapeData = shape as SectionEndAreaShapeData;
										// The shape is added later even when this test fails, so a
										// shape can be returned with no links.
										if ((endAreaShapeData.IsNotNull()) && endAreaShapeData.EndAreaPolygon.Points.HasItems())
										{
											// we cannot assume the start and end points in the polygon
											var num = endAreaShapeData.EndAreaPolygon.Points.Count();
											for (int i = 1; i <= num; i++)
											{
												// extract link point pair
												var pp0 = endAreaShapeData.EndAreaPolygon.Points.ElementAt(i - 1);
												var p0 = new System.Windows.Point(pp0.X, pp0.Y);
												// Index wraps to 0 on the last pass, so a polygon of
												// n points yields n links and the last link closes
												// back to the first point. Example: 4 points give
												// links 0-1, 1-2, 2-3 and 3-0.
												var pp1 = endAreaShapeData.EndAreaPolygon.Points.ElementAt(i == num ? 0 : i);
												var p1 = new System.Windows.Point(pp1.X, pp1.Y);
												// Each link makes its own two new points through
												// ToSaLink, so adjacent links in a shape do not
												// share point objects; a 4-point polygon adds 8
												// points to ptList.
												shpLnks.Add(SectionLinkDataUtilites.ToSaLink(p0, p1, -999, this.GeometryId, ptList, string.Empty));
											}
										}
									}

									if(shpLnks.HasItems())
                                    {
										// set and add link block
										saShp.SetSaLinks(shpLnks);
										LinkBlocks.AddRange(shpLnks.Cast<SaLinkBase>().ToArray());
									}

									shpLnks = null;
 									// add any new points
									if (ptList.HasItems())
									{
										CommonPts.AddRange(ptList);
									}
									ptList = null;

									// always add shape for statistics even if link data is unavailable
									shapes.Add(saShp);
								}


								// add common points
								if (CommonPts.HasItems())
								{
									// set the geom for these deferred points
									CommonPts.ForEach(p => p.SetGeom(this));
									// Points and Links stay null when nothing was produced.
									// Callers must handle null for each output separately.
									Points = CommonPts;
								}
								if (LinkBlocks.HasItems())
								{
									Links = LinkBlocks;
								}

								CommonPts = null;
								LinkBlocks = null;
							}
							// Shapes is set whenever datum segments exist, even if no polygons
							// were computed, so callers can get an empty list instead of null.
							Shapes = shapes;
						}
					}
				}
			}

			return retVal;
		}

        /// <summary>
        /// Returns an integer from the string or -1 if not valid
        /// </summary>
        /// <param name="id">ID string to test</param>
        /// <returns></returns>
        private int GetIdFromString(string id)
		{
			// TryParse tolerates surrounding white space, so " 1001" from a comma list parses to
			// 1001.
			var retVal = -1;
			if (!Int32.TryParse(id, out retVal))
			{
				retVal = -1;
			}
			return retVal;
		}


		/// <summary>
		/// Return true if you require the GetLabelText function be called
		/// </summary>
		/// <returns></returns>
		public override bool UseGetLabelText()
		{
			return false;
		}

		/// <summary>
		///  Return true if we are able to use the results from calls to the GetGeometry method
		/// </summary>
		/// <returns></returns>
		public override bool IsGetGeometryImplemented()
		{
			return true;
		}

        /// <summary>
        /// Overridden to find errors in parameter definitions
        /// </summary>
        /// <returns></returns>
        public override IEnumerable<string> FindErrors()
        {
			var retVal = new List<string>();
			var err = base.FindErrors();
			if(err != null && err.Count() > 0)
            {
				// The base errors are copied as-is; this class adds no checks of its own, so an
				// empty TargetSurface is not reported here.
				retVal.AddRange(err);
            }
			return retVal;
		}
		#endregion
	}


	#region --- Section data ----------------------------------------------------------
	internal class cfSectionData : GeometryUtilities.Geometry.Polygons.SectionData
	{
		/// <summary>
		/// Material code for datum
		/// </summary>
		internal const string DatumCode = "DATUM";

		/// <summary>
		/// Material code for target surface
		/// </summary>
		internal const string SurfaceCode = "SURFACE";

		/// <summary>
		/// Material code for cut material
		/// </summary>
		internal const string CutMaterialCode = "CUT";

		/// <summary>
		/// Material code for fill material 
		/// </summary>
		internal const string FillMaterialCode = "FILL";

		/// <summary>
		/// MUST clear cached item when disposing
		/// </summary>
		static GeometryUtilities.Geometry.Polygons.SectionMaterialTable _matTable;
		private void ClearCachedData()
		{
			_matTable = null;
		}

		/// <summary>
		/// Get the material code mapping table for this section data.
		/// Override for performance
		/// </summary>
		/// <returns>The material code mapping given 'CUT', 'FILL', 'SURFACE' and 'DATUM'</returns>
		public override GeometryUtilities.Geometry.Polygons.SectionMaterialTable GetMaterialTable()
		{
			// The table is held in a static field, so it is built once and shared by all instances
			// until the disposal queue runs ClearCachedData.
			if (_matTable.IsNull())
			{
				// Then register a delegate that will clear the cached table on disposal
				GlobalUtilities.PushToDisposalQueue(this.ClearCachedData);

				// This data is shared between instances so must be in a static backing field
				_matTable = new GeometryUtilities.Geometry.Polygons.SectionMaterialTable();
				// we have two line codes
				_matTable.SetLineCodes(new[] { DatumCode, SurfaceCode });
				// then set up the two material types
				var cut = new GeometryUtilities.Geometry.Polygons.SectionMaterial();
				cut.Name = CutMaterialCode;
				cut.ScaleFactor = 1.0;
				cut.MaterialType = GeometryUtilities.Geometry.Polygons.SectionMaterialType.Cut;
				// Cut is mapped to Above then Below, and fill to the reverse order. The order of
				// these classification pairs decides which side of the surface counts as each
				// material.
				_matTable.AppendMaterial(cut, new[] { GeometryUtilities.Geometry.Polygons.AreaClassificationType.Above, GeometryUtilities.Geometry.Polygons.AreaClassificationType.Below });

				var fill = new GeometryUtilities.Geometry.Polygons.SectionMaterial();
				fill.Name = FillMaterialCode;
				fill.ScaleFactor = 1.0;
				fill.MaterialType = GeometryUtilities.Geometry.Polygons.SectionMaterialType.Fill;
				_matTable.AppendMaterial(fill, new[] { GeometryUtilities.Geometry.Polygons.AreaClassificationType.Below, GeometryUtilities.Geometry.Polygons.AreaClassificationType.Above });
			}
			return _matTable;
		}

		/// <summary>
		/// End closing is switched off, so only the areas enclosed between datum and surface lines
		/// become polygons.
		/// </summary>
		public override bool CloseEnds => false;

	}
	#endregion

	#region --- Extensions -----------------------------------------------------------
	internal static class SectionLinkDataUtilites
    {
		/// <summary>
		/// Makes a GSA link with deferred points from two system points
		/// </summary>
		/// <param name="p0">Link start</param>
		/// <param name="p1">Link end</param>
		/// <param name="linkId">The link ID</param>
		/// <param name="geomId">Parent geometry Id</param>
		/// <param name="CommonPts">List to add deferred points into for later processing</param>
		/// <returns></returns>
		public static SaLinkBase ToSaLink(Point p0, Point p1, int linkId, int geomId, List<SaPointBase> CommonPts, string codes)
		{

			SaPointBase sp0 = p0.ToSaPoint(geomId);
			SaPointBase sp1 = p1.ToSaPoint(geomId);
			// add common points to passed list
			CommonPts.Add(sp0);
			CommonPts.Add(sp1);
			// now make the link
			// always hidden for this subassembly
			return new SaLinkBase { Id = linkId, Codes = codes ?? string.Empty, GeometryId = geomId, IsHidden = true, P0 = sp0, P1 = sp1 };
		}

		/// <summary>
		/// Converts a SectionLinkData object into its GSA equivalent. Adds the points to list for later addition to points list
		/// </summary>
		/// <param name="slData"></param>
		/// <param name="linkId"></param>
		/// <param name="geomId"></param>
		/// <param name="CommonPts"></param>
		/// <returns></returns>
		public static SaLinkBase ToSaLink(this GeometryUtilities.Geometry.Polygons.SectionLinkData slData, int linkId, int geomId, List<SaPointBase> CommonPts)
		{

			// Only the first and last points are used; any intermediate points in the link data
			// are dropped.
			SaPointBase sp0 = slData.Points.First().ToPoint().ToSaPoint(geomId);
			SaPointBase sp1 = slData.Points.Last().ToPoint().ToSaPoint(geomId);
			// add common points to passed list
			CommonPts.Add(sp0);
			CommonPts.Add(sp1);
			// now make the link
			// always hidden for this subassembly
			return new SaLinkBase { Id = linkId, Codes = string.Empty, GeometryId = geomId, IsHidden = true, P0 = sp0, P1 = sp1 };
		}



		private static SaPointBase ToSaPoint(this Point pt, int geomId)
		{
			// Id -999 with IsDeferred set lets the later stage assign real point IDs.
			var retVal = new SaPointBase { Id = -999, IsDeferred = true, GeometryId = geomId, Codes = string.Empty, IsHidden=true };
			retVal.FromPoint(pt);
			retVal.Exists = true;
			return retVal;
		}


		/// <summary>
		/// Gets the bounds of an IEnumerable of points
		/// </summary>
		/// <param name="pts"></param>
		/// <returns></returns>
		public static GeometryUtilities.BaseGeometry.Bounds GetBounds(this IEnumerable<Point> pts)
        {
			var bounds = new GeometryUtilities.BaseGeometry.Bounds();
			if(pts.HasItems())
            {
				// An empty or null-free empty input returns a Bounds that was never updated.
				pts.ToList().ForEach(p => bounds.Update(p));
            }
			return bounds;
        }

	}
    #endregion

    #region --- Debugging Utilities -------------------------------------------------
    public class DebugUtilities
    {
		public DebugUtilities()
		{
		}
    }
    #endregion

    #region --- Coded line data
    [System.Serializable]
    public class CodedLine
    {
        public Point[] Points { get; set; }
        public string Code { get; set; }
    }
    #endregion

}
