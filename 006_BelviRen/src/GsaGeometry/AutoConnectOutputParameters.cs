/*
 * The three values an auto-connection can output: slope, depth and width.
 */
using BelviRen.Parameters;

namespace BelviRen.GsaGeometry
{
	public enum AutoConnectOutputParameters
	{
		Slope = 0,
		Depth = 1,
		Width = 2
	}
}
