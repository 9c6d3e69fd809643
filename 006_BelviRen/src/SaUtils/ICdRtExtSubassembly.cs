using BelviRen.SaGeometryBase;
using System;
using System.Collections.Generic;
using System.Windows; 
using TordaVel;
using BelviRen.CdRtC3DM;
using BelviRen.SybeTraC3DM;
using BelviRen.Parameters;
using MideLia;

namespace BelviRen.SaUtils
{
    // @formatter:off
    public interface ICdRtExtSubassembly
    {
        // External subassemblies must implement:
        // one method to invoke the subassembly and return its points, links and shapes
        Vector                          Invoke(Vector OffsetToOrigin, object CorridorState, IEnumerable<NameValuePair> ParamOverrides, string Key, IEnumerable<string> SpecialVectorEndPoints, BaselineRecord br, IC3DManager c3dm, bool IsRunningConcurrently, Subassembly SaOverride, out IEnumerable<ISaPointBase> PointsOut, out IEnumerable<ISaLinkBase> LinksOut, out IEnumerable<ISaShapeBase> ShapesOut);

        // one method to get the list of settable parameter overrides for this instance
        IEnumerable<NameValuePair>      GetParamOverrides();

        // one delegate to use for updating output parameters
        event EventHandler<UpdateOutputParamEventArgs>           UpdateOutputParam;

        // one array to hold special vectors
        IEnumerable<IdVectorPair>               GetSpecialVectors();

        // one array to hold input params
        InternalParameters              GetInternalParams();

        // one array to hold output params
        ExternalParameters              GetExternalParams();

        // one method to create an instance for a named subassembly
        ICdRtExtSubassembly FastCreateInstance(string SubassemblyName);

		/// <summary>
		/// Frees any resources the instance holds once it is no longer needed.
		/// </summary>
		void ReleaseResources();
    }
    // @formatter:on
}
