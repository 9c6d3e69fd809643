/*
 * Lists the input, output and target kinds a subassembly parameter can take. Adds one interface
 * for parameters holding an indexed set of target values, and one for targets found by a match
 * pattern.
 */
namespace BelviRen.Parameters
{
	public enum SaParamTypeEnum
	{
		Input,
		Output,
		Target,
		AutoTarget,
		MultiTarget,
		AutoMultiTarget,
	}

	/// <summary>
	/// .Base1 defines if multitargets are 1 or 0 based.
	/// </summary>
	public interface IMultiTargetParameter
	{
		int MaxTargets { get; set; }
		string TargetNamePrefix	{ get; set; }
		bool Base1 { get; set; }

		object GetRuntimeValueAtIndex(int index);
		void SetRuntimeValueAtIndex(int index, object value);

		int NonNullCount();
		int RawCount();
	}

	public interface IAutoTargetParameter
	{
		string TargetProperty { get; set; }
		string MatchPattern { get; set; }
	}
}
