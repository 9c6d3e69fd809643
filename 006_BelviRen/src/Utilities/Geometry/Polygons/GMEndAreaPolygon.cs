/*
 * Wraps one face of the planar graph as an end-area polygon: the constructor copies the face's
 * edges and points, measures its area and centroid, and classifies the face against every line
 * code the calculator has collected. To classify a code, it picks a sample x where the face and
 * that code's line string overlap in x. It then takes a y from the face edges that do not carry
 * the code, and asks the calculator whether that point lies above or below the code's own edges on
 * the face. The extension methods read codes from half-edge and grid-line aux data, through the
 * optional parse function when one is given, and decide whether a line carries a given code.
 */
using BelviRen.Utilities.BaseGeometry;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelviRen.Utilities.Geometry.Polygons
{
  public class GMEndAreaPolygon : GMPlanarGraph.Face
  {
    private GMLineGrid2d _grid;

		/// <summary>
		/// Optional parser for edge aux data, handed to GetEdgeCodesClassifications; when null,
		/// each aux object is taken as a string.
		/// </summary>
		private GMEndAreasCalculator.ParseLineCodesFunction _parseLineCodesFn;

    public GMPoint2d Centroid { get; set; }
    public List<GMPoint2d> Points { get; set; }
    /// <summary>
    /// One entry per code in the calculator's AllLineCodes at construction time, materialised once
    /// in the constructor.
    /// </summary>
    public List<AreaClassification> Classifications { get; set; }

		public GMEndAreaPolygon( GMPlanarGraph.Face face
                           , GMEndAreasCalculator areaCalculator
														 , GMLineGrid2d grid
														 , GMEndAreasCalculator.ParseLineCodesFunction parseLineCodesFn )
			: base( -1 )
		{
      _grid = grid;
			this._parseLineCodesFn = parseLineCodesFn;

			Edges = face.Edges.ToList();
      Points = face.PointList( grid ).ToList();

      // Classifications are computed eagerly here, so every code is sampled against this face as
      // soon as the polygon is built.
      Classifications = GetAllAreaClassifications( areaCalculator, face, grid ).ToList();

			double area = 0;
      GMPoint2d centroid = GMPoint2d.NullPoint;
			AreaAndCentroid( grid, out area, out centroid );
			// The area can come back signed, so Area keeps only its magnitude; the calculator then
			// keeps only polygons whose Area is above zero.
			Area = Math.Abs( area );
			Centroid = centroid;
		}

		public bool AreaAndCentroid( GMLineGrid2d grid, out double area, out GMPoint2d centroid )
		{
			// Returns true only when Utils.AreaAndCentroidByPoints returns 0; area and centroid
			// hold whatever that call wrote out.
			int ret = Utils.AreaAndCentroidByPoints( PointList( grid ).ToArray(), out area, out centroid );
			return ret == 0;
		}

		/// <summary>
		/// Averages the end vertex of every half-edge, so on a closed loop each corner is counted
		/// once; for ends (0,0), (2,0), (2,2), (0,2) the result is (1,1), and a face with no edges
		/// gives NullPoint.
		/// </summary>
		public GMPoint2d AverageCoordinates( GMLineGrid2d grid )
		{
			double x = 0, y = 0;
			for( int i = 0; i < Edges.Count; i++ )
			{
				GMPoint2d pt = grid.PointGrid[ Edges[ i ].VertexTo.PointId ];
				x += pt.X;
				y += pt.Y;
			}
			if( Edges.Count > 0 )
				return new GMPoint2d( x / Edges.Count, y / Edges.Count );
			else
				return GMPoint2d.NullPoint;
		}

		/// <summary>
		/// Gathers per-edge classifications for every code on each edge, then folds them per code:
		/// if every entry is None the code is None, if fg.HasNItems(Edges.Count) holds it is
		/// Surface, and otherwise the last non-None entry in edge order decides.
		/// </summary>
		public IEnumerable<AreaClassification> GetDirectAreaClassifications( GMLineGrid2d grid )
		{
			List<AreaClassification> allClassifications = new List<AreaClassification>();
			foreach( GMPlanarGraph.HalfEdge edge in Edges )
				allClassifications.AddRange( edge.GetEdgeCodesClassifications( grid, _parseLineCodesFn ) );

      List<AreaClassification> classifications = new List<AreaClassification>();
      foreach( var group in allClassifications.GroupBy( c => c.LineCode ) )
      {
        var fg = group.Where(c => c.Classification != AreaClassificationType.None);
			  AreaClassificationType t = fg.IsNullOrEmpty() ? AreaClassificationType.None 
           : ( fg.HasNItems( Edges.Count ) ? AreaClassificationType.Surface : fg.Last().Classification );
        classifications.Add( new AreaClassification( group.First().LineCode, t ) );
      }
      return classifications;
		}

    private Bounds GetBounds( GMLineGrid2d grid )
    {
      Bounds bounds = new Bounds();
      // Uses the end vertex of each half-edge, which on a closed loop reaches every vertex of the
      // face.
      Edges.ForEach( he => bounds.Update( grid.GetPoint( he.VertexTo.PointId ) ) );
      return bounds;
    }

    /// <summary>
    /// Each half-edge is taken as the segment from its twin's end vertex to its own end vertex; the
    /// first edge for which grid.GetYAtXOnLine returns a number wins, and NaN is returned when none
    /// does.
    /// </summary>
    public double GetYAtX( GMLineGrid2d grid, double x )
    {
      double ret = double.NaN;
      foreach( GMPlanarGraph.HalfEdge he in Edges )
      {
        var p0 = grid.GetPoint( he.VertexTo.PointId );
        var p1 = grid.GetPoint( he.Twin.VertexTo.PointId );
        double val = grid.GetYAtXOnLine( x, new GMPoint2d[] { p0, p1 } );
        ret = val;
        if( !double.IsNaN( val ) )
          break;
      }
      return ret;
    }

    public double GetYAtX( GMLineGrid2d grid, double x, string ExcludeCode )
    {
      double ret = double.NaN;
      foreach( GMPlanarGraph.HalfEdge he in Edges )
      {
        // When ExcludeCode is not blank, an edge is used only if it has aux data whose first item
        // differs from ExcludeCode; edges without aux data are skipped, and a first item that is
        // not a string becomes null and counts as different.
        bool matches = ExcludeCode.IsNullOrWhitespace();
        if( !matches )
        {
          var lineCodes = he.GetAuxData();
          if( lineCodes.HasItems() )
          {
            string code = lineCodes.FirstOrDefault() as string;
            matches = code != ExcludeCode;
          }
        }

        if( matches )
        {
          var p0 = grid.GetPoint( he.VertexTo.PointId );
          var p1 = grid.GetPoint( he.Twin.VertexTo.PointId );
          double val = grid.GetYAtXOnLine( x, new GMPoint2d[] { p0, p1 } );
          ret = val;
          if( !double.IsNaN( val ) )
            break;
        }
      }
      return ret;
    }

    /// <summary>
    /// Chooses one sample x inside the overlap of the face's x range and the code's x range, then
    /// classifies the point at that x, taken from the face's other edges, against the code's edges
    /// on this face.
    /// </summary>
    public AreaClassification GetAreaLineStringClassifications( GMEndAreasCalculator areaCalculator
                                                              , GMPlanarGraph.Face face
                                                              , GMLineGrid2d grid
                                                              , string code )
    {
      AreaClassification ret = new AreaClassification( code, AreaClassificationType.None );

      Bounds faceBounds = new Bounds( face.GetVertices().Select( v => grid.GetPoint( v.PointId ) ) );
      Bounds gridBounds = areaCalculator.GetLineStringBounds( code );

		  double dBoundsMinX = double.NaN;

			// Case 1: x interval (GridBounds) contains polygon (FaceBounds)
			if( faceBounds.minX - gridBounds.minX > GMPoint2d.PointEqualTol
			 && faceBounds.minX - gridBounds.maxX < -GMPoint2d.PointEqualTol )
			{
				// Example: face x in [2,6] and code x in [0,10]; 2 lies strictly inside (0,10), so
				// x = 0.5*(2+min(6,10)) = 4.
				dBoundsMinX = 0.5 * ( faceBounds.minX + Math.Min( faceBounds.maxX, gridBounds.maxX ) );
			}
			// Case 2: x interval (GridBounds) contains polygon (FaceBounds)
			else if( faceBounds.maxX - gridBounds.minX > GMPoint2d.PointEqualTol
			 && faceBounds.maxX - gridBounds.maxX < -GMPoint2d.PointEqualTol )
			{
				// Example: face [-3,5], code [0,10]; the face's left end is outside but 5 is
				// inside, so x = 0.5*(5+max(-3,0)) = 2.5.
				dBoundsMinX = 0.5 * ( faceBounds.maxX + Math.Max( faceBounds.minX, gridBounds.minX ) );
			} 
		  // Case 3: polygon (FaceBounds) contains x interval (GridBounds)
			else if( gridBounds.minX - faceBounds.minX > GMPoint2d.PointEqualTol
			 && gridBounds.minX - faceBounds.maxX < -GMPoint2d.PointEqualTol )
			{
				// Example: face [0,10], code [4,6]; neither face end lies inside the code range,
				// but 4 lies inside the face, so x = 0.5*(4+min(6,10)) = 5.
				double dMinMaxX = Math.Min( gridBounds.maxX, faceBounds.maxX );
				dBoundsMinX = 0.5 * ( gridBounds.minX + dMinMaxX );
			}
			// Case 4: polygon (FaceBounds) contains x interval (GridBounds)
			else if( gridBounds.maxX - faceBounds.minX > GMPoint2d.PointEqualTol
			 && gridBounds.maxX - faceBounds.maxX < -GMPoint2d.PointEqualTol )
			{
				// Example: face [0,10], code [0,6]; the left ends coincide, so only 6 lies
				// strictly inside the face, giving x = 0.5*(6+max(0,0)) = 3.
				double dMaxMinX = Math.Max( gridBounds.minX, faceBounds.minX );
				dBoundsMinX = 0.5 * ( gridBounds.maxX + dMaxMinX );
			}
			// Case 5: Polygon(FaceBounds) and x interval (GridBounds) are congruent(very unlikely ... ha!)
			else if( MathUtils.FuzzyEquals( gridBounds.minX, faceBounds.minX, GMPoint2d.PointEqualTol )
					  && MathUtils.FuzzyEquals( gridBounds.maxX, faceBounds.maxX, GMPoint2d.PointEqualTol ) )
			{
				dBoundsMinX = 0.5 * ( gridBounds.maxX + gridBounds.minX );
			}

      // If the ranges are disjoint or only touch, x stays NaN, pointY stays NaN, and that NaN
      // point is still passed on for classification.
      double pointY = double.NaN;
      if( !double.IsNaN( dBoundsMinX ) )
      {
        // The y comes from face edges whose first code is not this code, so the sample point sits
        // on the face boundary off the code's own line.
        pointY = GetYAtX( grid, dBoundsMinX, code );
      }

      AreaClassificationType type = areaCalculator.GetPointLineStringClassification( new GMPoint2d( dBoundsMinX, pointY ), code, face );
      ret = new AreaClassification( code, type );

      return ret;
    }

    /// <summary>
    /// Lazy: yields one classification per code in AllLineCodes when enumerated, and the
    /// constructor enumerates it at once.
    /// </summary>
    public IEnumerable<AreaClassification> GetAllAreaClassifications( GMEndAreasCalculator areaCalculator
                                                          , GMPlanarGraph.Face face
                                                          , GMLineGrid2d grid )
    {
      IEnumerable<string> lineCodes = areaCalculator.AllLineCodes;
      var areaClassifications = lineCodes.Select( r => GetAreaLineStringClassifications( areaCalculator, face, grid, r ) );
      return areaClassifications;
    }
  }


  public static class GMEndAreaPolygonExtensions
  {
    public static IEnumerable<AreaClassification> GetEdgeCodesClassifications( this GMPlanarGraph.HalfEdge he, GMLineGrid2d grid
                                                                             , GMEndAreasCalculator.ParseLineCodesFunction parseAuxDataFn )
    {
      // Without a parse function each aux object is read with "as string", so a non-string aux
      // object yields null.
      var codes = he.GetAuxData().SelectMany( o => parseAuxDataFn.IsNotNull() ? parseAuxDataFn( o ) : new string[] { o as string } );

			List<AreaClassification> ret = new List<AreaClassification>();
			// Build string comparison based on Xmin/Xmax edge coordinates
		  foreach( string code in codes.Distinct().Where( d => !d.IsNullOrWhitespace() ) )
		  {
			  // Every distinct, non-blank code on this half-edge gets the same direction-based
			  // type; for example, from (5,0) to (1,0) the run is -4, so each code is Above.
			  var pt_transverseStart = grid.GetPoint( he.Twin.VertexTo.PointId );
			  var pt_transverseEnd = grid.GetPoint( he.VertexTo.PointId );
			  // The x run of the half-edge: a negative run maps to Above, a positive run to Below, and a
			  // run within tolerance (a vertical edge) to None.
			  double runX_transverse = pt_transverseEnd.X - pt_transverseStart.X;
			  double dir = MathUtils.Sign( runX_transverse, GMPoint2d.PointEqualTol );
			  AreaClassificationType type = dir < 0 ? AreaClassificationType.Above : ( dir > 0 ? AreaClassificationType.Below : AreaClassificationType.None );
				ret.Add( new AreaClassification( code, type ) );
		  }
      return ret;
    }

    public static IEnumerable<string> GetAuxData( this GMLineGrid2d.GridLine line, GMEndAreasCalculator.ParseLineCodesFunction parseFn )
    {
      // Null aux data yields one empty string rather than an empty sequence, so AllLineCodes gains
      // an empty code for such lines; the parse function is not called on null here.
      object auxData = line.GetAuxData();
      if( !auxData.IsNull() )
      {
        if( !parseFn.IsNull() )
          return parseFn( auxData );
        else
          return new List<string>() { auxData.ToString() };
      }
      else
        return new List<string>() { string.Empty };
    }

    /// <summary>
    /// Without a parse function the aux data's ToString is compared exactly; null aux data is
    /// compared as an empty string.
    /// </summary>
    public static bool Matches( this GMLineGrid2d.GridLine line, string code, GMEndAreasCalculator.ParseLineCodesFunction parseFn = null )
    {
      // Unlike GetAuxData, this passes null aux data to the parse function as well.
      object auxData = line.GetAuxData();
      if( !parseFn.IsNull() )
      {
        var codes = parseFn( auxData );
        return codes.Contains( code );
      }
      else
        return code == ( auxData.IsNull() ? string.Empty : auxData.ToString() );
    }

  }
}
