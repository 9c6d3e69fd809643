/*
 * Geometry whose test cases are ComplexCondition values, returned as a list and set from any
 * sequence.
 */
using System.Collections.Generic;

namespace BelviRen.GsaGeometry
{
	public interface IHasUserDefinedTestCases
	{
		List<ComplexCondition> GetTestCasesSrc();
		void SetTestCases(IEnumerable<ComplexCondition> testCases);
	}
}
