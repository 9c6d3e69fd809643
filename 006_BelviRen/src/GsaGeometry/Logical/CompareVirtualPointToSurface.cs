/*
 * Models a four-way branch that compares a virtual point, given by offset and elevation
 * parameters, against a target surface and reports above, on, below or does-not-project. Four
 * consecutive point ids derived from PointIdSeed stand for those outcomes in that order, and
 * GetGeometry emits one virtual point per id. In layout mode the points are spread into a diagram
 * with a vertical bar of helper points and conditional links, and which points exist follows
 * LayoutModeDefaultPathIndex. Otherwise GetTruePathId tests the surface and posts the elevation
 * difference to the named variable and parameter, and only the chosen point exists. GetGeometry
 * sets _TruePathIdx, which GetPointLabelText then reads to decide which labels get a star.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using BelviRen.SaGeometryBase;
using BelviRen.GsaGeometry;
using BelviRen.Enumerations;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using SybeTraAppUtils.Conversion;
namespace BelviRen.GsaGeometry.Logical
{
	/// <summary>
	/// Defines a CompareVirtualPointToSurface point for use in a subassemblies geometry.
	/// </summary>
	[Serializable()]
	[MinimumFeatureSet(BelviRen.Enumerations.FeatureSetEnum.ProfessionalEdition)]
	[GeometryTypeCode(GeometryTypeCodeEnum.CompareVirtualPointToSurface)]
	[GeometrySubcategory("Surface")]
	[GeometrySubcategory("Conditions")]
	public class CompareVirtualPointToSurface : BelviRen.GsaGeometry.Logical.LogicalGeometryBase, IHasConditionalBranches
	{
		/// <summary>
		/// Branch labels by position, in the same order as the four outcome ids; GetPointLabelText
		/// picks one by the id's index in GetMyPointIds.
		/// </summary>
		string[] MyTestCaseLabels = new string[] { "IsAboveSurface", "IsOnSurface", "IsBelowSurface",  "DoesNotProjectToSurface" };
		/// <summary>
		/// GetGeometry sets this to the layout default path index (0-based), the outcome chosen at
		/// runtime, or 0 when the reference point is invalid; -1 makes GetPointLabelText star every
		/// label.
		/// </summary>
		protected int _TruePathIdx = -1;
		/// <summary>
		/// Creates a new instance of the CompareVirtualPointToSurface class using parameter defaults defined by the corridor application
		/// that manages subassembly geometry.
		/// </summary>
		public CompareVirtualPointToSurface()
			: base()
		{
			this.PointIdSeed = 9999;
			// This assignment goes through the setter, which parses the text into PointIdSeed, so
			// the seed becomes -1 here; the next three setters ignore their value.
			this.IsAboveSurfacePointId = "-1";
			this.IsOnSurfacePointId = "-1";
			this.IsBelowSurfacePointId = "-1";
			this.IsNotOnSurfacePointId = "-1";
			this.TargetSurface = String.Empty;
			this.OffsetTarget = String.Empty;
			this.ElevationTarget = String.Empty;
			Offset = "0.0";
			Elev = "0.0";
			this.MaxDistAbove = String.Empty;
			this.MaxDistBelow = String.Empty;
			// Layout separations are kept as text and resolved through GetParamValue in
			// GetGeometry.
			LayoutHorizontalSeparation = BelviRen.Properties.Settings.Default.DefaultConditionalHorizontalSeparation.ToString();
			LayoutVerticalSeparation = BelviRen.Properties.Settings.Default.DefaultConditionalVerticalSeparation.ToString();
			VariableName = String.Empty;
			ParamName = String.Empty;
			// -1 means no default path, so every branch point exists in layout mode.
			LayoutModeDefaultPathIndex = "-1";
		}
		/// <summary>
		/// Reports VariableName only when it is non-blank; Trim needs it non-null, which the
		/// constructor provides.
		/// </summary>
		protected override IEnumerable<string> GetModifiedVariablesImplement()
		{
			if (!String.IsNullOrEmpty(VariableName.Trim()))
			{
				return new string[] { VariableName };
			}
			return new string[] { };
		}
		protected override IEnumerable<string> GetModifiedParamsImplement()
		{
			if (!String.IsNullOrEmpty(ParamName.Trim()))
			{
				return new string[] { ParamName };
			}
			return new string[] { };
		}
		[Param("IsAboveSurface Point Id",
			ParamAttribute.ParamTypeEnum.PointId,
			true,
			Category = "_Identity"
		)]
		public string IsAboveSurfacePointId
		{
			// All four ids are read from GetMyPointIds; position 0 is the above-surface outcome.
			get { return GetMyPointIds().ElementAt<string>(0); }
			// Assigning this id reseeds the whole set: "5000" makes the four generated ids 5000,
			// 5001, 5002 and 5003. Text that is not an integer throws from int.Parse.
			set { this.PointIdSeed = int.Parse(value); }
		}
		[Param("IsOnSurface Point Id",
			ParamAttribute.ParamTypeEnum.PointId,
			true,
			Category = "_Identity"
		)]
		public string IsOnSurfacePointId
		{
			get { return GetMyPointIds().ElementAt<string>(1); }
			// The id follows from PointIdSeed, so values assigned here are dropped.
			set { }
		}
		[Param("IsBelowSurface Point Id",
			ParamAttribute.ParamTypeEnum.PointId,
			true,
			Category = "_Identity"
		)]
		public string IsBelowSurfacePointId
		{
			get { return GetMyPointIds().ElementAt<string>(2); }
			set { }
		}
		[Param("IsNotOnSurface Point Id",
			ParamAttribute.ParamTypeEnum.PointId,
			true,
			Category = "_Identity"
		)]
		public string IsNotOnSurfacePointId
		{
			// GetTruePathId and GetGeometry use the last id in the list as the does-not-project
			// outcome.
			get { return GetMyPointIds().ElementAt<string>(3); }
			set { }
		}
		[Param("LayoutVerticalSeparation",
			ParamAttribute.ParamTypeEnum.LayoutDistance, false,
			Category = "Layout Geometry"
		)]
		public string LayoutVerticalSeparation
		{
			get;
			set;
		}
		[Param("LayoutHorizontalSeparation",
			ParamAttribute.ParamTypeEnum.LayoutDistance,
			false,
			Category = "Layout Geometry"
		)]
		public string LayoutHorizontalSeparation
		{
			get;
			set;
		}

		[Param("Layout Mode Default Path Index",
		   ParamAttribute.ParamTypeEnum.IntegerLiteral,
		   false,
		   Category = "Layout Geometry"
	   )]
		public string LayoutModeDefaultPathIndex
		{
			get;
			set;
		}
		[Param("Virtual Point Elevation",
			ParamAttribute.ParamTypeEnum.Elevation,
			false,
			Category = "Geometry"
		)]
		public string Elev
		{
			get;
			set;
		}
		[Param("Virtual Point Elevation Target Parameter Name",
			ParamAttribute.ParamTypeEnum.ElevationTarget,
			false,
			Category = "Target Parameters"
		)]
		public string ElevationTarget
		{
			get;
			set;
		}
		[Param("Virtual Point Offset",
			ParamAttribute.ParamTypeEnum.Distance,
			false,
			Category = "Geometry"
		)]
		public string Offset
		{
			get;
			set;
		}
		[Param("Virtual Point Offset Target Parameter Name",
			ParamAttribute.ParamTypeEnum.OffsetTarget,
			false,
			Category = "Target Parameters"
		)]
		public string OffsetTarget
		{
			get;
			set;
		}
		[Param("Target Surface Parameter Name",
			ParamAttribute.ParamTypeEnum.TargetSurface,
			false,
			Category = "Target Parameters"
		)]
		public string TargetSurface
		{
			get;
			set;
		}
		[Param("Calculated Delta Elevation Variable Name",
			ParamAttribute.ParamTypeEnum.VarName,
			Category = "Postback Result Targets")]
		public string VariableName
		{
			get;
			set;
		}
		[Param("Calculated Delta Elevation Target Parameter Name",
			ParamAttribute.ParamTypeEnum.ParamName,
			Category = "Postback Result Targets")]
		public string ParamName
		{
			get;
			set;
		}
		/// <summary>
		/// Optional limit: when it resolves to a number, a difference at or beyond its absolute
		/// value goes to the last id instead of the above id.
		/// </summary>
		[Param("Max Delta Distance above Surface",
			ParamAttribute.ParamTypeEnum.DeltaElevation,
			false,
			Category = "Geometry"
		)]
		public string MaxDistAbove
		{
			get;
			set;
		}
		[Param("Max Delta Distance Below Surface",
			ParamAttribute.ParamTypeEnum.DeltaElevation,
			false,
			Category = "Geometry"
		)]
		public string MaxDistBelow
		{
			get;
			set;
		}
		protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
		{
			return GeometryTypeCodeEnum.CompareVirtualPointToSurface;
		}
		/// <summary>
		/// Own errors come first, then base errors; a blank surface name and one containing the
		/// \\MOD[ text (checked upper-cased) are each reported.
		/// </summary>
		public override IEnumerable<string> FindErrors()
		{
			List<string> Results = new List<string>();
			IEnumerable<string> BaseErrs = base.FindErrors();
			if (TargetSurface.Trim() == string.Empty)
			{
				Results.Add(Properties.Resources.RequiredTargetSurfaceNotSpecified);
			}
			if (TargetSurface.Trim().ToUpper().Contains(@"\\MOD["))
			{
				Results.Add(Properties.Resources.TargetSurfaceNoModifier);
			}
			if (BaseErrs != null && BaseErrs.Count() > 0)
			{
				Results.AddRange(BaseErrs);
			}
			return Results;
		}
		public override bool IsGetGeometryImplemented()
		{
			return true;
		}
		/// <summary>
		/// Returns the point id of the outcome (not a list index) by resolving offset and
		/// elevation, sampling the surface at that offset and classifying the signed difference.
		/// </summary>
		private int GetTruePathId(ISaPointBase Origin, SubassemblyRuntimeUtilities SaRtUtils)
		{
			
			int ret = -1;
			double side = SaRtUtils.GetSide()();
			double OffsetVal = double.NaN;
			// The literal offset is resolved, then scaled by the side factor from GetSide.
			ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.Offset, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out OffsetVal);
			OffsetVal = OffsetVal * side;
			// A non-empty target value overrides the literal offset unless it is the text of NaN,
			// and it is scaled by side too.
			string ApplyToOffset = SaRtUtils.GetParamValue()(this.OffsetTarget, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side);
			if (ApplyToOffset != string.Empty)
			{
				if(ApplyToOffset        != double.NaN.ToString())
				{
					ConversionUtils.TryParseDouble(ApplyToOffset, out OffsetVal);
					OffsetVal = OffsetVal * side;
				}

			}

			double ElevVal = double.NaN;
			ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.Elev, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out ElevVal);
			// The elevation override works the same way but without side scaling.
			string ApplyToElev = SaRtUtils.GetParamValue()(this.ElevationTarget, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side);
			if (ApplyToElev != string.Empty)
			{
				if (ApplyToElev != double.NaN.ToString())
				{
					ConversionUtils.TryParseDouble(ApplyToElev, out ElevVal);
				}
			}
			// A NaN elevation means the offset does not project onto the surface, which selects
			// the last id.
			double el = SaRtUtils.GetElevationOnSurface()(TargetSurface, OffsetVal);
			if(!double.IsNaN(el))
			{
				// Example: virtual elevation 10.5 over surface 10.0 gives delta 0.5; with
				// MaxDistAbove resolving to 0.3, 0.5 is not below 0.3, so the last id wins, while
				// an unresolved limit (NaN) picks id 0.
				double delta = ElevVal - el;
				if (delta > 0)
				{
					double distToCheck = double.NaN;
					if (MaxDistAbove != string.Empty)
					{
						string ApplyToMaxDist = SaRtUtils.GetParamValue()(MaxDistAbove, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side);
						double distToCheckTemp = double.NaN;
						if (ConversionUtils.TryParseDouble(ApplyToMaxDist, out distToCheckTemp) && !double.IsNaN(distToCheckTemp))
						{
							distToCheck = Math.Abs(distToCheckTemp);
						}
					}
						ret = double.IsNaN(distToCheck) || delta < distToCheck ? int.Parse(GetMyPointIds().ElementAt<string>(0)) : int.Parse(GetMyPointIds().Last<string>());
				}
				else if (delta == 0)
				{
					// Only an exact zero difference counts as on the surface; no tolerance
					// applies.
					ret = int.Parse(GetMyPointIds().ElementAt<string>(1));
				}
				else
				{
					double distToCheck = double.NaN;
					if (MaxDistBelow != string.Empty)
					{
						string ApplyToMaxDist = SaRtUtils.GetParamValue()(MaxDistBelow, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side);
						double distToCheckTemp = 0;
						if (ConversionUtils.TryParseDouble(ApplyToMaxDist, out distToCheckTemp) && !double.IsNaN(distToCheckTemp))
						{
							distToCheck = Math.Abs(distToCheckTemp);
						}
					}

					// Below uses the absolute difference: delta -0.2 against MaxDistBelow 0.5
					// picks id 2.
					ret = double.IsNaN(distToCheck) || Math.Abs(delta) < distToCheck ? int.Parse(GetMyPointIds().ElementAt<string>(2)) : int.Parse(GetMyPointIds().Last<string>());
				}
				// The signed difference, positive above the surface, is posted only when the
				// surface was sampled.
				SaRtUtils.SetVariableValue()(VariableName, delta, this.GetParentSubassembly());
				SaRtUtils.SetParamValue()(ParamName, delta, this.GetParentSubassembly());
			}
			else
			{
				ret = int.Parse(GetMyPointIds().Last<string>());
			}
			return ret;
		}
		public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
		{
			double side = SaRtUtils.GetSide()();
			bool RefPtValid = false;
			ISaPointBase RefPoint = SaRtUtils.GetRefPoint()(this.RefPoint, out RefPtValid);
			List<ISaPointBase> pts = new List<ISaPointBase>();
			List<ISaLinkBase> links = null;
			Shapes = null;
			double VerticalSeparation = 0;
			double HorizontalSeparation = 0;
			int osPathId = -1;
			// Three helper points exist only for the layout diagram; each is virtual, deferred and
			// has id -1.
			SaPointBase visualChecker_Iao = new SaPointBase();
			SaPointBase visualChecker_SurfaceAbove = new SaPointBase();
			SaPointBase visualChecker_SurfaceBelow = new SaPointBase();
			visualChecker_Iao.GeometryId = this.GeometryId;
			visualChecker_Iao.SetGeom(this);
			visualChecker_Iao.IsVirtual = true;
			visualChecker_Iao.IsDeferred = true;
			visualChecker_Iao.Id = -1;
			visualChecker_SurfaceAbove.GeometryId = this.GeometryId;
			visualChecker_SurfaceAbove.SetGeom(this);
			visualChecker_SurfaceAbove.IsVirtual = true;
			visualChecker_SurfaceAbove.IsDeferred = true;
			visualChecker_SurfaceAbove.Id = -1;
			visualChecker_SurfaceBelow.GeometryId = this.GeometryId;
			visualChecker_SurfaceBelow.SetGeom(this);
			visualChecker_SurfaceBelow.IsVirtual = true;
			visualChecker_SurfaceBelow.IsDeferred = true;
			visualChecker_SurfaceBelow.Id = -1;

			double OSPointElev = 0;
			double elev = RefPoint.Elevation;
			double offset = RefPoint.Offset;

			bool isSaS = SaRtUtils.GetHostIsSaS()();


			if (Mode == SaMode.LayoutMode)
			{
				// In a SaS host, a reference point that actually exists for calculation is enough
				// even if not valid.
				if ((isSaS && RefPoint.ActualExistsForCalcInSaS()) || RefPtValid)
				{
					// CollapseConditionals stacks every part on the reference point by zeroing
					// both separations.
					if (!this.GetParentSubassembly().CollapseConditionals)
					{
						ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutVerticalSeparation, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out VerticalSeparation);
						ConversionUtils.TryParseDouble(SaRtUtils.GetParamValue()(this.LayoutHorizontalSeparation, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out HorizontalSeparation);
						HorizontalSeparation = HorizontalSeparation * SaRtUtils.GetSide()();
					}
					else
					{
						VerticalSeparation = 0;
						HorizontalSeparation = 0;
						
					}
					// Worked layout: V=1 and H=2 give OSPointElev 3; branch points sit at offset+2
					// with elevations ref+1.5, +0.5, -0.5 and -1.5, and the helper bar runs at
					// offset+1 from ref-1.5 to ref+1.5.
					OSPointElev = 3 * VerticalSeparation;
					elev = RefPoint.Elevation + OSPointElev / 2;
					offset = RefPoint.Offset + HorizontalSeparation;
					visualChecker_Iao.FromPoint(RefPoint.ToPoint() + new Vector(HorizontalSeparation / 2, 0));
					visualChecker_SurfaceAbove.FromPoint(RefPoint.ToPoint() + new Vector(HorizontalSeparation / 2, OSPointElev / 2));
					visualChecker_SurfaceBelow.FromPoint(RefPoint.ToPoint() + new Vector(HorizontalSeparation / 2, -OSPointElev / 2));

					// Links are created only in this branch; elsewhere Links stays null and the
					// per-branch links are skipped.
					links = new List<ISaLinkBase>();
					SaLinkBase link = new SaLinkBase();
					link.GeometryId = this.GeometryId;
					link.Id = -1;
					link.P0 = RefPoint;
					link.P1 = visualChecker_Iao;
					link.LinkType = LinkTypeEnum.Conditional;
					links.Add(link);
					link = null;
					link = new SaLinkBase();
					link.GeometryId = this.GeometryId;
					link.Id = -1;
					link.P0 = visualChecker_SurfaceBelow;
					link.P1 = visualChecker_SurfaceAbove;
					link.LinkType = LinkTypeEnum.Conditional;
					links.Add(link);
					pts.Add(visualChecker_Iao);
					pts.Add(visualChecker_SurfaceAbove);
					pts.Add(visualChecker_SurfaceBelow);
					osPathId = -1;
					// The parameter is 1-based: 2 becomes 1, the on-surface outcome; 0 and text
					// that is not an integer both end as -1, so every branch exists.
					if (int.TryParse(SaRtUtils.GetParamValue()(this.LayoutModeDefaultPathIndex, this.GetParentSubassembly(), SaRtUtils.GetPoint(), int.Parse(this.RefPoint), side), out osPathId))
					{
						osPathId--;
					}
					else
					{
						osPathId = -1;
					}
					_TruePathIdx = osPathId;
				}
			}
			else
			{
				VerticalSeparation = 0;
				HorizontalSeparation = 0;
				if (RefPtValid)
				{
					// At runtime the chosen outcome is a point id rather than an index.
					osPathId = GetTruePathId(RefPoint, SaRtUtils);
					_TruePathIdx = osPathId;
				}
			}
			if (!RefPtValid)
			{
				// An invalid reference point forces 0, so only the first label is starred.
				_TruePathIdx = 0;
			}
			List<string> PtIds = this.GetMyPointIds();
			// Exactly four outcome points are emitted, read from positions 0–3 of the id list.
			for (int i = 0; i < 4; i++)
			{
				// Compared by text with the last id; that point is typed OffsetSensor2D_At and the
				// others OffsetSensor2D_Default.
				bool isLast = PtIds.ElementAt<string>(i) == PtIds.Last<string>();
				SaPointBase pt = new SaPointBase();
				pt.GeometryId = this.GeometryId;
				pt.SetGeom(this);
				pt.IsVirtual = true;
				pt.Id = int.Parse(PtIds.ElementAt<string>(i));
				if (Mode == SaMode.LayoutMode)
				{
					pt.FromPoint(new Point(offset, elev - (i * VerticalSeparation)));
					
					// In a SaS host every branch point exists; otherwise a valid reference point
					// is needed, plus the default path or no default at all.
					pt.Exists = (
						isSaS ||  ( RefPtValid && (osPathId < 0 || i == osPathId))
					);
					pt.SetActualExistsForCalcInSaS(((RefPtValid || (isSaS && RefPoint.ActualExistsForCalcInSaS())) && (osPathId < 0 || i == osPathId)));
					// Each branch point gets a deferred helper on the vertical bar at its own
					// elevation, linked to it when links were created.
					SaPointBase ISPt = new SaPointBase();
					ISPt.FromPoint(new Point(visualChecker_Iao.Offset, pt.Elevation));
					ISPt.Id = -1;
					ISPt.GeometryId = this.GeometryId;
					ISPt.SetGeom(this);
					ISPt.IsVirtual = true;
					ISPt.IsDeferred = true;
					pts.Add(ISPt);
					if (links != null)
					{
						SaLinkBase link = new SaLinkBase();
						link.GeometryId = this.GeometryId;
						link.Id = -1;
						link.P0 = ISPt;
						link.P1 = pt;
						link.LinkType = LinkTypeEnum.Conditional;
						links.Add(link);
					}
				}
				else
				{
					// At runtime all four points sit on the reference point; only existence tells
					// the outcomes apart.
					pt.FromPoint(RefPoint.ToPoint());
					if (RefPtValid)
					{
						// Matches by id against GetTruePathId's result; a negative result falls
						// back to the last point.
						if(!(int.Parse(PtIds[i]) == osPathId || (osPathId < 0 && isLast)))
						{
							pt.Exists = false;
						}
						else
						{
							pt.Exists = true;
						}
					}
					else
					{
						pt.Exists = false;
					}
				}
				pt.PointType = isLast ? PointTypeEnum.OffsetSensor2D_At : PointTypeEnum.OffsetSensor2D_Default;
				pts.Add(pt);
			}
			Points = pts;
			Links = links;
			return true;
		}

		/// <summary>
		/// Gets a list of the Ids of all DtmPoints returned by the GetGeometry method as a string.
		/// </summary>
		public override List<string> GetMyPointIds()
		{
			// The four ids PointIdSeed+0 to PointIdSeed+3 are appended after any ids from the base
			// class.
			List<string> Results = base.GetMyPointIds();
			for (int i = 0; i < 4; i++)
			{
				Results.Add((this.PointIdSeed + i).ToString());
			}
			
			return Results;
		}
		[Param("SeedPointId",
			ParamAttribute.ParamTypeEnum.Ignore
			)]
		public int PointIdSeed { get; set; }
		/// <summary>
		/// Enables the automatic recalculation of specific PointIds based on changes
		/// made by other methods in the process of applying parameter changes.  
		/// </summary>
		public override void SetMyPointIds(int seed)
		{
			this.PointIdSeed = seed;
			base.SetMyPointIds(seed);
		}
		public override void OffsetPointIds(int Offset, int StartAt)
		{
			// Only seeds at or after StartAt move: seed 100 with Offset 4 and StartAt 50 becomes
			// 104, while StartAt 150 leaves it at 100.
			if (this.PointIdSeed >= StartAt)
			{
				this.PointIdSeed += Offset;
				base.OffsetPointIds(Offset, StartAt);
				base.SetMyPointIds(this.PointIdSeed);
			}
		}
		public override bool UseGetLabelText()
		{
			return true;
		}
		public override string GetPointLabelText(string Id, GetPointCodesDelegate GetPointCodesMethod)
		{
			string ret = String.Empty;
			// Ids that are not in this geometry's list get an empty label.
			int idx = this.GetMyPointIds().IndexOf(Id);
			if (idx >= 0)
			{
				StringBuilder sb = new StringBuilder();
				// Example: id 10001 at index 1 with _TruePathIdx -1 yields "*(10001) IsOnSurface".
				if (this._TruePathIdx == -1 || this._TruePathIdx == idx)
				{
					sb = sb.Append("*");
				}
				sb = sb.Append("(" + Id + ")");
				string label = MyTestCaseLabels.ElementAt<string>(idx);
				if (label.Trim() != String.Empty)
				{
					sb = sb.Append(" " + label);
				}
				ret = sb.ToString();
				sb.Length = 0;
				sb = null;
			}
			return ret;
		}
	}
}
