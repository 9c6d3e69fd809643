/*
 * Represents a shape as an array of link placeholders, with the id and codes passed to the base
 * class.
 */
using MideLia.Models;
using System.Windows;

namespace BelviRen.SybeTraC3DM
{
	public class CorridorShapePlaceholder : CorridorEntityPlaceholderBase
	{
		public CorridorShapePlaceholder()
		{

		}

		public CorridorShapePlaceholder(int id, CorridorLinkPlaceholder[] Links, string[] codes)
			: base(id, codes)
		{
			this.Links = Links;
		}

		private CorridorLinkPlaceholder[] _Links;
		public CorridorLinkPlaceholder[] Links
		{
			get
			{
				// A null array reads back as a new empty array, so callers can enumerate Links
				// without a null check.
				if (_Links == null)
				{
					return new CorridorLinkPlaceholder[0];
				}
				else
				{
					return _Links;
				}
			}
			set
			{
				_Links = value;
			}
		}
	}
}
