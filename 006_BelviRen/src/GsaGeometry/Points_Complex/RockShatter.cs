/*
 * Builds a cross-section rock body from four named points and one or more closed shapes.
 * GetGeometry gathers target links (by Id list and by code match), then copies their vertices
 * shifted vertically by DeltaElevation to form a lower boundary. Outside construction mode it also
 * fetches a named surface and clips that lower boundary to the surface's X-range. The links, the
 * surface and the lower boundary are passed as tagged section links to SectionAreaManager, whose
 * end-area polygons become the output shapes. The four points are then moved to the polygons'
 * extreme corners, mirrored by side.
 */
using CdRtAppUtils.Conversion;
using BelviRen.Enumerations;
using BelviRen.GsaGeometry.Links;
using BelviRen.GsaGeometry.Shapes;
using BelviRen.SaGeometryBase;
using BelviRen.Utilities;
using BelviRen.Utilities.BaseGeometry;
using BelviRen.Utilities.Geometry.Polygons;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
namespace BelviRen.GsaGeometry.Points_Complex
{
    

	#region RockShatter

	/// <summary>
	/// Point geometry whose inherited PointId/PointCodes act as the outside top point, alongside
	/// three more ids declared here; SetMyPointIds, GetMyPointIds, OffsetPointIds and the label
	/// methods all handle these ids together.
	/// </summary>
	[Serializable]
	[MinimumFeatureSet(Enumerations.FeatureSetEnum.ProfessionalEdition)]
	[GeometrySubcategory("Surface")]
	[GeometryTypeCode(Enumerations.GeometryTypeCodeEnum.RockShatter)]
	public class RockShatter : PointGeometryBase
	{
		#region Constructor
		/// <summary>
		/// Every string parameter starts empty rather than null, which the Trim() calls in the
		/// label methods depend on.
		/// </summary>
		public RockShatter()
		{
			TargetLinkCodes = string.Empty;
			TargetLinkIds = string.Empty;
			TargetSurface = string.Empty;
			ShapeCodes = string.Empty;
			InsideTopPointId = string.Empty;
			InsideTopPointCodes = string.Empty;
			InsideBottomPointId = string.Empty;
			InsideBottomPointCodes = string.Empty;
			OutsideBottomPointId = string.Empty;
			OutsideBottomPointCodes = string.Empty;		
			// Default lower-boundary shift of -1; GetGeometry does nothing useful when this
			// resolves to zero or NaN.
			DeltaElevation = "-1";
			LinkCodes = string.Empty;
		}
		#endregion

		#region Properties




		[Param("Target Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Geometry")]
		public string TargetLinkCodes { get; set; }

		/// <summary>
		/// Comma-separated integers; entries that fail to parse become -1 and are dropped by
		/// GetGeometry, so "3, x, 5" yields links 3 and 5.
		/// </summary>
		[Param("Target Link Ids", ParamAttribute.ParamTypeEnum.NullableLinkIdList, false, Category = "Geometry")]
		public string TargetLinkIds { get; set; }

		/// <summary>
		/// Resolved by name through SaRtUtils.GetSurfacePoints, and only outside construction mode.
		/// </summary>
		[Param("Target Surface Parameter Name", ParamAttribute.ParamTypeEnum.TargetSurface, false, Category = "Target Parameters")]
		public string TargetSurface { get; set; }

		[Param("Shape Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
		public string ShapeCodes { get; set; }

		[Param("Inside Top Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
		public string InsideTopPointId { get; set; }

		[Param("Inside Top Point Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
		public string InsideTopPointCodes { get; set; }

		[Param("Inside Bottom Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
		public string InsideBottomPointId { get; set; }

		[Param("Inside Bottom Point Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
		public string InsideBottomPointCodes { get; set; }

		[Param("Outside Bottom Point Id", ParamAttribute.ParamTypeEnum.PointId, true, Category = "_Identity")]
		public string OutsideBottomPointId { get; set; }

		[Param("Outside Bottom Point Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
		public string OutsideBottomPointCodes { get; set; }

		[Param("Link Codes", ParamAttribute.ParamTypeEnum.CodeList, false, Category = "Codes")]
		public string LinkCodes { get; set; }

		[Param("Delta Elevation", ParamAttribute.ParamTypeEnum.DeltaElevation, false, Category = "Geometry")]
		public string DeltaElevation { get; set; }
		#endregion

		#region Overriden methods
		/// <summary>
		/// The inherited point is presented as the outside top point, so its two base properties
		/// are relabelled; all other names fall through to the base class.
		/// </summary>
		public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
		{
			bool ret = false;
			if (propertyName == "PointCodes")
			{
				NewDisplayName = "Outside Top Point Codes";
				ret = true;
			}		
			else
			{
				if (propertyName == "PointId")
				{
					NewDisplayName = "Outside Top Point Id";
					ret = true;
				}
				else
				{
					ret = base.GetPropertyDisplayNameOverride(propertyName, out NewDisplayName);
				}
			}
			return ret;
		}
		public override bool ExcludeOutputParams()
		{
			return true;
		}
		/// <summary>
		/// Links come only from the computed shape polygons, so manual link adding is refused.
		/// </summary>
		public override bool AllowAddLink()
		{
			return false;
		}
		protected override Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
		{
			return Enumerations.GeometryTypeCodeEnum.RockShatter;
		}
		public override bool IsGetGeometryImplemented()
		{
			return true;
		}
		#endregion
		#region Private declarations
		/// <summary>
		/// Used for matching in GetShapeLabelText; GetGeometry assigns its negation (99999) as each
		/// shape's Id.
		/// </summary>
		private readonly int _ShapeId = -99999;
		/// <summary>
		/// While false, GetGeometry clips each lower boundary to the surface's X-range in
		/// non-construction mode.
		/// </summary>
		private bool _AllowOverflowOfRockSurface = false;
		#endregion
		/// <summary>
		/// Adds no checks of its own: only base errors are copied, and an empty list is returned
		/// when there are none.
		/// </summary>
		public override IEnumerable<string> FindErrors()
		{
			List<string> errors = new List<string>();
			IEnumerable<string> baseErrors = base.FindErrors();
			if (baseErrors != null && baseErrors.Count() > 0)
			{
				errors.AddRange(baseErrors);
			}
			return errors;
		}

		/// <summary>
		/// Returns true only when at least one shape is produced; otherwise every point it returns,
		/// including shape vertices, is marked as not existing. Points is always assigned, while
		/// Links stays null unless shape links were built.
		/// </summary>
		public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<SaGeometryBase.ISaPointBase> Points, out IEnumerable<SaGeometryBase.ISaLinkBase> Links, out IEnumerable<SaGeometryBase.ISaShapeBase> Shapes)
		{
			bool GeomOK = false;

			bool Exists = false;
			// Exists from the reference-point lookup is copied to all four points and gates the
			// main computation outside construction mode.
			ISaPointBase refPt = SaRtUtils.GetRefPoint()(this.RefPoint, out Exists);

			List<ISaPointBase> lPts = new List<ISaPointBase>();
		

			//InsideTopPt
			
			SaPointBase TopPt = new SaPointBase();		
			// Each point id is parsed with int.Parse, so these id strings must hold integers, as
			// SetMyPointIds produces.
			TopPt.Codes = SaRtUtils.GetParamValue()(this.InsideTopPointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), SaRtUtils.GetSide()());
			TopPt.Id = int.Parse(this.InsideTopPointId);


			//InsideBottomPt
			SaPointBase InBottomPt = new SaPointBase();
			InBottomPt.Codes = SaRtUtils.GetParamValue()(this.InsideBottomPointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), SaRtUtils.GetSide()());
			InBottomPt.Id = int.Parse(this.InsideBottomPointId);

			//OutsideBottomPt
			SaPointBase OutsideBottomPt = new SaPointBase();
			OutsideBottomPt.Codes = SaRtUtils.GetParamValue()(this.OutsideBottomPointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), SaRtUtils.GetSide()());
			OutsideBottomPt.Id = int.Parse(this.OutsideBottomPointId);


			//OutsideTopPt
			SaPointBase OutsideTopPt = new SaPointBase();
			OutsideTopPt.Codes = SaRtUtils.GetParamValue()(this.PointCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), SaRtUtils.GetSide()());
			OutsideTopPt.Id = int.Parse(this.PointId);

            // List order here fixes the order of the returned points: inside top, inside bottom,
            // outside bottom, outside top, then any shape vertices.
            lPts.Add(TopPt);
            lPts.Add(InBottomPt);
            lPts.Add(OutsideBottomPt);
            lPts.Add(OutsideTopPt);

			foreach (SaPointBase pt in lPts)
			{
				pt.GeometryId = this.GeometryId;
				pt.SetGeom(this);
				pt.Exists = Exists;
				// All four points first sit on the reference point; they are moved to polygon
				// corners only if shapes are found.
				pt.FromPoint(refPt.ToPoint());
			}
            
			Links = null;
			Shapes = null;
			if (Mode == SaMode.Construction || Exists)
			{
				double dSide = SaRtUtils.GetSide()();
				List<ISaLinkBase> linksWIds = new List<ISaLinkBase>();
				if (!string.IsNullOrWhiteSpace(this.TargetLinkIds))
				{
					// GetIdFromString returns -1 for bad entries and the >= 0 filter removes them;
					// links that are missing or not existing are dropped next.
					int[] arrSurfId = this.TargetLinkIds.Split(",".ToCharArray()).Select(id => GetIdFromString(id)).Where((id) => id >= 0).ToArray();
					IEnumerable<ISaLinkBase> lnks = arrSurfId.Select((id) => SaRtUtils.GetLink()(id.ToString())).Where((lnk) => (lnk != null) && lnk.Exists);
					if (lnks.Count() > 0)
					{
						linksWIds.AddRange(lnks);
					}
				}
				if (!string.IsNullOrWhiteSpace(this.TargetLinkCodes))
				{
					// Code matching scans every link the runtime provides, so a link can be found
					// both here and by Id.
					IEnumerable<ISaLinkBase> links = (from lnk in SaRtUtils.GetAllLinks()() where lnk.Exists && LinkUtilities.ValidateLinkCodes(lnk.Codes, this.TargetLinkCodes) select lnk);
					if (links.Count() > 0)
					{
						linksWIds.AddRange(links);
					}
				}

				// Keeps only links from geometry earlier than this one that are current,
				// non-degenerate and present, then sorts them by their leftmost offset; the PLINQ
				// OrderBy yields an ordered list.
				linksWIds = linksWIds.AsParallel()
					.Where(l => l.GeometryId < this.GeometryId)
					.Where(l => !l.IsStale)
					.Where(l => l.Length() > 0.0)
					.Where(l => l.LinkEndpointsExist())
					.Where(l => l.Exists)
					.OrderBy(l => Math.Min(l.P0.Offset, l.P1.Offset))
					.ToList();

				//How much lower on this side is the bottom of the rock?
				double dElev = 0.0;
				// The parameter is resolved against this side before parsing, so it can come from
				// a target or per-side value.
				ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.DeltaElevation, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), dSide), out dElev);
				// A zero shift produces no band between the links and their copy, so nothing is
				// built and GeomOK stays false.
				if (!double.IsNaN(dElev) && dElev != 0.0)
				{
					// Only Y changes: with dElev = -1 a vertex at (3, 10) becomes (3, 9).
					System.Windows.Vector dElevVect = new System.Windows.Vector(0.0, dElev);
					List<IEnumerable<System.Windows.Point>> BottomLinkPoints = new List<IEnumerable<System.Windows.Point>>();

					linksWIds.ForEach((l) =>
					{
						BottomLinkPoints.Add(l.GetAllPoints().Select<ISaPointBase, System.Windows.Point>(p => p.ToPoint()));
					});
					// ToArray materialises each shifted list, so later clipping and counting do
					// not re-run the lazy projections over the links.
					for (int i = 0; i < BottomLinkPoints.Count; i++)            
					{
						BottomLinkPoints[i] = BottomLinkPoints[i].Select<System.Windows.Point, System.Windows.Point>(p => p + dElevVect).ToArray();
					}

					IEnumerable<System.Windows.Point> pts = null;
					// In construction mode no surface is fetched and pts stays null; every later
					// use of pts is guarded by a mode check.
					if (Mode != SaMode.Construction)	//get the surface by name
					{
						var bounds = new BelviRen.Utilities.BaseGeometry.Bounds();
						linksWIds.ForEach(l => l.GetAllPoints().ToList().ForEach(p => { bounds.Update(p.ToPoint()); }));
						// The surface is requested only over the X-extent of all target-link
						// vertices.
						pts = SaRtUtils.GetSurfacePoints()(this.TargetSurface, this.GetParentSubassembly(), bounds.minX, bounds.maxX);
					}
					if (pts.HasNOrMoreItems<System.Windows.Point>(2) || Mode == SaMode.Construction)
					{
						//if we got this far, we got a surface and we got links
						if (BottomLinkPoints.HasItems())
						{
							if (Mode != SaMode.Construction && _AllowOverflowOfRockSurface == false)
							{
								var doubles = new List<IEnumerable<System.Windows.Point>>();
								// The surface's end X values define the clipping window whatever
								// direction the surface runs.
								double dSurfBdyLeft = Math.Min(pts.First().X, pts.Last().X);
								double dSurfBdyRight = Math.Max(pts.First().X, pts.Last().X);
                            
								foreach (IEnumerable<System.Windows.Point> li in BottomLinkPoints)
								{
									// For a boundary running right to left, entry happens at the
									// right window edge and exit at the left, so the two edges are
									// swapped.
									bool zigzag = li.Last().X < li.First().X;
									double left = zigzag ? dSurfBdyRight : dSurfBdyLeft;
									double right = zigzag ? dSurfBdyLeft : dSurfBdyRight;

									var linePts = new List<System.Windows.Point>();
									// Keeps the run of vertices inside the window and adds edge
									// points where the run enters and leaves. Window 0..10,
									// vertices at X -5, 2, 8, 15: -5 is skipped, an edge point at
									// 0 is added before 2, then 2 and 8 are kept, an edge point at
									// 10 is added at 15, and the loop stops.
									for (int i = 0; i < li.Count(); i++)
									{
										var P0 = li.ElementAt(i);
										if (LineStringUtilities.IsValueInLimits(P0.X, dSurfBdyLeft, dSurfBdyRight))
										{
											// The entry point is added only when earlier vertices
											// were outside; a boundary starting inside keeps its
											// own first vertex.
											if (i > 0 && linePts.IsEmpty())
											{
												var PrevElev = LineStringUtilities.ElevOnSurface(left, li, true);
												linePts.Add(new System.Windows.Point(left, PrevElev));
											}
											linePts.Add(P0);
										}
										else if(linePts.HasItems())
										{
											// Only the first inside run is kept; the break ignores
											// any later re-entry.
											var Pend = LineStringUtilities.ElevOnSurface(right, li, true);
											linePts.Add(new System.Windows.Point(right, Pend));
											break;
										}
									}
									// Boundaries with fewer than two vertices inside the window
									// enclose nothing and are dropped.
									if(linePts.HasNOrMoreItems(2))
									   doubles.Add(linePts);
								}
								BottomLinkPoints = doubles;
							}

							if (BottomLinkPoints.HasItems())
							{
								SectionAreaManager sm = new SectionAreaManager();

								rsSectionData sectionData = new rsSectionData();
								double station = SaRtUtils.GetCurrentStation()();
								SectionLinkDataList linksScratch = new SectionLinkDataList();
								// Each target-link segment becomes a "TOP" section link at the
								// current station, with offset and elevation as the 2D
								// coordinates.
								foreach (ISaLinkBase l in linksWIds.Where((lnk) => lnk.Exists))
								{
									IEnumerable<ISaPointBase> pts3d = l.GetAllPoints();

									for (int i = 1; i < pts3d.Count(); i++)
									{
										ISaPointBase P0 = pts3d.ElementAt(i - 1);
										ISaPointBase P1 = pts3d.ElementAt(i);
										SectionLinkData ld = new SectionLinkData(new GMPoint3d(station, P0.Offset, P0.Elevation),
																				 new GMPoint3d(station, P1.Offset, P1.Elevation),
																				 sectionData, "TOP");
										linksScratch.Add(ld);
									}
								}


								if (Mode != SaMode.Construction && pts.HasItems())
								{
									// Surface segments are tagged "SURFACE"; in construction mode
									// only the links and the lower boundary bound the area.
									for (int i = 1; i < pts.Count(); i++)
									{
										System.Windows.Point P0 = pts.ElementAt(i - 1);
										System.Windows.Point P1 = pts.ElementAt(i);
										SectionLinkData ld = new SectionLinkData(new GMPoint3d(station, P0.X, P0.Y),
																				 new GMPoint3d(station, P1.X, P1.Y),
																				 sectionData, "SURFACE");
										linksScratch.Add(ld);
									}
								}

								if (BottomLinkPoints.HasItems())
								{
									// Each lower boundary is closed back up by subtracting the
									// shift from its ends. With dElev = -1 and ends at (0, 9) and
									// (10, 8), the chain starts at (0, 10) and finishes at (10,
									// 9), forming vertical sides.
									var doubles = new List<IEnumerable<System.Windows.Point>>();
									foreach (IEnumerable<System.Windows.Point> loli in BottomLinkPoints)
									{
										if (loli.HasNOrMoreItems(2))
										{
											var linePts = new List<System.Windows.Point>();
											linePts.Add(loli.First() - dElevVect);
											linePts.AddRange(loli);
											linePts.Add(loli.Last() - dElevVect);
											doubles.Add(linePts);
										}
									}

									for (int zz = 0; zz < doubles.Count(); zz++)
									{
										var loli = doubles.ElementAt(zz);
										for (int i=1; i< loli.Count(); i++)
										{
											var P0 = loli.ElementAt(i - 1);
											var P1 = loli.ElementAt(i);

											SectionLinkData ld = new SectionLinkData(new GMPoint3d(station, P0.X, P0.Y),
																		 new GMPoint3d(station, P1.X, P1.Y),
																		 sectionData, "BOTTOM");
											linksScratch.Add(ld);
										}
									}
								}

								sectionData.Links = linksScratch;
								// The end-area polygons it fills into sectionData.Shapes are the
								// sole source for both the corners and the output shapes.
								sm.ComputeSectionEndAreaPolygons(sectionData);
								List<SaShapeBase> shapes = new List<SaShapeBase>();

							
								if (sectionData.Shapes.HasItems())
								{
									#region Upper Corners

									//Find Upper Left and Upper Right
									var p0 = new System.Windows.Point(0,0);
									// UpperLeft/UpperRight start at (0,0) only as placeholders;
									// the first polygon vertex replaces both.
									var UpperLeft = p0;
									var UpperRight = p0;
									bool IsFirst = true;
									foreach (SectionShapeData s in sectionData.Shapes)
									{
										SectionEndAreaShapeData sea = s as SectionEndAreaShapeData;
										if (sea.IsNotNull())
										{
											foreach (GMPoint2d p in sea.EndAreaPolygon.Points)
											{
												var pp = new System.Windows.Point(p.X, p.Y);
												if (IsFirst)
												{
													UpperLeft = pp;
													UpperRight = pp;
													IsFirst = false;
												}
												else
												{
													// Leftmost X wins, and among vertices sharing that X
													// the highest one; the right side mirrors this with
													// the largest X.
													if (pp.X < UpperLeft.X || (pp.X == UpperLeft.X && pp.Y > UpperLeft.Y))
														UpperLeft = pp;

													if (pp.X > UpperRight.X || (pp.X == UpperRight.X && pp.Y > UpperRight.Y))
														UpperRight = pp;
												}
											}
										}
									}
									#endregion

									#region Lower Corners

									//Find Lower Left and Lower Right
									IsFirst = true;
									var LowerLeft = p0;
									var LowerRight = p0;
									foreach (SectionShapeData s in sectionData.Shapes)
									{
										SectionEndAreaShapeData sea = s as SectionEndAreaShapeData;
										if (sea.IsNotNull())
										{
											foreach (GMPoint2d p in sea.EndAreaPolygon.Points)
											{
												var pp = new System.Windows.Point(p.X, p.Y);
												if (IsFirst)
												{
													LowerLeft = pp;
													LowerRight = pp;
													IsFirst = false;
												}
												else
												{
													// Same extreme-X search as above, but ties at equal
													// X now go to the lowest vertex.
													if (pp.X < LowerLeft.X || (pp.X == LowerLeft.X && pp.Y < LowerLeft.Y))
														LowerLeft = pp;

													if (pp.X > LowerRight.X || (pp.X == LowerRight.X && pp.Y < LowerRight.Y))
														LowerRight = pp;
												}
											}
										}
									}
									#endregion

									#region Rock Shape
									// Shape and link codes are resolved once and shared by every
									// shape and link built below.
									string strShapeCodes = SaRtUtils.GetParamValue()(this.ShapeCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.MaxValue, dSide);
									string strLinkCodes = SaRtUtils.GetParamValue()(this.LinkCodes, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.MaxValue, dSide);
									List<SaLinkBase> links = new List<SaLinkBase>();
									List<SaPointBase> points = new List<SaPointBase>();
									// Only polygons whose code contains RS1, RS2 or RS3 become
									// shapes, although the corner search above used every end-area
									// polygon.
									foreach (SectionShapeData s in sectionData.Shapes.Where(shp => shp.Code.Contains("RS1") || shp.Code.Contains("RS2") || shp.Code.Contains("RS3")))
									{
										List<SaPointBase> shapePoints = new List<SaPointBase>();

										SaShapeBase shape = new SaShapeBase();
										shape.Codes = strShapeCodes;
										shape.GeometryId = GeometryId;
										// Every shape gets the same Id, 99999.
										shape.Id = -_ShapeId;
										List<ISaLinkBase> shapeLinks = new List<ISaLinkBase>();

										SectionEndAreaShapeData sea = s as SectionEndAreaShapeData;
										if (sea.IsNotNull() && sea.EndAreaPolygon.Points.HasItems())
										{
											int n = sea.EndAreaPolygon.Points.Count();
											// n vertices give n links; the last one wraps from
											// vertex n-1 back to vertex 0 to close the polygon.
											for (int i = 1; i <= n; i++)
											{
												GMPoint2d P0G = sea.EndAreaPolygon.Points.ElementAt(i - 1);
												System.Windows.Point P0 = new System.Windows.Point(P0G.X, P0G.Y);
												GMPoint2d P1G = sea.EndAreaPolygon.Points.ElementAt(i == n ? 0 : i);
												System.Windows.Point P1 = new System.Windows.Point(P1G.X, P1G.Y);
												// shapePoints is handed to every call for this
												// polygon and afterwards, when non-empty, merged
												// into the output points.
												shapeLinks.Add(SectionLinkDataUtilites.ToSaLink(P0, P1, -999, this.GeometryId, shapePoints, strLinkCodes));
											}
										}
										if (shapeLinks.HasItems())
										{
											shape.SetSaLinks(shapeLinks);
											links.AddRange(shapeLinks.Cast<SaLinkBase>().ToArray());
										}
										shapeLinks = null;

										if (shapePoints.HasItems())
										{
											points.AddRange(shapePoints);
										}
										shapePoints = null;
									
										shapes.Add(shape);
									}
									#endregion

									//Set the points here
									bool RightHandOrigin = (dSide < 0.0);
	
									// A negative side puts the inside points on the right-hand
									// corners and the outside points on the left; otherwise inside
									// takes the left corners.
									TopPt.FromPoint(RightHandOrigin ? UpperRight : UpperLeft);
									InBottomPt.FromPoint(RightHandOrigin ? LowerRight : LowerLeft);
									OutsideTopPt.FromPoint(RightHandOrigin ? UpperLeft : UpperRight);
									OutsideBottomPt.FromPoint(RightHandOrigin? LowerLeft : LowerRight);

									if (points.HasItems())
									{
										// Shape vertices are tied to this geometry and returned
										// after the four named points.
										points.ForEach(p => p.SetGeom(this));
										lPts.AddRange(points);
									}

									if(links.HasItems())
									{
										Links = links;
									}
									points = null;
									links = null;

								}
								Shapes = shapes;
								shapes = null;
								// Shapes is assigned even when empty, in which case GeomOK stays
								// false.
								GeomOK = Shapes.HasItems();
							}
						}
					}
				}
			}
			// Any early exit (no Exists, no links, zero shift, no surface, no polygons) lands here
			// and hides all points.
			if (!GeomOK)
			{
				lPts.ForEach(p => p.Exists = false);
			}

			Points = lPts;
			return GeomOK;
		}


		/// <summary>
		/// Returns -1 for any string int.TryParse rejects; surrounding spaces are accepted, so " 5"
		/// gives 5.
		/// </summary>
		private int GetIdFromString(string id)
		{
			int retVal = -1;
			bool success = int.TryParse(id, out retVal);
			if (!success)
			{
				retVal = -1;
			}
			return retVal;
		}



		#region Label Text
		public override bool UseGetLabelText()
		{
			return true;
		}

		/// <summary>
		/// Returns "(id)" for whichever of the four point ids matches, with " Codes: ..." appended
		/// when that point's codes are not blank; an unmatched id yields an empty string.
		/// </summary>
		public override string GetPointLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
		{
			string txt = string.Empty;
			if (Id == this.InsideTopPointId)
			{
				System.Text.StringBuilder strB = new System.Text.StringBuilder();
				strB = strB.Append("(" + this.InsideTopPointId + ")");
				if (this.InsideTopPointCodes.Trim() != string.Empty)
				{
					string pCode = GsaGeometryHelper.GetParamValueGseLayout(this.InsideTopPointCodes, base.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
					strB = strB.Append(" Codes: " + pCode);
				}
				txt = strB.ToString();
				strB.Length = 0;
				strB = null;
			}
			else if (Id == this.InsideBottomPointId)
			{
				System.Text.StringBuilder strB = new System.Text.StringBuilder();
				strB = strB.Append("(" + this.InsideBottomPointId + ")");
				if (this.InsideBottomPointCodes.Trim() != string.Empty)
				{
					string pCode = GsaGeometryHelper.GetParamValueGseLayout(this.InsideBottomPointCodes, base.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
					strB = strB.Append(" Codes: " + pCode);
				}
				txt = strB.ToString();
				strB.Length = 0;
				strB = null;
			}
			else if (Id == this.OutsideBottomPointId)
			{
				System.Text.StringBuilder strB = new System.Text.StringBuilder();
				strB = strB.Append("(" + this.OutsideBottomPointId + ")");
				if (this.OutsideBottomPointCodes.Trim() != string.Empty)
				{
					string pCode = GsaGeometryHelper.GetParamValueGseLayout(this.OutsideBottomPointCodes, base.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
					strB = strB.Append(" Codes: " + pCode);
				}
				txt = strB.ToString();
				strB.Length = 0;
				strB = null;
			}
			else if (Id == this.PointId)
			{
				System.Text.StringBuilder strB = new System.Text.StringBuilder();
				strB = strB.Append("(" + this.PointId + ")");
				if (this.PointCodes.Trim() != string.Empty)
				{
					string pCode = GsaGeometryHelper.GetParamValueGseLayout(this.PointCodes, base.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
					strB = strB.Append(" Codes: " + pCode);
				}
				txt = strB.ToString();
				strB.Length = 0;
				strB = null;
			}
			return txt;
		}
		public override string GetShapeLabelText(string Id, GsaGeometryHelper.GetPointCodesDelegate GetPointCodesMethod)
		{
			string txt = string.Empty;
			// Matches against the string of _ShapeId; any other id gets an empty label.
			if (Id == this._ShapeId.ToString())
			{
				System.Text.StringBuilder strB = new System.Text.StringBuilder("{RS_Shape}");
				if (this.ShapeCodes.Trim() != string.Empty)
				{
					string pCode = GsaGeometryHelper.GetParamValueGseLayout(this.ShapeCodes, base.GetParentSubassembly(), null, GetPointCodesMethod, 1.0);
					strB = strB.Append(" Codes: " + pCode);
				}
				txt = strB.ToString();
				strB.Length = 0;
				strB = null;
			}
			return txt;
		}

		#endregion

		#region IPointOwner_Methods
		public override List<string> GetMyPointIds()
		{
			// Order matches SetMyPointIds and the point list built in GetGeometry.
			return new string[]{ InsideTopPointId, InsideBottomPointId, OutsideBottomPointId, PointId }.ToList();
		}
		/// <summary>
		/// Assigns four consecutive ids: seed 10 gives inside top 10, inside bottom 11, outside
		/// bottom 12 and PointId 13.
		/// </summary>
		public override void SetMyPointIds(int seed)
		{
			this.InsideTopPointId=seed.ToString();
			seed++;
			this.InsideBottomPointId=seed.ToString();
			seed++;
			this.OutsideBottomPointId=seed.ToString();
			seed++;
			this.PointId = seed.ToString();
		}
		/// <summary>
		/// Shifts each of the three ids declared here by Offset when it parses and is at least
		/// StartAt. With Offset 5 and StartAt 11, ids 10, 11, 12 become 10, 16, 17; PointId is not
		/// touched in this body.
		/// </summary>
		public override void OffsetPointIds(int Offset, int StartAt)
		{
			base.OffsetPointIds(Offset, StartAt);
			int val = -1;

			if ((int.TryParse(this.InsideTopPointId, out val)) && (val >= StartAt))
			{
				val += Offset;
				this.InsideTopPointId = val.ToString();
			}
			if ((int.TryParse(this.InsideBottomPointId, out val)) && (val >= StartAt))
			{
				val += Offset;
				this.InsideBottomPointId = val.ToString();
			}
			if ((int.TryParse(this.OutsideBottomPointId, out val)) && (val >= StartAt))
			{
				val += Offset;
				this.OutsideBottomPointId = val.ToString();
			}
		}
		#endregion



	}


	#endregion



}
