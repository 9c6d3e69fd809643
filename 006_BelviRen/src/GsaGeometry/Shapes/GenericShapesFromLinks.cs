/*
 * Turns groups of existing links into closed cross-section shapes. GetGeometry gathers links into
 * keyed groups, either by listed link ids or by matching link codes. It turns each link's
 * consecutive points into coded segments at the current station and passes them in a gsSectionData
 * to SectionAreaManager.ComputeSectionEndAreaPolygons. It then rebuilds every resulting polygon as
 * a shape whose edges are new links and whose codes come from a material map. gsSectionData builds
 * its material table from the serialized MatTable string and keeps it in a static cache, so each
 * distinct table string is parsed once until that cache is cleared.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.Enumerations;
using BelviRen.Utilities;
using BelviRen.Utilities.BaseGeometry;
using BelviRen.Utilities.Geometry.Polygons;
using BelviRen.GsaGeometry.Links;
using BelviRen.SaGeometryBase;

namespace BelviRen.GsaGeometry.Shapes
{
	/// <summary>
	/// Shape geometry that reads its link groups, group codes and material mapping from string
	/// parameters, each a '|'-separated list of "key:value" entries.
	/// </summary>
	[Serializable]
	[MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
	[GeometryTypeCode(GeometryTypeCodeEnum.GenericShapesFromLinks)]
	[GeometrySubcategory("Calculated Shapes")]
	public class GenericShapesFromLinks : ShapeGeometryBase
	{
		/// <summary>
		/// Number of decimal places that Math.Round keeps on every segment coordinate before the
		/// segments are handed to the area manager.
		/// </summary>
		int _ShapeVertexPrecision = 12;
		/// <summary>
		/// All string parameters start as empty strings, so the Split calls in GetGeometry have a
		/// string to work on when a parameter was never set.
		/// </summary>
		public GenericShapesFromLinks()
			: base()
		{
			this.TargetSurfacesLinkCodes = string.Empty;
			this.TargetSurfacesLinkIds=string.Empty;
			this.MaterialIndexCodeMap=string.Empty;
			this.LinkIndexCodeMap=string.Empty;
			this.MatTable = string.Empty;
		}

		protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
		{
			return GeometryTypeCodeEnum.GenericShapesFromLinks;
		}

		/// <summary>
		/// Entries look like "key:codes". Every existing link whose codes pass
		/// LinkUtilities.ValidateLinkCodes against the codes part joins the group with that key.
		/// </summary>
		[BelviRen.Param("Target Surfaces Link Codes", BelviRen.ParamAttribute.ParamTypeEnum.GenericString, false, Category = "Geometry")]
		public string TargetSurfacesLinkCodes
		{
			get;
			set;
		}
		/// <summary>
		/// Entries look like "key:id,id". Ids that don't parse as non-negative integers, and links
		/// that are missing or don't exist, are dropped.
		/// </summary>
		[BelviRen.Param("Target Surfaces Link Ids", BelviRen.ParamAttribute.ParamTypeEnum.GenericString, false, Category = "Geometry")]
		public string TargetSurfacesLinkIds
		{
			get;
			set;
		}

		[BelviRen.Param("Material Table", BelviRen.ParamAttribute.ParamTypeEnum.GenericString, false, Category = "Geometry")]
		public string MatTable
		{
			get;
			set;
		}
		/// <summary>
		/// Entries map a material name from the table to a parameter whose resolved value becomes
		/// the output shape's code. Names with no entry add no code.
		/// </summary>
		[BelviRen.Param("Material Code Map", BelviRen.ParamAttribute.ParamTypeEnum.GenericString, false, Category = "Geometry")]
		public string MaterialIndexCodeMap
		{
			get;
			set;
		}
		/// <summary>
		/// Entries map a group key to a parameter whose resolved value replaces that key as the
		/// line code of the group's segments.
		/// </summary>
		[BelviRen.Param("Link Index Code Map", BelviRen.ParamAttribute.ParamTypeEnum.GenericString, false, Category = "Geometry")]
		public string LinkIndexCodeMap
		{
			get;
			set;
		}

		public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
		{
			// Nothing ever sets this to false, so the method reports true even when no shapes come
			// out. Points, Links and Shapes stay null unless something is produced.
			bool sw = true;
			Points = null;
			Links = null;
			Shapes = null;

			Dictionary<string, List<ISaLinkBase>> linkGroupLists = new Dictionary<string, List<ISaLinkBase>>();
			// The id list is parsed whenever either list is set. An empty id string still yields
			// one entry, which creates an empty group "0" and contributes no links.
			if (!string.IsNullOrWhiteSpace(TargetSurfacesLinkIds) || !string.IsNullOrWhiteSpace(TargetSurfacesLinkCodes))
			{
				var fidParts = TargetSurfacesLinkIds.Split("|".ToCharArray());
				int ctr = 0;
				foreach (var linkId in fidParts)
				{
					string key = null;
					if (linkId.Contains(":"))
					{
						key = linkId.SplitByRegex(":").First();
					}
					// Entries without a "key:" prefix get their position among unkeyed entries as
					// key. Because the code loop below keeps its own counter, the first unkeyed id
					// entry and the first unkeyed code entry both land in group "0".
					if (key.IsNullOrWhitespace())
					{
						key = ctr.ToString();
						ctr++;
					}

					List<ISaLinkBase> linkGroup = null;
					if (linkGroupLists.ContainsKey(key))
					{
						linkGroup = linkGroupLists[key];
					}
					else
					{
						linkGroup = new List<ISaLinkBase>();
						linkGroupLists.Add(key, linkGroup);
					}

					string actualCode = linkId.SplitByRegex(":").Last();
					var linkIds = actualCode.Split(",".ToCharArray());
					var getLinkIdint = new Func<string, int>(linkid => this.GetIdFromString(linkid.ToString()));
					// GetIdFromString returns -1 for text that isn't an integer, and the >= 0
					// filter drops it along with any negative id.
					int[] linkIdInts = linkIds.Select(getLinkIdint).Where(linkid => linkid >= 0).ToArray();
					var getLinkBylinkIdint = new Func<int, ISaLinkBase>(linkid => SaRtUtils.GetLink()(linkid.ToString()));
					var thisLinks = linkIdInts.Select(getLinkBylinkIdint).Where(lnk => (lnk != null && lnk.Exists));
					if (thisLinks.Count() > 0)
					{
						linkGroup.AddRange(thisLinks.ToArray());
					}
				}
			}

			if (!string.IsNullOrWhiteSpace(TargetSurfacesLinkCodes))
			{
				var codePairs = this.TargetSurfacesLinkCodes.Split("|".ToCharArray());
				int ctr = 0;
				foreach (var codePair in codePairs)
				{
					string key = null;
					if (codePair.Contains(":"))
					{
						key = codePair.SplitByRegex(":").First();
					}
					if (key.IsNullOrWhitespace())
					{
						key = ctr.ToString();
						ctr++;
					}
					List<ISaLinkBase> linkGroup = null;
					if (linkGroupLists.ContainsKey(key))
					{
						linkGroup = linkGroupLists[key];
					}
					else
					{
						linkGroup = new List<ISaLinkBase>();
						linkGroupLists.Add(key, linkGroup);
					}

					string actualCodeList = codePair.SplitByRegex(":").Last();
					var linksByListCode = SaRtUtils.GetAllLinks()().Where(lnk => (lnk.Exists && LinkUtilities.ValidateLinkCodes(lnk.Codes, actualCodeList)));
					if (linksByListCode.Count() > 0)
					{
						linkGroup.AddRange(linksByListCode);
					}
				}
			}
			// A group is present even when it is empty, so this holds whenever either target list
			// was set.
			if (linkGroupLists.HasItems())
			{
				double side = SaRtUtils.GetSide()();

				Dictionary<string, string> lineCodeMap = new Dictionary<string, string>();
				var indexMaps = this.LinkIndexCodeMap.Split("|".ToCharArray()).Select(s => s.Trim());
				foreach (var kvp in indexMaps)
				{
					string[] kv = kvp.SplitByRegex(":");
					if (kv.HasNItems(2))
					{
						// Map values are resolved as parameters for the parent subassembly at the
						// current point and side. Dictionary.Add throws on a repeated key in the
						// map string.
						string fid = SaRtUtils.GetParamValue()(kv[1], this.GetParentSubassembly(), SaRtUtils.GetPoint(), 1, side);
						lineCodeMap.Add(kv[0], fid);
					}
				}

				Dictionary<string, string> materialCodeMap = new Dictionary<string, string>();
				var idxMaps = this.MaterialIndexCodeMap.Split("|".ToCharArray()).Select(s => s.Trim());
				foreach (var kvp in idxMaps)
				{
					string[] kv = kvp.SplitByRegex(":");
					if (kv.HasNItems(2))
					{
						string codelist = SaRtUtils.GetParamValue()(kv[1], this.GetParentSubassembly(), SaRtUtils.GetPoint(), 1, side);
						materialCodeMap.Add(kv[0], codelist);
					}
				}


				SectionAreaManager am = new SectionAreaManager();
				gsSectionData sectionData = new gsSectionData();
				// The raw table string is handed over, and gsSectionData parses it when the area
				// manager asks for the material table.
				sectionData.SerializedMatTable = this.MatTable;


				double currentStation = SaRtUtils.GetCurrentStation()();

				var linkCodedPts = new List<CodedLine>();
				SectionLinkDataList linksData = new SectionLinkDataList();
				foreach (var kvp in linkGroupLists)
				{
					// Groups without a LinkIndexCodeMap entry keep their key as line code. A group
					// mapped to a blank value is skipped entirely.
					string thisKey = lineCodeMap.ContainsKey(kvp.Key) ? lineCodeMap[kvp.Key] : kvp.Key;
					if (!thisKey.IsNullOrWhitespace())
					{
						var lineLinks = kvp.Value;

						foreach (var l in lineLinks.Where(l => l.Exists))
						{
							List<System.Windows.Point> pts = new List<System.Windows.Point>();
							var thisPts = l.GetAllPoints();
							// A link with n points gives n-1 segments. For points
							// (0,0),(1,-1),(3,-1) that is two segments, each placed at the current
							// station with the group's line code.
							for (int i = 1; i < thisPts.Count(); i++)
							{
								var p1 = thisPts.ElementAt(i-1);
								var p2 = thisPts.ElementAt(i);
								var x = Math.Round(p1.Offset, this._ShapeVertexPrecision);
								var y = Math.Round(p1.Elevation, this._ShapeVertexPrecision);

								var x1 =  Math.Round(p2.Offset, this._ShapeVertexPrecision);
								var y1 =  Math.Round(p2.Elevation, this._ShapeVertexPrecision);
								pts.Add(new System.Windows.Point(x, y));
								pts.Add(new System.Windows.Point(x1, y1));

								SectionLinkData data = new SectionLinkData(new GMPoint3d(currentStation,x,  y), new GMPoint3d(currentStation, x1, y1), sectionData, thisKey);
								linksData.Add(data);

							}

							CodedLine linkCodedPt = new CodedLine();
							linkCodedPt.Code = thisKey;
							linkCodedPt.Points = pts.ToArray();
							linkCodedPts.Add(linkCodedPt);
						}
					}
				}
				var sToLog =  BelviRen.Utilities.Serialization.SerializeToString<CodedLine[]>(linkCodedPts.ToArray(),false);
				if (linksData.HasItems())
				{
					sectionData.Links = linksData;

					var sld = new List<ISaShapeBase>();

					// Fills sectionData.Shapes from the coded segments and the material table.
					am.ComputeSectionEndAreaPolygons(sectionData);
					if (sectionData.Shapes.HasItems())
					{
						List<SaLinkBase> lkls = new List<SaLinkBase>();
						var pts = new List<SaPointBase>();
						foreach (SectionShapeData shp in sectionData.Shapes)
						{
							var thepts = new List<SaPointBase>();
							SaShapeBase thisShape = new SaShapeBase();
							string codes = null;
							// The shape's code is a comma list of material names. With
							// materialCodeMap {"Pave":"P1"}, the code "Pave, Base" becomes "P1",
							// because "Base" has no entry and is dropped.
							if (!shp.Code.IsNullOrWhitespace())
							{
								var shpCodes = new List<string>();
								var parts = shp.Code
									.Split(",".ToCharArray())
									.Select(s => s.Trim());
								foreach(var pn in parts)
								{
									if (materialCodeMap.ContainsKey(pn)){
										shpCodes.Add(materialCodeMap[pn]);
									}
								}
								if (shpCodes.HasItems())
								{
									codes = shpCodes.AsDelimited(",");
								}
							}
							thisShape.Codes = (codes == null ? string.Empty : codes);
							thisShape.GeometryId = this.GeometryId;
							// Generated shapes and their edge links all carry -999 as id and this
							// geometry's GeometryId.
							thisShape.Id = -999;

							var shapeLinks = new List<ISaLinkBase>();


							var closedShapePolygon = (shp as SectionEndAreaShapeData);
							if (closedShapePolygon.IsNotNull() && closedShapePolygon.EndAreaPolygon.Points.HasItems())
							{
								var veridices = closedShapePolygon.EndAreaPolygon.Points;
								var cnt = veridices.Count();
								// turnOffset holds the start vertex in place while edges of
								// 0.00001 or less are skipped. For vertices A, B≈A, C: A→B is
								// skipped, so offset becomes 1. The next step takes index 2-1-1 =
								// 0, giving A→C, and the wrap gives C→A.
								int turnOffset = 0;
								for (int ix = 1; ix <= cnt; ix++)
								{
									var p = veridices.ElementAt(ix - 1 - turnOffset);
									var pt1 = new System.Windows.Point(p.X, p.Y);
									var p2 = veridices.ElementAt(ix == cnt ? 0 : ix);
									var pt2 = new System.Windows.Point(p2.X, p2.Y);
									if ((pt2 - pt1).Length > 0.00001)
									{
										turnOffset = 0;
										// thepts is passed to ToSaLink, and whatever points end up
										// in it are collected into the combined Points result
										// below.
										shapeLinks.Add(BelviRen.GsaGeometry.Shapes.SectionLinkDataUtilites.ToSaLink(pt1, pt2, -999, this.GeometryId, thepts, string.Empty));
									}
									else
									{
										turnOffset++;
									}
								}
							}

							if (shapeLinks.HasItems())
							{
								thisShape.SetSaLinks(shapeLinks);
								lkls.AddRange(shapeLinks.Cast<SaLinkBase>().ToArray());
							}
							shapeLinks = null;
							if (thepts.HasItems())
							{
								pts.AddRange(thepts);
							}
							thepts = null;

							sld.Add(thisShape);
						}
						if (pts.HasItems())
						{
							// Every emitted point is tied back to this geometry before being
							// returned.
							pts.ForEach((p)=>{p.SetGeom(this);});
							Points = pts;
						}
						if (lkls.HasItems())
						{
							Links = lkls;
						}
						pts = null;
						lkls = null;
					}

					// Shapes is set whenever any segment went to the area manager, even if the
					// manager produced no shapes, in which case it is empty.
					Shapes = sld;
				}
			}

			return sw;
		}

		/// <summary>
		/// Returns -1 for any text int.TryParse rejects, which GetGeometry treats as "no link".
		/// </summary>
		private int GetIdFromString(string id)
		{
			int thisLinkId = -1;
			if (!int.TryParse(id, out thisLinkId))
			{
				thisLinkId = -1;
			}
			return thisLinkId;
		}
		public override bool UseGetLabelText()
		{
			return false;
		}


		public override bool IsGetGeometryImplemented()
		{
			return true;
		}

		/// <summary>
		/// Adds no checks of its own. It copies the base errors and returns an empty list when
		/// there are none.
		/// </summary>
		public override IEnumerable<string> FindErrors()
		{
			List<string> retVal = new List<string>();
			var baseErrors = base.FindErrors();
			if (baseErrors != null && baseErrors.Count() > 0)
			{
				retVal.AddRange(baseErrors);
			}

			return retVal;
		}
	}

	/// <summary>
	/// Section data that feeds the area manager and builds the material table from
	/// SerializedMatTable.
	/// </summary>
	internal class gsSectionData: SectionData
	{
		public const string GroupIdDelim = ":";
		SectionMaterialTable _matTable;
		/// <summary>
		/// Static cache shared by all instances, keyed by the exact serialized table string.
		/// </summary>
		private static Dictionary<string, SectionMaterialTable> _matTables;
		private string _SerializedMatTable=string.Empty;
		public string SerializedMatTable
		{
			get { return _SerializedMatTable; }
			set
			{
				_SerializedMatTable = value;
			}
		}
		/// <summary>
		/// Queued for disposal the first time the cache is created. It drops the shared cache and
		/// this instance's table, so the next call rebuilds them.
		/// </summary>
		private void ClearCachedData()
		{
			_matTables = null;
			_matTable = null;
		}

		public override SectionMaterialTable GetMaterialTable()
		{
			if (_matTables.IsNull())
			{
				_matTables = new Dictionary<string, SectionMaterialTable>();
				GlobalUtilities.PushToDisposalQueue(ClearCachedData);
			}
			// A cached table for the same string is reused. Otherwise the instance keeps whatever
			// table it already holds.
			if (_matTables.ContainsKey(this._SerializedMatTable))
			{
				_matTable = _matTables[this._SerializedMatTable];
			}
			if ((_matTable.IsNull()))
			{
				// The first part is a comma list of line codes. The second is '|'-separated
				// "material:classcodes" entries. If either part is blank, nothing is cached and
				// null is returned.
				var s = SerializedMatTable.SplitByRegex("||");
				var@defStr = s.First();
				var linkCodesStr = s.SecondOrDefault();
				if (!defStr.IsNullOrWhitespace() && !linkCodesStr.IsNullOrWhitespace())
				{
					_matTable = new SectionMaterialTable();
					// The table is cached before it is filled. Every path through this block fills
					// it before returning.
					_matTables.Add(this._SerializedMatTable, this._matTable);

					_matTable.SetLineCodes(defStr
								.Split(",".ToCharArray())
								.Where(code => !code.IsNullOrWhitespace())
								.Select(code => code.Trim())
								);
					s = linkCodesStr.Split("|".ToCharArray());
					Dictionary<string, string> materialbyStringCode = new Dictionary<string,string>();
					foreach(var codes in s)
					{
						string[] kvp = codes.SplitByRegex(":");
						if(kvp.HasNItems(2))
						{
							// Entries that don't split into exactly two parts are ignored. A
							// repeated material name makes Add throw.
							materialbyStringCode.Add(kvp[0],kvp[1]);
						}
					}
					// Each material becomes a Cut material with scale factor 1, and its
					// comma-separated class codes are converted one by one.
					foreach (var m in materialbyStringCode)
					{
						var mat = new SectionMaterial();
						mat.Name = m.Key;
						mat.ScaleFactor = 1;
						mat.MaterialType = SectionMaterialType.Cut;
						_matTable.AppendMaterial(mat, m.Value.Split(",".ToCharArray()).Select(code=>code.ToAreaClassificationType()).ToArray());
					}
				}
			}

			return _matTable;
		}
		public gsSectionData()
			: base()
		{

		}
		public override bool CloseEnds
		{
			get
			{
				return false;
			}
		}
	}
	internal static class AreaClassificationTypeExtensions
	{
		/// <summary>
		/// Only the first letter after trimming and upper-casing counts. For example, "below" maps
		/// to Below and "x" to None, while empty text or any other letter gives Any.
		/// </summary>
		public static  AreaClassificationType GetAreaClassType(this string s)
		{
			s = s.Trim().ToUpperInvariant();
			if (s.StartsWith("A"))
			{
				return AreaClassificationType.Above;
			}
			if (s.StartsWith("B"))
			{
				return AreaClassificationType.Below;
			}
			if (s.StartsWith("E"))
			{
				return AreaClassificationType.EnclosedBy;
			}
			if (s.StartsWith("O"))
			{
				return AreaClassificationType.On;
			}
			if (s.StartsWith("X"))
			{
				return AreaClassificationType.None;
			}
			return AreaClassificationType.Any;
		}
	}
	internal class ResolveLinksToShapes
	{
		public ResolveLinksToShapes()
		{
		}
	}
}
