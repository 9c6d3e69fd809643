/*
 * Geometry supplies graphics elements for an invoked subassembly and says whether to use them,
 * given whether the host is SaS.
 */
using System.Collections.Generic;
using BelviRen.GraphicsElements;
using System.Windows;

namespace BelviRen.GsaGeometry
{
	public interface IHasInvokedSaGraphics
	{
		IEnumerable<IGraphicElement> GetGraphicsElements(GsaGeometryHelper.SubassemblyRuntimeUtilities SaRtUtils, FrameworkElement Vp3dx);
		bool UseInvokedGraphics(bool HostIsSaS);
	}
}
