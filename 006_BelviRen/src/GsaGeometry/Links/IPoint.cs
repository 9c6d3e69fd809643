using System.Linq;

namespace BelviRen.GsaGeometry.Links
{
	/// <summary>
	/// A point is a basic geometry object that, at a minimum, has an x,y component. It can 
	/// be promoted to inherit from this interface to provide a well-known way to access
	/// those components.
	/// </summary>
	public interface IPoint
	{
		/// <summary>
		/// x component
		/// </summary>
		double X { get; set; }

		/// <summary>
		/// y component
		/// </summary>
		double Y { get; set; }
	}
}
