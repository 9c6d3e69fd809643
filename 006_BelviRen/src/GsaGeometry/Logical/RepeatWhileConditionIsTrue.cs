/*
 * Repeat geometry whose loop continues while its single test case evaluates true. It supplies only
 * its type code, the check run before each pass, and its label prefix.
 */
namespace BelviRen.GsaGeometry.Logical {
	using System;

	using BelviRen.Autodesk.Civil.Runtime;
	using BelviRen.Enumerations;
	using BelviRen.GsaGeometry.Logical;
	using BelviRen.SaGeometryBase;

	using SybeTraAppUtils.Conversion;

	using static BelviRen.GsaGeometry.GsaGeometryHelper;

	[Serializable]
	[MinimumFeatureSet( FeatureSetEnum.StandardEdition )]
	[GeometryTypeCode( GeometryTypeCodeEnum.RepeatWhileConditionIsTrue )]
	public class RepeatWhileConditionIsTrue : GsaGeometry.RepeatWithConditionBase {

		public RepeatWhileConditionIsTrue() {
		}

		protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() {
			return GeometryTypeCodeEnum.RepeatWhileConditionIsTrue;
		}

		protected override bool CheckCondition( SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils ) {

			int MaxIt = 0;
			int.TryParse( LayoutNumIterations, out MaxIt );

			// In ConstructionFps the loop runs a fixed count parsed straight from the
			// LayoutNumIterations text. For example, "2" gives true for uj 0 and 1, and text that
			// does not parse leaves MaxIt at 0. In other modes the loop continues while
			// EvaluateCondition is true.
			var rVal = ((Mode == SaMode.ConstructionFps && this.uj < MaxIt) || (Mode != SaMode.ConstructionFps && base.EvaluateCondition( Mode, SaRtUtils )));
			return rVal;
		}

		protected override string GetLabelPrefix() {
			return string.Format( "Repeat While ({0}):", this.TestCase.Description );
		}

	}

}
