/*
 * Filters for superelevation: which lanes or shoulders, and which side. NoFilter is the zero
 * default of each.
 */
namespace BelviRen.Parameters
{
	public enum SuperElevationFilterEnum
	{
		NoFilter,
		AllLanes,
		AllShoulders,
		InsideLanes,
		InsideShoulders,
		OutsideLanes,
		OutsideShoulders
	}

	public enum SuperElevationSideFilterEnum
	{
		NoFilter,
		Right,
		Left,
		CurrentSide
	}
}
