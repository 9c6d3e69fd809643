/*
 * A shape made of links, read and replaced as one list.
 */
using System.Collections.Generic;

namespace BelviRen.SaGeometryBase
{
	public interface ISaShapeBase : ISaGeometryBase
	{
		List<ISaLinkBase> GetSaLinks();
		void SetSaLinks(List<ISaLinkBase> links);
	}
}
