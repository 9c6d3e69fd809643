/*
 * A component that names the subassembly it invokes.
 */
namespace BelviRen.GsaGeometry.Logical
{
	public interface IInvokeSubassemblyComponent
	{
		string SubassemblyName { get; set; }
	}
}
