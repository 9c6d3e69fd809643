/*
 * The common contract extended by point, link and shape geometry: identity, codes, state flags and
 * a change event. It also holds the name and ids that ConvertToInvoked records for
 * invoked-subassembly geometry.
 */
using System;
using BelviRen.GsaGeometry;

namespace BelviRen.SaGeometryBase
{
	public interface ISaGeometryBase
	{
		event EventHandler GeometryChanged;

		string Codes { get; set; }
		bool   Exists { get; set; }
		int    GeometryId { get; set; }
		int    Id { get; set; }
		string SpecialCodes { get; set; }
		bool   IsHidden { get; set; }
		string InvokedSaName { get; set; }
		int    InvokedSaGeometryId { get; set; }
		int    InvokedSaId { get; set; }
		void   ConvertToInvoked(string InvokedSaName, int ActualId, int ActualGeomId);
		bool   IsInvokedSa { get; set; }
		bool   IsStale { get; set; }
		bool   IsAddedToModel { get; set; }
	}
}
