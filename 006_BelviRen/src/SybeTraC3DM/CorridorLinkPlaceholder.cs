/*
 * Represents a link as an id and codes, passed to the base class, plus the two point placeholders
 * at its ends.
 */
using MideLia.Models;
using System.Windows;

namespace BelviRen.SybeTraC3DM
{
	public class CorridorLinkPlaceholder : CorridorEntityPlaceholderBase
	{
		public CorridorLinkPlaceholder(int id, CorridorPointPlaceholder p0, CorridorPointPlaceholder p1, string[] codes)
			: base(id, codes)
		{
			P0 = p0;
			P1 = p1;
		}

		public CorridorLinkPlaceholder()
		{

		}

		public CorridorPointPlaceholder P0 { get; set; }

		public CorridorPointPlaceholder P1 { get; set; }
	}
}
