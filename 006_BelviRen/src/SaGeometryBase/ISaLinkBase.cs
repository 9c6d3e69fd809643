using System.Collections.Generic;
using System.Windows;

namespace BelviRen.SaGeometryBase
{
	/*
	 * Links between and to geometry objects are exposed via ISaLinkBase
	 * 
	 */ 
	public interface ISaLinkBase : ISaGeometryBase
	{
		/// <summary>
		/// P0 and P1 are the endpoints, and midpoints are kept apart from them.
		/// </summary>
		ISaPointBase   P0 { get; set; }
		ISaPointBase   P1 { get; set; }
		LinkTypeEnum   LinkType { get; set; }

		/// <summary>
		/// Adds a point on a link (a midpoint) to the internal collection.
		/// </summary>
		/// <param name="point"></param>
		void AddMidpoint(ISaPointBase point);

		/// <summary>
		/// Adds points on a link (a midpoints) to the internal collection.
		/// </summary>
		/// <param name="points"></param>
		void AddMidpoints(IEnumerable<ISaPointBase> points);
		/// <summary>
		/// Midpoints can be removed one at a time or as a group.
		/// </summary>
		void RemoveMidpoint(ISaPointBase point);
		void RemoveMidpoints(IEnumerable<ISaPointBase> points);
		/// <summary>
		/// Unlike AddMidpoint, this inserts the point instead of appending it.
		/// </summary>
		void InsertMidpoint(ISaPointBase point);

		/// <summary>
		/// Returns a reference to a list of the midpoints, or null if there are none.
		/// </summary>
		/// <returns></returns>
		List<ISaPointBase> GetMidPoints();

		/// <summary>
		/// Returns a boolean indicating whether the link is simple (only endpoints, no midpoints),
		/// or complex (has midpoints).
		/// </summary>
		/// <returns></returns>
		bool IsComplex();
		/// <summary>
		/// The bool result reports whether the high and low values could be found; the out values
		/// should only be used when it is true.
		/// </summary>
		bool GetHighLowZ(out double HighZ, out double LowZ);
		double Length();

		void Translate(Vector vect);
		/// <summary>
		/// Gives the link as a vector.
		/// </summary>
		Vector ToVector();
		/// <summary>
		/// Checks whether both endpoints exist.
		/// </summary>
		bool LinkEndpointsExist();
		/// <summary>
		/// Returns every point on the link, endpoints and midpoints together.
		/// </summary>
		List<ISaPointBase> GetAllPoints();
	}
}
