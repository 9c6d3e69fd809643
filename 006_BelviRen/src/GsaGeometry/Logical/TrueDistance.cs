/*
 * Two flow geometries measure between a start point (RefPoint) and an end point and post the
 * result to a named variable and parameter: one posts the straight-line distance, the other the
 * rise over run. Each does its calculation first in GetGeometry, gated by mode, the
 * ApplyInLayoutMode flag, point validity and, in a SaS host, whether the points actually exist for
 * calculation. They then let SingleVirtualPointFlowBase build the points and retag its virtual
 * points as Flow_ModifyVariable. Validation needs at least one output name, and the label text
 * shows both ids and the target variable.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using BelviRen.SaGeometryBase;
using BelviRen.GsaGeometry;
using BelviRen.Enumerations;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
namespace BelviRen.GsaGeometry.Logical
{
	/// <summary>
	/// Defines a CalculateDistanceBetweenPoints point for use in a subassemblies geometry.
	/// </summary>
	[Serializable()]
	[GeometryTypeCode(GeometryTypeCodeEnum.CalculateDistanceBetweenPoints)]
	[GeometrySubcategory("Calculations")]
	[MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
	public class CalculateDistanceBetweenPoints : BelviRen.GsaGeometry.Logical.SingleVirtualPointFlowBase
	{
		[Param("Target Variable Name",
			ParamAttribute.ParamTypeEnum.VarName,
			Category = "Postback Result Targets"
		)]
		public string VariableName
		{
			get;
			set;
		}
		[Param("Target Parameter Name",
			ParamAttribute.ParamTypeEnum.ParamName,
			Category = "Postback Result Targets"
		)]
		public string ParamName
		{
			get;
			set;
		}

		[Param("End Point Id", 
			ParamAttribute.ParamTypeEnum.PointId,
			false,
			Category = "_References"
		)]
		public string EndPointId
		{
			get;
			set;
		}

		/// <summary>
		/// Yes/No text; any value starting with y or Y enables the calculation in layout mode.
		/// </summary>
		[Param("Apply In LayoutMode",
			ParamAttribute.ParamTypeEnum.BoolYesNo
		)]
		public string ApplyInLayoutMode
		{
			get;
			set;
		}

		public CalculateDistanceBetweenPoints()
			: base()
		{
			this.VariableName = String.Empty;
			this.EndPointId = "-1";
			this.ApplyInLayoutMode = "Yes";
			this.ParamName = string.Empty;
		}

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

		public override IEnumerable<string> FindErrors()
		{
			List<string> Results = new List<string>();
			IEnumerable<string> BaseErrs = base.FindErrors();
			// The result needs a destination, so at least one of the two names must be non-blank;
			// own errors come before base errors.
			if (VariableName.Trim() == string.Empty && ParamName.Trim() == string.Empty)
			{
				Results.Add(Properties.Resources.TargetVariableOrParamNameNotSpecified);
			}
			if (BaseErrs != null && BaseErrs.Count() > 0)
			{
				Results.AddRange(BaseErrs);
			}
			return Results;
		}
		/// <summary>
		/// Only RefPoint is renamed, shown as Start Point Id; every other property returns false.
		/// </summary>
		public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
		{
			NewDisplayName = string.Empty;
			if(propertyName == "RefPoint")
			{
				NewDisplayName = "Start Point Id";
			}
			return NewDisplayName != string.Empty;
		}
		/// <summary>
		/// Declared virtual here rather than overriding; it lists the start id, then the end id.
		/// </summary>
		public virtual IEnumerable<string> GetMyRefPointIds()
		{
			return new string[] { this.RefPoint, this.EndPointId };
		}
		public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
		{
			bool startPointValid = false;
			ISaPointBase actualPt0 = SaRtUtils.GetRefPoint()(this.RefPoint, out startPointValid);
			bool endPointValid = false;
			ISaPointBase actualPt1 = SaRtUtils.GetRefPoint()(this.EndPointId, out endPointValid);
			// Outside layout mode this gate always passes; in layout mode it needs
			// ApplyInLayoutMode starting with y and, in a SaS host, a start point that actually
			// exists for calculation.
			if (Mode != SaMode.LayoutMode || (this.ApplyInLayoutMode.ToLower().StartsWith("y") && (!SaRtUtils.GetHostIsSaS()() || actualPt0.ActualExistsForCalcInSaS())))
			{
				if(startPointValid)
				{
					if (endPointValid)
					{
						// In a SaS host the end point must also exist for calculation, or nothing
						// is posted.
						if (!SaRtUtils.GetHostIsSaS()() || actualPt1.ActualExistsForCalcInSaS())
						{
							// Euclidean length: start (0,0) to end (3,4) posts 5. Both setters
							// receive the value, and a blank name is passed as it is.
							Vector Dist = actualPt1.ToPoint() - actualPt0.ToPoint();
							SaRtUtils.SetVariableValue()(this.VariableName, Dist.Length, this.GetParentSubassembly());
							SaRtUtils.SetParamValue()(this.ParamName, Dist.Length, this.GetParentSubassembly());
						}
					}
				}

			}
			// The base builds the points whether or not a value was posted.
			bool baseRes = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
			if (Points != null && Points.Count() > 0)
			{
				foreach (ISaPointBase pt in Points)
				{
					// Only virtual points are retagged as Flow_ModifyVariable; other points keep
					// their type.
					if(pt.IsVirtual)
					{
						pt.PointType = BelviRen.SaGeometryBase.PointTypeEnum.Flow_ModifyVariable;
					}
				}
			}
			return baseRes;
		}
		public override bool IsGetGeometryImplemented()
		{
			return true;
		}
		protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
		{
			return GeometryTypeCodeEnum.CalculateDistanceBetweenPoints;
		}
		public override bool UseGetLabelText()
		{
			return true;
		}
		public override string GetNonGeometryLabelText()
		{
			// Example: RefPoint 3, EndPointId 7 and VariableName Width give CalcDist(pt 3, pt
			// 7)=>Width; ParamName is not shown.
			return string.Format("CalcDist(pt {0}, pt {1})=>{2}", this.RefPoint, this.EndPointId, this.VariableName);
		}
	}
	/// <summary>
	/// Defines a CalculateSlopeBetweenPoints point for use in a subassemblies geometry.
	/// </summary>
	[Serializable()]
	[GeometryTypeCode(GeometryTypeCodeEnum.CalculateSlopeBetweenPoints)]
	[MinimumFeatureSet(FeatureSetEnum.StandardEdition)]
	[GeometrySubcategory("Calculations")]
	public class CalculateSlopeBetweenPoints : BelviRen.GsaGeometry.Logical.SingleVirtualPointFlowBase
	{
		[Param("Target Variable Name",
			ParamAttribute.ParamTypeEnum.VarName,
			Category = "Postback Result Targets"
		)]
		public string VariableName
		{
			get;
			set;
		}

		[Param("Target Parameter Name",
			ParamAttribute.ParamTypeEnum.ParamName,
			Category = "Postback Result Targets"
		)]
		public string ParamName
		{
			get;
			set;
		}

		[Param("End Point Id",
			ParamAttribute.ParamTypeEnum.PointId,
			false,
			Category = "_References"
		)]
		public string EndPointId
		{
			get;
			set;
		}

		[Param("Apply In LayoutMode",
			ParamAttribute.ParamTypeEnum.BoolYesNo
		)]
		public string ApplyInLayoutMode
		{
			get;
			set;
		}

		/// <summary>
		/// Yes/No text; a y-prefixed value multiplies the slope by the side factor from GetSide.
		/// </summary>
		[Param("Apply Side",
			ParamAttribute.ParamTypeEnum.BoolYesNo
		)]
		public string ApplySide
		{
			get;
			set;
		}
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

		public CalculateSlopeBetweenPoints()
			: base()
		{
			this.VariableName = String.Empty;
			this.EndPointId = "-1";
			this.ApplyInLayoutMode = "Yes";
			this.ApplySide = "Yes";
			this.ParamName = string.Empty;
		}
		public override IEnumerable<string> FindErrors()
		{
			List<string> Results = new List<string>();
			IEnumerable<string> BaseErrs = base.FindErrors();
			if (VariableName.Trim() == string.Empty && ParamName.Trim() == string.Empty)
			{
				Results.Add(Properties.Resources.TargetVariableOrParamNameNotSpecified);
			}
			if (BaseErrs != null && BaseErrs.Count() > 0)
			{
				Results.AddRange(BaseErrs);
			}
			return Results;
		}
		public override bool GetPropertyDisplayNameOverride(string propertyName, out string NewDisplayName)
		{
			NewDisplayName = string.Empty;
			if (propertyName == "RefPoint")
			{
				NewDisplayName = "Start Point Id";
			}
			return NewDisplayName != string.Empty;
		}
		public virtual IEnumerable<string> GetMyRefPointIds()
		{
			return new string[] { this.RefPoint, this.EndPointId };
		}
		public override bool GetGeometry(SaMode Mode, GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
		{
			bool startPointValid = false;
			ISaPointBase actualPt0 = SaRtUtils.GetRefPoint()(this.RefPoint, out startPointValid);
			bool endPointValid = false;
			ISaPointBase actualPt1 = SaRtUtils.GetRefPoint()(this.EndPointId, out endPointValid);
			// Same gate as the distance calculation: layout mode needs the flag and, in a SaS
			// host, existing points.
			if (Mode != SaMode.LayoutMode || (this.ApplyInLayoutMode.ToLower().StartsWith("y") && (!SaRtUtils.GetHostIsSaS()() || actualPt0.ActualExistsForCalcInSaS())))
			{
				if (startPointValid)
				{
					if (endPointValid)
					{
						if (!SaRtUtils.GetHostIsSaS()() || actualPt1.ActualExistsForCalcInSaS())
						{
							Vector Dist = actualPt1.ToPoint() - actualPt0.ToPoint();
							// Rise over run: (0,0) to (4,-1) gives -0.25. A zero run, including
							// coincident points, gives float.MaxValue instead of a division.
							double delta = Dist.X == 0 ? float.MaxValue : Dist.Y / Dist.X;
							if (this.ApplySide.ToLower().StartsWith("y"))
							{
								// The side factor scales the slope, so a factor of -1 flips its
								// sign, float.MaxValue included.
								delta *= SaRtUtils.GetSide()();
							}
							SaRtUtils.SetVariableValue()(this.VariableName, delta, this.GetParentSubassembly());
							SaRtUtils.SetParamValue()(this.ParamName, delta, this.GetParentSubassembly());
						}
					}
				}

			}
			bool baseRes = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);
			if (Points != null && Points.Count() > 0)
			{
				foreach (ISaPointBase pt in Points)
				{
					if (pt.IsVirtual)
					{
						pt.PointType = BelviRen.SaGeometryBase.PointTypeEnum.Flow_ModifyVariable;
					}
				}
			}
			return baseRes;
		}

		public override bool IsGetGeometryImplemented()
		{
			return true;
		}
		protected override GeometryTypeCodeEnum GetMyGeometryTypeCode()
		{
			return GeometryTypeCodeEnum.CalculateSlopeBetweenPoints;
		}
		public override bool UseGetLabelText()
		{
			return true;
		}
		public override string GetNonGeometryLabelText()
		{
			// Same label form as the distance, with CalcSlope: for example CalcSlope(pt 3, pt
			// 7)=>Grade.
			return string.Format("CalcSlope(pt {0}, pt {1})=>{2}", this.RefPoint, this.EndPointId, this.VariableName);
		}
	}
}
