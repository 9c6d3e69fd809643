/*
 * Plain data holder for track width, applied cant, pivot name and each rail's elevation
 * difference.
 */
namespace BelviRen.SybeTraC3DM
{
	public class RailCANTData
	{
		public double TrackWidth { get; set; }

		public double AppliedCant { get; set; }

		public string Pivot { get; set; }

		public double LeftRailElevationDifference{ get; set; }

		public double RightRailElevationDifference { get; set; }
	}
}
