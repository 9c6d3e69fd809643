/*
 * Geometry holding an RpnStack, which is read and replaced as a whole.
 */
using BelviRen.RpnCalc;

namespace BelviRen.GsaGeometry
{
	public interface IHasRPNStack
	{
		RpnStack GetRpnStack();
		void SetRpnStack(RpnStack stack);
	}
}
