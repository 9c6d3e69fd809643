/*
 * Geometry maps each output value and context to a string, and converts between reference point
 * ids and contexts.
 */
using System.Collections.Generic;

namespace BelviRen.GsaGeometry
{
	public interface IHasAutoConnectOutputs
	{
		Dictionary<AutoConnectOutputParameters, Dictionary<AutoConnectContext, string>> GetAutoConnectOutputs();
		int GetAlternateReferencePointId(int primaryReferencePointId, AutoConnectContext Context);
		AutoConnectContext GetContextFromRefPoint(int refPointId);

	}
}
