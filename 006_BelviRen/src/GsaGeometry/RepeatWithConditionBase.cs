/*
 * Abstract base for repeaters driven by user-defined test cases. The conditions are held as a list
 * of ComplexCondition, which starts with one test case containing one Condition. TestCase exposes
 * the first entry, and setting it replaces the whole list with that value. EvaluateCondition feeds
 * the list to the runtime evaluator. Subclasses combine it with the layout iteration count to
 * decide whether another pass runs.
 */
namespace BelviRen.GsaGeometry {
	using System;
	using System.Collections.Generic;
	using System.ComponentModel;
	using System.Linq;
	using System.Windows;

	using BelviRen.Autodesk.Civil.Runtime;
	using BelviRen.Enumerations;
	using BelviRen.GsaGeometry.Logical;
	using BelviRen.SaGeometryBase;

	using SybeTraAppUtils.Collections;
	using SybeTraAppUtils.Conversion;
	using static BelviRen.GsaGeometry.GsaGeometryHelper;

	using SybeTraUiAttributes.PropertyGrid;
	using System.Collections;

	[Serializable]
	public abstract class RepeatWithConditionBase
		: RepeaterBase
		, IHasUserDefinedTestCases
 {

		List<ComplexCondition> TestCasesSrc;

		#region ctor
		public RepeatWithConditionBase()
			: base() {

			// One test case, one condition per test case
			//
			ComplexCondition testCase = new ComplexCondition();
			testCase.Description = "Test Case";
			Condition newCond = new Condition();
			testCase.GetConditionsSource().Add( newCond );
			TestCasesSrc = new ComplexCondition[] { testCase }.ToList();

			this.LayoutNumIterations = "1";

		}
		#endregion


		protected override int GetLayoutNumIterations( SubassemblyRuntimeUtilities SaRtUtils, int refPtId ) {

			// LayoutNumIterations is resolved as a parameter expression before parsing; a result
			// that does not parse as an int yields 0.
			var s = SaRtUtils.GetParamValue()( this.LayoutNumIterations, this.GetParentSubassembly(), SaRtUtils.GetPoint(), refPtId, SaRtUtils.GetSide()() );

			int Result = 0;

			if ( int.TryParse( s, out Result ) ) {
				return Result;
			}

			return 0;

		}

		[Param( "Layout Iterations", false, false, false, false, new ParamDataTypeEnum[] { ParamDataTypeEnum.IntNonNegativeNonZero }, null, Category = "Layout Geometry" )]
		public string LayoutNumIterations { get; set; }


		#region Test Cases

		[Param( "Test Case", ParamAttribute.ParamTypeEnum.Condition, Category = "Logical Properties" )]
		[IgnoreAttribute]
		public ComplexCondition TestCase {
			get {
				// Requires a non-empty list. After SetTestCases with null or an empty sequence,
				// this indexer throws ArgumentOutOfRangeException.
				return this.TestCasesSrc[ 0 ];
			}
			set {
				this.TestCasesSrc.Clear();
				this.TestCasesSrc.Add( value );
			}
		}

		public List<ComplexCondition> GetTestCasesSrc() {
			// Returns the live list, so changes made by callers affect evaluation.
			return this.TestCasesSrc;
		}

		protected virtual bool EvaluateCondition( SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils ) {

			// ConstructionFps skips evaluation and uses 1. Otherwise any non-negative result from
			// EvalConditional counts as true, while -1 gives false.
			var t = (Mode == SaMode.ConstructionFps ? 1 : SaRtUtils.EvalConditional()( this.TestCasesSrc, this.AlternateGetRefPointMethod, int.Parse( this.RefPoint ) ));

			var Results = t >= 0;

			return Results;

		}

		protected virtual string GetConditionName() {
			var cond = (this.TestCase != null ? this.TestCase.Description : "NULL!");

			return cond;
		}

		public void SetTestCases( IEnumerable<ComplexCondition> testCases ) {

			// A null argument becomes an empty list; any other sequence is copied into a new list.
			if ( testCases != null )
				this.TestCasesSrc = testCases.ToList();
			else
				this.TestCasesSrc = new List<ComplexCondition>();

		}

		#endregion

	}
}
