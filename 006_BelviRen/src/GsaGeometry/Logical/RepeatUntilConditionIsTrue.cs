/*
 * Repeat geometry whose loop continues until its single test case evaluates true. It supplies only
 * its type code, the check run before each pass, and its label prefix.
 */
namespace BelviRen.GsaGeometry.Logical {
	using System;

	using BelviRen.Enumerations;
	using BelviRen.GsaGeometry.Logical;
	using BelviRen.SaGeometryBase;

	using SybeTraAppUtils.Conversion;

	using static BelviRen.GsaGeometry.GsaGeometryHelper;

	[Serializable]
	[GeometryTypeCode( GeometryTypeCodeEnum.RepeatUntilConditionIsTrue )]
	[MinimumFeatureSet( FeatureSetEnum.ProfessionalEdition )]
	public class RepeatUntilConditionIsTrue : GsaGeometry.RepeatWithConditionBase {

		public RepeatUntilConditionIsTrue() {
		}

		protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() {
			return GeometryTypeCodeEnum.RepeatUntilConditionIsTrue;
		}

		protected override bool CheckCondition( SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils ) {

			int MaxIt = 0;
			int.TryParse( LayoutNumIterations, out MaxIt );

			// In ConstructionFps the loop runs a fixed count parsed straight from the
			// LayoutNumIterations text. For example, "3" gives true for uj 0, 1 and 2 and false at
			// 3, and text that does not parse leaves MaxIt at 0, so no pass runs. In other modes
			// the loop continues while EvaluateCondition is false.
			var rVal = ((Mode == SaMode.ConstructionFps && this.uj < MaxIt) || (Mode != SaMode.ConstructionFps && !base.EvaluateCondition( Mode, SaRtUtils )));
			return rVal;
		}

		protected override string GetLabelPrefix() {
			return string.Format( "Repeat Until ({0}):", this.TestCase.Description );
		}

	}

}
