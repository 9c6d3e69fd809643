/*
 * Decides a conditional branch from one user-defined test case, a ComplexCondition kept in a
 * private list. The constructor seeds that list with a single test case holding one default
 * Condition. The TestCase property reads and replaces that first entry, and SetTestCases feeds it
 * from a sequence. EvaluateCondition passes the whole list to the runtime's evaluator delegate
 * together with the reference point. The ApplyInLayoutMode Yes/No string drives the layout-mode
 * check inherited from ConditionalBase.
 */
namespace BelviRen.GsaGeometry.Logical
{
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using BelviRen.Enumerations;
using BelviRen.SaGeometryBase;
using BelviRen;
using System.Collections;
using System.Xml.Serialization;
using BelviRen.Autodesk.Civil.Runtime;
using System.Windows;
using static BelviRen.GsaGeometry.GsaGeometryHelper;
using SybeTraAppUtils.Conversion;

    [Serializable()]
    [GeometryTypeCode(GeometryTypeCodeEnum.Conditional)]
    [MinimumFeatureSet(FeatureSetEnum.BasicEdition)]
    public class Conditional : ConditionalBase, IHasUserDefinedTestCases
    {
        #region private members
        /// <summary>
        /// Backing list for the test cases; after any non-null TestCase assignment it holds exactly
        /// that one entry.
        /// </summary>
        private List<ComplexCondition> TestCasesSrc;
        #endregion

        #region constructor
        public Conditional()
        {
            // A new instance starts with one named test case containing one default condition, so
            // TestCase has an entry to return.
            ComplexCondition tc = new ComplexCondition();
            tc.Description = "Test Case";
            GsaGeometry.Condition c = new GsaGeometry.Condition();
            tc.GetConditionsSource().Add(c);

            TestCasesSrc = new ComplexCondition[]{tc}.ToList();

            // By default the condition is not applied in layout mode.
            this.ApplyInLayoutMode = "No";
        }
        #endregion
        #region overrides from ConditionalBase
        /// <summary>
        /// The check for whether to apply a condition in LayoutMode
        /// </summary>
        /// <returns>true if a condition should be applied</returns>
        protected override bool CheckConditionInLayoutMode()
        {
            // Only the first letter matters: "Yes" or "y" gives true, while "No" or an empty
            // string gives false.
            return ApplyInLayoutMode.ToLower().StartsWith("y");
        }
        #endregion        

        [Param("Apply In LayoutMode", ParamAttribute.ParamTypeEnum.BoolYesNo)]
        public string ApplyInLayoutMode { get; set; }


        #region public property
        [SybeTraUiAttributes.PropertyGrid.Ignore()]
        [Param("Test Case", ParamAttribute.ParamTypeEnum.Condition, Category="Logical Properties")]
        public BelviRen.GsaGeometry.ComplexCondition TestCase
        {
            set
            {
                // A null assignment is ignored and the current test case stays in place.
                if(value != null)
                {
                    TestCasesSrc.Clear();
                    TestCasesSrc.Add(value);
                }
            }
            get { return TestCasesSrc[0]; }
        }
        #endregion
        #region public methods
        public List<ComplexCondition>GetTestCasesSrc()
        {
            // Returns the live list, so changes the caller makes are seen by EvaluateCondition.
            return TestCasesSrc;
        }
        public void SetTestCases(IEnumerable<ComplexCondition>testCases)
        {
            // Only the first element is kept; a null or empty sequence leaves the current test
            // case unchanged.
            if(testCases != null && testCases.Count() > 0)
            {
                TestCase = testCases.First();
            }
        }
        #endregion
        #region protected overrides
        protected override GeometryTypeCodeEnum GetMyGeometryTypeCode() { return GeometryTypeCodeEnum.Conditional; }
        protected override bool EvaluateCondition(SaMode Mode, SubassemblyRuntimeUtilities SaRtUtils)
        {
            // RefPoint is parsed as an integer, so a non-numeric value throws. A result of 0 or
            // more counts as met: 0 gives true and -1 gives false.
            int j = SaRtUtils.EvalConditional().Invoke(TestCasesSrc, SaRtUtils.GetRefPoint(), int.Parse(this.RefPoint));
            return j >= 0;

        }
        protected override string GetConditionName()
        {
            if (TestCase != null)
            {
                return TestCase.Description;
            }
            else
            {
                return "NULL!";
            }
        }
        #endregion
    }
}
