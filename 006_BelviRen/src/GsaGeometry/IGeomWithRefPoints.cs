/*
 * Geometry reports the ids of its reference points as strings.
 */
using System.Collections.Generic;

namespace BelviRen.GsaGeometry
{
	public interface IGeomWithRefPoints
	{
		IEnumerable<string> GetMyRefPointIds();
	}
}
