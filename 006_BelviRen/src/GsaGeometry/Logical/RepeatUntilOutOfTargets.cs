/*
 * Repeat geometry that continues while an indexed target keeps yielding usable values. Each pass
 * reads CriticalTarget at index uj and continues only on a value that is non-empty, not NaN, and
 * not stuck repeating. SameValCount and lastval carry state from pass to pass within one run and
 * are reset when uj is 0. CheckCondition therefore relies on being called in pass order starting
 * from 0. The layout iteration count is resolved separately by GetLayoutNumIterations.
 */
namespace BelviRen.GsaGeometry.Logical {
	using System;
	using System.Windows;

	using BelviRen.Autodesk.Civil.Runtime;
	using BelviRen.Enumerations;
	using BelviRen.GsaGeometry.Logical;
	using BelviRen.GsaGeometry.Points_Math;
	using BelviRen.SaGeometryBase;

	using SybeTraAppUtils.Conversion;

	using static BelviRen.GsaGeometry.GsaGeometryHelper;

	[Serializable]
	[MinimumFeatureSet( FeatureSetEnum.ProfessionalEdition )]
	[GeometryTypeCode( GeometryTypeCodeEnum.RepeatUntilOutOfTargets )]
	public class RepeatUntilOutOfTargets : GsaGeometry.Logical.RepeaterBase {

		/// <summary>
		/// Number of consecutive passes whose trimmed value equalled the previous pass's value.
		/// </summary>
		private int SameValCount;
		private string lastval = string.Empty;

		public RepeatUntilOutOfTargets()
			: base() {
			this.CriticalTarget = string.Empty;
			this.LayoutNumIterations = "1";

		}

		protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() {
			return GeometryTypeCodeEnum.RepeatUntilOutOfTargets;
		}

		[Param( "CriticalTarget", ParamAttribute.ParamTypeEnum.AnyMultiTarget )]
		public string CriticalTarget { get; set; }

		protected override bool CheckCondition( SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils ) {

			var rVal = false;

			if ( this.uj == 0 ) {
				this.lastval = string.Empty;
				this.SameValCount = 0;
			}

			try {

				var ctrLabelTarget = this.CriticalTarget;

				// A target that already ends in ] is read as given; otherwise the pass index is
				// appended, so "Offsets" at uj 2 becomes "Offsets[2]".
				if ( ctrLabelTarget.EndsWith( "]" ) == false ) {
					ctrLabelTarget = ctrLabelTarget + string.Format( "[{0}]", this.uj.ToString() );
				}

				var strVal = SaRtUtils.GetParamValue()( ctrLabelTarget, GetParentSubassembly(), this.AlternateGetPointMethod, int.MaxValue, SaRtUtils.GetSide()() );


				strVal = strVal.Trim();

				if ( strVal == this.lastval ) {
					this.SameValCount++;
				} else {
					this.SameValCount = 0;
				}

				// Fails on the 101st identical value in a row, when the count exceeds 99. With an
				// explicitly indexed target it fails on the first repeat, because then every pass
				// reads the same label.
				bool badResult = (this.SameValCount > 99 || (strVal == this.lastval && CriticalTarget.EndsWith("]"))); 
				this.lastval = strVal;
				// NaN is detected by comparing against the string form that double.NaN.ToString()
				// produces.
				rVal = (badResult == false && (strVal != string.Empty && strVal != double.NaN.ToString()));

			} catch ( Exception ) {
				// Any exception while resolving the target ends the loop instead of propagating.
				rVal = false;
			}

			return rVal;
		}

		protected override string GetLabelPrefix() {
			return string.Format( "Repeat Until (OutOfTargets):" );
		}

		
		[Param( "Layout Iterations", false, false, false, false, new ParamDataTypeEnum[] { ParamDataTypeEnum.IntNonNegativeNonZero }, null, Category = "Layout Geometry" )]
		public string LayoutNumIterations { get; set; }

		/// <summary>
		/// LayoutNumIterations is resolved as a parameter expression before parsing; a result that
		/// does not parse as an int yields 0.
		/// </summary>
		protected override int GetLayoutNumIterations( SubassemblyRuntimeUtilities SaRtUtils, int refPtId ) {

			var s = SaRtUtils.GetParamValue()( this.LayoutNumIterations, this.GetParentSubassembly(), SaRtUtils.GetPoint(), refPtId, SaRtUtils.GetSide()() );

			int Result = 0;

			if ( int.TryParse( s, out Result ) ) {
				return Result;
			}

			return 0;

		}

	}
}
