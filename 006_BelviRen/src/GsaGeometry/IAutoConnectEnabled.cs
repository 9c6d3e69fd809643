/*
 * Geometry whose auto-connect behavior is switched on or off by one flag.
 */
namespace BelviRen.GsaGeometry
{
	public interface IAutoConnectEnabled
	{
		bool AutoConnectEnabled { get; set; }
	}
}
