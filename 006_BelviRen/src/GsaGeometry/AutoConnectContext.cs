/*
 * Where an auto-connection is made relative to geometry; None is zero, the default.
 */
namespace BelviRen.GsaGeometry
{
	public enum AutoConnectContext
	{
		None = 0,
		Side = 1,
		AboveOrBelow = 2,
		Inside = 3,
		Outside = 4,
		Top = 5,
		Bottom = 6
	}
}
