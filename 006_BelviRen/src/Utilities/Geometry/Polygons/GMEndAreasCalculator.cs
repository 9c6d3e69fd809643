/*
 * Collects coded line segments into a GMLineGrid2d, builds a planar graph from them and returns
 * its nonzero-area faces as GMEndAreaPolygon objects, each classified against every recorded line
 * code. Lines must be added through AddLine or CloseOffLineStrings before ComputeEndAreaPolygons,
 * since that call builds the grid and the graph. GetEndAreaPolygons on its own reuses whatever
 * graph was last built. The per-code helpers find bounds, y values and point-versus-line
 * classifications on the grid lines whose aux data matches a code, using the parse function given
 * at construction.
 */
using BelviRen.Utilities.BaseGeometry;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelviRen.Utilities.Geometry.Polygons
{
  public class GMEndAreasCalculator
  {
    public delegate IEnumerable<string> ParseLineCodesFunction( object auxData );

		/// <summary>
		/// Shared with every polygon and with GridLine.Matches; when null, aux data is compared
		/// through its ToString.
		/// </summary>
		private ParseLineCodesFunction parseLineCodesFn = null;

    #region Properties

    /// <summary>
    /// input data.
    /// </summary>
    private GMLineGrid2d Grid { get; set; }

    /// <summary>
    /// computed after GMLineGrid2D is built.
    /// </summary>
    private GMPlanarGraph PlanarGraph { get; set; }

    public Bounds Bounds 
    { 
      get
      {
        return Grid.Bounds;
      }
    }

    /// <summary>
    /// Filled only by AddLine's handler, so it holds the codes of every line added through this
    /// class, including an empty code for lines with null aux data.
    /// </summary>
    public HashSet<string> AllLineCodes 
      = new HashSet<string>();

    #endregion //Properties


    #region Constructors

    public GMEndAreasCalculator( ParseLineCodesFunction parseLineCodesFn )
    {
			this.parseLineCodesFn = parseLineCodesFn;
			Grid = new GMLineGrid2d();
			PlanarGraph = new GMPlanarGraph( Grid );
		}

    #endregion //Constructors


    #region Methods

    public void AddLine( GMPoint2d inP1, GMPoint2d inP2, object lineInfo )
    {
      // The handler is attached only around this one Grid.AddLine call, so it records the codes of
      // the lines that call raises; detaching it stops later calls from stacking extra handlers.
      EventHandler<GMLineGrid2d.LineAddedEventArgs> lineAddedHandler =
        ( sender, e ) => 
        {
          e.Line.GetAuxData( parseLineCodesFn ).ToList().ForEach( s => AllLineCodes.Add( s ) );
        };
      Grid.LineAddedEvent += lineAddedHandler;

			Grid.AddLine( inP1, null, inP2, null, lineInfo, null );

      Grid.LineAddedEvent -= lineAddedHandler;
    }

    public IEnumerable<GMEndAreaPolygon> ComputeEndAreaPolygons()
    {
      // (0) Build the grid
      Grid.Build();

      // (1) Create the planar graph
      PlanarGraph.Build(true);

      return GetEndAreaPolygons();
    }

    public IEnumerable<GMEndAreaPolygon> GetEndAreaPolygons()
    {
      List<GMEndAreaPolygon> endAreaPolygons = new List<GMEndAreaPolygon>();
      foreach( GMPlanarGraph.Face face in PlanarGraph.GetFaces() )
      {
        GMEndAreaPolygon polygon = new GMEndAreaPolygon( face, this, Grid, parseLineCodesFn );
        // Area is stored as a magnitude, so this drops only faces of zero area.
        if( polygon.Area > 0 )
          endAreaPolygons.Add( polygon );
      }
      return endAreaPolygons;
    }

		/// <summary>
		/// Plot the top-most lines that contain all discrete points. The points are
		/// connected by order of their Id. 
		/// </summary>
		public IEnumerable<GMPoint2d> ComputeTopmostEnvelope()
    {
      // (0) Build the grid
      Grid.Build();

      // Only the grid is built here; the planar graph is not rebuilt before its envelope is read.
      return PlanarGraph.ComputeTopmostEnvelope();
    }

    public AreaClassificationType GetPointLineClassification( GMPoint2d pt, GMPoint2d[] linePoints )
    {
      AreaClassificationType ret = AreaClassificationType.None;

      // Example: for pt (3,5) and a line whose y at x 3 is 2, dir is positive, so the result is
      // Above.
      var interpY = Grid.GetYAtXOnLine( pt.X, linePoints );
      if( !double.IsNaN( interpY ) )
      {
        double dir = MathUtils.Sign( pt.Y - interpY, GMPoint2d.PointEqualTol );
        // A point below the line gives Below, above gives Above, on the line gives On, and no
        // overlap in x gives None.
        ret = dir < 0 ? AreaClassificationType.Below : ( dir > 0 ? AreaClassificationType.Above : AreaClassificationType.On );
      }
      return ret;
    }

    public AreaClassificationType GetPointLineStringClassification( GMPoint2d pt, string code, GMPlanarGraph.Face face )
    {
      AreaClassificationType ret = AreaClassificationType.None;

      // Filter out all edges that have the (code) present, but place them in order of the face
      var lineCodeEdges = face.Edges.Select( e => new GMLineGrid2d.GridLine( e.Twin.VertexTo.PointId
                                                                           , e.VertexTo.PointId
                                                                           , e.GetAuxData().FirstOrDefault()
                                                                           , -9999 ) ).ToArray();

      // Segments are tried in the face's edge order; the first one for which
      // GetPointLineClassification returns something other than None decides.
      foreach( var lineCodeSegment in lineCodeEdges.Where( l => l.Matches( code, parseLineCodesFn ) ) )
      {
        var lineA = new GMPoint2d[] { Grid.PointGrid[ lineCodeSegment.P1Id ], Grid.PointGrid[ lineCodeSegment.P2Id ] };
        ret = GetPointLineClassification( pt, lineA );
        if( ret != AreaClassificationType.None )
          break;
      }

      return ret;
    }

    public double GetYAtXOnLineString( double x, string code )
    {
      double ret = double.NaN;
      // Searches every grid line carrying the code, not just one face, in grid line order; the
      // first line that yields a y wins.
      foreach( var l in Grid.Lines.Where( l => l.Matches( code, parseLineCodesFn ) ) )
      {
        var p0 = Grid.PointGrid[ l.P1Id ];
        var p1 = Grid.PointGrid[ l.P2Id ];
        double val = Grid.GetYAtXOnLine( x, new GMPoint2d[] { p0, p1 } );
        ret = val;
        if( !double.IsNaN( val ) )
          break;
      }
      return ret;
    }

    public Bounds GetLineStringBounds( string code )
    {
      // With no matching line, the Bounds is returned exactly as constructed.
      Bounds bounds = new Bounds();
      Grid.Lines.Where( l => l.Matches( code, parseLineCodesFn ) )
        .ToList().ForEach( l =>
      {
        bounds.Update( Grid.PointGrid[ l.P1Id ] );
        bounds.Update( Grid.PointGrid[ l.P2Id ] );
      } );

      return bounds;
    }

    /// <summary>
    /// Tries a connector at each of the four x ends of both codes' ranges, wherever both line
    /// strings give a y there and the two differ beyond tolerance. Example: code1 at y 5 over x
    /// 0..10 and code2 at y 1 over x 2..8; if code2 gives NaN at x 0 and 10 nothing is added there,
    /// while at x 2 and 8 the segments (2,5)-(2,1) and (8,5)-(8,1) are added.
    /// </summary>
    public void CloseOffLineStrings( string code1, string code2 )
    {
      var b1 = GetLineStringBounds( code1 );
      var b2 = GetLineStringBounds( code2 );

      double ptY = GetYAtXOnLineString( b1.minX, code1 );
      double ptYx = GetYAtXOnLineString( b1.minX, code2 );

      if( !double.IsNaN( ptY ) && !double.IsNaN( ptYx ) && !MathUtils.FuzzyEquals( ptY, ptYx, GMPoint2d.PointEqualTol ) )
        AddLine( new GMPoint2d( b1.minX, ptY ), new GMPoint2d( b1.minX, ptYx ), string.Empty );

      ptY = GetYAtXOnLineString( b1.maxX, code1 );
      ptYx = GetYAtXOnLineString( b1.maxX, code2 );

      if( !double.IsNaN( ptY ) && !double.IsNaN( ptYx ) && !MathUtils.FuzzyEquals( ptY, ptYx, GMPoint2d.PointEqualTol ) )
        AddLine( new GMPoint2d( b1.maxX, ptY ), new GMPoint2d( b1.maxX, ptYx ), string.Empty );

      ptY = GetYAtXOnLineString( b2.minX, code1 );
      ptYx = GetYAtXOnLineString( b2.minX, code2 );

      if( !double.IsNaN( ptY ) && !double.IsNaN( ptYx ) && !MathUtils.FuzzyEquals( ptY, ptYx, GMPoint2d.PointEqualTol ) )
        AddLine( new GMPoint2d( b2.minX, ptY ), new GMPoint2d( b2.minX, ptYx ), string.Empty );

      ptY = GetYAtXOnLineString( b2.maxX, code1 );
      ptYx = GetYAtXOnLineString( b2.maxX, code2 );

      if( !double.IsNaN( ptY ) && !double.IsNaN( ptYx ) && !MathUtils.FuzzyEquals( ptY, ptYx, GMPoint2d.PointEqualTol ) )
        AddLine( new GMPoint2d( b2.maxX, ptY ), new GMPoint2d( b2.maxX, ptYx ), string.Empty );
    }

    #endregion //Methods

  }


  public class GMEndAreasCalculatorList : List<GMEndAreasCalculator>
  {
    public IEnumerable<Bounds> GetAllBounds()
    {
      // Lazy: each calculator's grid bounds are read when the sequence is enumerated.
      return this.Select( a => a.Bounds );
    }
  }

}
