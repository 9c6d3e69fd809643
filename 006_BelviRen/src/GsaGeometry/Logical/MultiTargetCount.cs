/*
 * Writes the number of filled entries of a named multi-target parameter into a variable. In
 * GetGeometry, when the reference-point lookup reports IsSide, it stores a value through
 * SetVariableValue: the fixed LayoutModeValue in layout mode, or the multi-target's non-null count
 * in other modes. It then lets the base class build its geometry and retypes each virtual point it
 * returns. FindErrors and the label text report the two names the step connects.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using SybeTraAppUtils.Conversion;
using BelviRen.Autodesk.Civil.Runtime;
using BelviRen.Enumerations;
using BelviRen.Helpers;
using BelviRen.Parameters;
using BelviRen.Properties;
using BelviRen.SaGeometryBase;

using static BelviRen.GsaGeometry.GsaGeometryHelper;

namespace BelviRen.GsaGeometry.Logical
{
	[Serializable()]
	[GeometrySubcategory("MultiTarget")]
	[GeometryTypeCode(GeometryTypeCodeEnum.MultiTargetCount)]
	[MinimumFeatureSet(FeatureSetEnum.ProfessionalEdition)]
	public class MultiTargetCount : SingleVirtualPointFlowBase
	{
		/// <summary>
		/// Both names start empty, so FindErrors reports them until they are set. LayoutModeValue
		/// defaults to "1", which is the count written in layout mode.
		/// </summary>
		public MultiTargetCount()
			: base()
		{
			MultiTargetParameterName = string.Empty;
			VariableName = string.Empty;
			LayoutModeValue = "1";
		}

		[Param("MultiTarget Parameter Name", ParamAttribute.ParamTypeEnum.AnyMultiTarget)]
		public string MultiTargetParameterName { get; set; }

		[Param("Variable Name", ParamAttribute.ParamTypeEnum.VarName, Category = "Postback Result Targets")]
		public string VariableName { get; set; }

		/// <summary>
		/// Private, and limited by its attribute to non-negative integers. GetGeometry passes it to
		/// int.Parse in layout mode in place of a counted value.
		/// </summary>
		[Param("LayoutMode Value", false, false, false, false, new ParamDataTypeEnum[] { ParamDataTypeEnum.IntNonNegative }, null, Category = "Misc")]
		private string LayoutModeValue { get; set; }

		protected override BelviRen.Enumerations.GeometryTypeCodeEnum GetMyGeometryTypeCode()
		{
			return BelviRen.Enumerations.GeometryTypeCodeEnum.MultiTargetCount;
		}

		/// <summary>
		/// This step's errors come before the base class's. Names are trimmed first, so a name made
		/// only of spaces counts as missing.
		/// </summary>
		public override IEnumerable<string> FindErrors()
		{
			List<string> Result = new List<string>();
			IEnumerable<string> Errors = base.FindErrors();
			if (VariableName.Trim() == string.Empty)
			{
				Result.Add(Resources.RequiredVariableNameNotSpecified);
			}
			if (MultiTargetParameterName.Trim() == string.Empty)
			{
				Result.Add(Resources.MultiTargetParameterNameNotSpecified);
			}
			if (Errors != null && Errors.Count() > 0)
			{
				Result.AddRange(Errors);
			}
			return Result;
		}

		public override bool GetGeometry(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils,
			out IEnumerable<ISaPointBase> Points, out IEnumerable<ISaLinkBase> Links, out IEnumerable<ISaShapeBase> Shapes)
		{
			bool IsSide = false;
			ISaPointBase RefPointPoint = SaRtUtils.GetRefPoint()(RefPoint, out IsSide);
			ParameterBase MultiTarget;

			if (IsSide)
			{
				// Outside layout mode the parameter is looked up by name. If it is missing or is
				// not a multi-target, no variable is written.
				switch (Mode)
				{
					case SaMode.Layout:
						SaRtUtils.SetVariableValue()(VariableName, int.Parse(LayoutModeValue), GetParentSubassembly());
						break;

					default:
						MultiTarget = GetParentSubassembly().ExternalParameters.GetParameter(this.MultiTargetParameterName);
						if (MultiTarget != null && MultiTarget.IsMultiTarget())
						{
							SaRtUtils.SetVariableValue()(VariableName, (MultiTarget as IMultiTargetParameter).NonNullCount(), GetParentSubassembly());
						}
						break;
				}
			}
			// The variable is written before the base geometry is built, and the base result is
			// returned unchanged.
			bool Result = base.GetGeometry(Mode, SaRtUtils, out Points, out Links, out Shapes);

			// Every virtual point the base returned is marked Flow_ModifyVariable in place.
			if (Points != null && Points.Count() > 0)
			{
				foreach (ISaPointBase Point in Points)
				{
					if (Point.IsVirtual)
					{
						Point.PointType = PointTypeEnum.Flow_ModifyVariable;
					}
				}
			}
			return Result;
		}

		public override bool IsGetGeometryImplemented()
		{
			return true;
		}

		public override bool UseGetLabelText()
		{
			return true;
		}

		public override string GetNonGeometryLabelText()
		{
			// Example: parameter "Widths" and variable "N" give the label "Count(Widths) => N".
			return string.Format("Count({0}) => {1}", MultiTargetParameterName, VariableName);
		}
	}
}
