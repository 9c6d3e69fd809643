/*
 * Holds a point placeholder's offset and elevation, with the id and codes passed to the base
 * class.
 */
using MideLia.Models;
using System.Windows;

namespace BelviRen.SybeTraC3DM
{
	public class CorridorPointPlaceholder : CorridorEntityPlaceholderBase
	{
		public CorridorPointPlaceholder()
		{

		}

		/// <summary>
		/// A Point's X becomes Offset and Y becomes Elevation, so (3, -1.5) gives offset 3 and
		/// elevation -1.5.
		/// </summary>
		public CorridorPointPlaceholder(int id, Point loc, string[] codes)
			: this(id, loc.X, loc.Y, codes)
		{
		}

		public CorridorPointPlaceholder(int id, Point loc, string[] codes, bool isHidden)
			: this(id, loc.X, loc.Y, codes)
		{
			IsHidden = isHidden;
		}

		public CorridorPointPlaceholder(int id, double Offset, double Elevation, string[] codes)
			: base(id, codes)
		{
			this.Offset = Offset;
			this.Elevation = Elevation;
		}

		public double Offset { get; set; }

		public double Elevation { get; set; }
	}
}
