using System;
using System.Collections.Generic;
using System.Linq;

using MoreLinq;
using ch = System.Collections.Generic.Dictionary<int, System.Collections.Generic.HashSet<int>>;


using BelviRen.Utilities.BaseGeometry;
using static BelviRen.Utilities.BaseGeometry.Utils;
using System.Collections;

namespace BelviRen.Utilities.Geometry.Polygons
{
	public class GMLineGrid2d
	{
		public class GridLine
		{
			public int P1Id { get; set; }
			public int P2Id { get; set; }
			private List<Tuple<int, double>> _pointsOnLine;
			private Object AuxData { get; set; }
			public IEnumerable<int> PointsOnLine { get { return _pointsOnLine.Select(pol=>pol.Item1); } }
			public int lineId;

			public GridLine( int id1, int id2, object lineInfo, int lineId )
			{
				P1Id = id1;
				P2Id = id2;
				AuxData = lineInfo;
				_pointsOnLine = new List<Tuple<int, double>>();
				this.lineId = lineId;
			}

			public void AddPointOnLine( int pointId, double t )
			{
				// The check is made by point id, and the first parameter recorded for a point is
				// the one kept.
				if (_pointsOnLine.FindIndex( i => i.Item1 == pointId ) == -1)
				{
					_pointsOnLine.Add( Tuple.Create( pointId, t ) );
				}
			}

			public void AddPointsOnLine( List<int> pointIds, List<double> paramaters )
			{
				for (int pi = 0; pi < pointIds.Count; pi++)
				{
					// Duplicates are skipped in the same way as in AddPointOnLine. pointIds and
					// paramaters must have the same length and be in matching order.
					if (_pointsOnLine.FindIndex( i => i.Item1 == pointIds[pi] ) == -1)
					{
						_pointsOnLine.Add( Tuple.Create( pointIds[pi], paramaters[pi] ) );
					}
				}
			}

			public void SortPointsOnLine()
			{
				// The points are sorted by their parameter t along the line, so they run in order
				// from P1 toward P2.
				_pointsOnLine.Sort( ( a, b ) => a.Item2.CompareTo( b.Item2 ) );
			}

			public object GetAuxData()
			{
				return AuxData;
			}

		} // class GridLine

		public class IntersectionPointData
		{
			public GridLine Line1 { get; set; }
			public double Param1 { get; set; }
			public GridLine Line2 { get; set; }
			public double Param2 { get; set; }
			public int PointIndex { get; set; }
			public GMPoint2d IntersectionPoint { get; set; }
		} // class IntersectionPointData

		public const double DefaultGridWidth = 2.0;
		public double GridWidth { get; private set; }
		private GMGrid lineGrid;
		public List<GridLine> Lines = new List<GridLine>();
		public GMPointGrid2d PointGrid; // 2-D grid to hold points

		private bool useLineGrid { get; set; }

		public event EventHandler<LineAddedEventArgs> LineAddedEvent;

		public class LineAddedEventArgs : EventArgs
		{
			public GridLine Line { get; set; }
			public List<GMGridCell> LineCells { get; set; }
			public LineAddedEventArgs( GridLine line, IEnumerable<GMGridCell> lineCells )
			{
				Line = line;
				LineCells = lineCells.ToList();
			}
		}

		public Bounds Bounds
		{
			get
			{
				return PointGrid.Bounds;
			}
		}

		public GMLineGrid2d( double gridWidth, GMPointGrid2d pointGrid )
		{
			this.GridWidth = gridWidth;
			this.lineGrid = new GMGrid( 2, GridWidth );
			// A grid width of about zero turns the cell grid off. In that case AddLine stores no
			// cells, and intersection pairs come from the all-pairs loop.
			this.useLineGrid = !MathUtils.FuzzyEquals( gridWidth, 0.0 );
			this.PointGrid = pointGrid ?? new GMPointGrid2d();
		}

		public GMLineGrid2d( double gridWidth ) : this( gridWidth, null ) { }
		public GMLineGrid2d() : this( DefaultGridWidth ) { }

		public string GetSpaceStatistics( string caption )
		{
			var spaceNote =
				string.Format(
					"GMLineIntersectionGrid2d {0}\n\t{1}\n\t{2}\n\tLinesCount = {3}",
					caption,
					PointGrid.GetSpaceStatistics( "PointGrid" ),
					lineGrid.GetSpaceStatistics( "LineGrid" ),
					Lines.Count
				);
			return spaceNote;
		} // GetSpaceStatistics()

		public bool IsEmpty()
		{
			return Lines.IsNullOrEmpty();
		} // IsEmpty

		public void Reset()
		{
			Lines.Clear();
			lineGrid.Reset();
			PointGrid.Reset();
			// Bounds belongs to PointGrid, so this resets the point grid's bounds.
			Bounds.Reset();
		}

		public IEnumerable<GMPoint2d> GetLineEndPoints( int lId )
		{
			return GetLineEndPoints( Lines[lId] );
		}
		public IEnumerable<GMPoint2d> GetLineEndPoints( GridLine line )
		{
			return new GMPoint2d[] { GetPoint( line.P1Id ), GetPoint( line.P2Id ) };
		}

		public GMPointGrid2d.GridPoint[] GetLineGridPoints( GridLine line )
		{
			return new GMPointGrid2d.GridPoint[] { GetGridPoint( line.P1Id ), GetGridPoint( line.P2Id ) };
		}

		public IEnumerable<GMPointGrid2d.GridPoint> GetAllLineGridPoints( GridLine line )
		{
			var result = new List<GMPointGrid2d.GridPoint>();
			var ptsOnLine = line.PointsOnLine.Distinct().Select( p => GetGridPoint( p ) ).ToList();
			// An endpoint is added unless it is already the first or last sorted point on the
			// line. That way each end appears once whether or not it was recorded as a crossing.
			if (!ptsOnLine.HasItems() || line.P1Id != line.PointsOnLine.First())
			{
				result.Add( GetGridPoint( line.P1Id ) );
			}
			result.AddRange( ptsOnLine );
			if (!ptsOnLine.HasItems() || line.P2Id != line.PointsOnLine.Last())
			{
				result.Add( GetGridPoint( line.P2Id ) );
			}
			return result;
		}

		public GMPoint2d GetPoint( int pId )
		{
			return PointGrid[pId];
		}

		public GMPointGrid2d.GridPoint GetGridPoint( int pId )
		{
			return PointGrid.GetPoint( pId );
		}

		public IEnumerable<GMGridCell> ComputeLineCells( GMPoint2d p1, GMPoint2d p2 )
		{
			return lineGrid.GetAllCellsForLine( p1, p2 );
		}

		public int AddLine( GMPoint2d inP1, object ptInfo1, GMPoint2d inP2, object ptInfo2, object lineInfo, Action<GMPointGrid2d.GridPoint, object> duplicatePointHandler = null )
		{
			var p1Id = PointGrid.AddPoint( inP1, ptInfo1, true, duplicatePointHandler );
			var p2Id = PointGrid.AddPoint( inP2, ptInfo2, true, duplicatePointHandler );
			return AddLine( p1Id, p2Id, lineInfo );
		}

		public int AddLine( int p1Id, int p2Id, object lineInfo )
		{
			int lineId = -1;
			int a = p1Id;
			int b = p2Id;

			// A line whose two ends have the same point id is not stored, and the method returns
			// -1.
			if (a != b)
			{
				var p1 = PointGrid[a];
				var p2 = PointGrid[b];
				// The line id always equals the line's index in Lines, so Lines[id] can be used to
				// find it.
				var l = new GridLine( a, b, lineInfo, this.Lines.Count );
				this.Lines.Add( l );
				lineId = this.Lines.Count - 1;
				IEnumerable<GMGridCell> lineCells = null;
				if (useLineGrid)
				{
					lineCells = lineGrid.AddLineCells( p1, p2 );
					// Every cell the segment passes through records the line id. Later pair
					// searches rely on these ids.
					lineCells.ToList().ForEach( cell => cell.AddObject( lineId ) );
				}

				// fire the event
				if (lineId != -1 && this.LineAddedEvent.IsNotNull() )
				{
					// When the cell grid is off, the event is given an empty cell list instead of
					// null.
					this.LineAddedEvent( this, new LineAddedEventArgs( l, lineCells ?? new List<GMGridCell>() ) );
				}
			}
			return lineId;
		} // AddLine

		public void AddLines( IEnumerable<GMPoint2d> linePoints, object lineInfo = null )
		{
			// Consecutive points are joined into segments, so n points give n-1 lines. For
			// example, 4 points make 3 segments.
			Enumerable.Range( 0, linePoints.Count() - 1 ).ToList().ForEach( i => AddLine( linePoints.ElementAt( i ), null, linePoints.ElementAt( i + 1 ), null, lineInfo, null ) );

		} // AddLines

		private List<IntersectionPointData> ComputeLinePairIntersection( GridLine line1, GridLine line2, GMPoint2d p1, GMPoint2d p2, GMPoint2d p3, GMPoint2d p4 )
		{
			var intPts = new List<IntersectionPointData>();
			GMLineIntersection2d.IntersectionType intType = GMLineIntersection2d.IntersectionType.None;

			var li = new GMLineIntersection2d( p1.X, p1.Y, p2.X, p2.Y, p3.X, p3.Y, p4.X, p4.Y );
			intType = li.Compute();

			if (intType == GMLineIntersection2d.IntersectionType.IntersectingLines)
			{
				// PointIndex -1 marks a point that is not yet in the point grid and still needs an
				// id.
				var intPoint = li.GetIntersectionPoint();
				intPts.Add( new IntersectionPointData { Line1 = line1, Line2 = line2, IntersectionPoint = intPoint, PointIndex = -1 } );
			}
			else if (intType == GMLineIntersection2d.IntersectionType.OverlappingLines)
			{
				// only possible if lines are collinear; each end point lying inside the other line is one point
				var pc = li.GetOverlappingPointClassifications();
				// line1.P1 lies between line2.P1 and line2.P2
				if (pc[0] == GMLineIntersection2d.PointLineClassification.Between)
				{
					intPts.Add( new IntersectionPointData { Line1 = null, Line2 = line2, PointIndex = line1.P1Id } );
				}

				// line1.P2 lies between line2.P1 and line2.P2
				if (pc[1] == GMLineIntersection2d.PointLineClassification.Between)
				{
					intPts.Add( new IntersectionPointData { Line1 = null, Line2 = line2, PointIndex = line1.P2Id } );
				}

				// line2.P1 lies between line1.P1 and line1.P2
				if (pc[2] == GMLineIntersection2d.PointLineClassification.Between)
				{
					intPts.Add( new IntersectionPointData { Line1 = line1, Line2 = null, PointIndex = line2.P1Id } );
				}

				// line2.P2 lies between line1.P1 and line1.P2
				if (pc[3] == GMLineIntersection2d.PointLineClassification.Between)
				{
					intPts.Add( new IntersectionPointData { Line1 = line1, Line2 = null, PointIndex = line2.P2Id } );
				}

			} // if (intType ...

			return intPts;
		} // ComputeLinePairIntersection

		private HashSet<KeyDouble2> GetLinePairsForIntersections( Func<GridLine, GridLine, bool> validateFunc = null )
		{
			var linePairs = new HashSet<KeyDouble2>();

			if (useLineGrid)
			{
				foreach (var cell in lineGrid.Cells)
				{
					var cellLineIndexes = cell.ObjIds.ToArray();
					int cellLinesCount = cellLineIndexes.Count();
					for (int li1Index = 0; li1Index < cellLinesCount - 1; li1Index++)
					{
						int l1Index = cellLineIndexes[li1Index];
						for (int li2Index = li1Index + 1; li2Index < cellLinesCount; li2Index++)
						{
							int l2Index = cellLineIndexes[li2Index];
							// A key is only built with the lower line index first.
							if (l1Index < l2Index)
							{
								if (validateFunc.IsNull() || validateFunc( this.Lines[l1Index], this.Lines[l2Index] ))
								{
									var key = new KeyDouble2( l1Index, l2Index, 1.0 );
									// Two lines that share several cells produce the same pair in
									// each of those cells. The set keeps a single key for them.
									if (!linePairs.Contains( key )) linePairs.Add( key );
								} // if l1 & l2 valid
							} // if (k1 < k2 )
						} // for l2
					} // for l1
				} // for
			} else
			{
				// Without the cell grid, every pair of lines is tested. For n lines that is
				// n*(n-1)/2 pairs.
				for (int lId1 = 0; lId1 < Lines.Count - 1; lId1++)
				{
					int l1Index = lId1;
					for (int lId2 = lId1 + 1; lId2 < Lines.Count; lId2++)
					{
						int l2Index = lId2;
						if (l1Index < l2Index)
						{
							linePairs.Add( new KeyDouble2( lId1, lId2, 1.0 ) );
						} // if (k1 < k2 )
					} // for
				} // for
			}

			return linePairs;
		} // GetLinePairsForIntersections

		private Dictionary<int, HashSet<int>> GetLinePairsForIntersections3_Concurrent( Func<GridLine, GridLine, bool> validateFunc = null )
		{
			var cells = lineGrid.Cells.AsEnumerable().ToList();

			var func = new Func<ch, int, ch>( ( dict, ci ) =>
			{
				var cell = cells[ci];
				var cellLineIndexes = cell.ObjIds.ToArray();
				int cellLinesCount = cellLineIndexes.Count();
				for (int li1Index = 0; li1Index < cellLinesCount - 1; li1Index++)
				{
					int l1Index = cellLineIndexes[li1Index];
					for (int li2Index = li1Index + 1; li2Index < cellLinesCount; li2Index++)
					{
						int l2Index = cellLineIndexes[li2Index];
						if (l1Index < l2Index)
						{
							if (validateFunc.IsNull() || validateFunc( this.Lines[l1Index], this.Lines[l2Index] ))
							{
								// This creates the set on the first pair for l1Index and adds to
								// it afterwards. The set removes pairs found again in other cells.
								dict.AddOrUpdate( l1Index, new HashSet<int> { l2Index }, ( key, val ) => { val.Add( l2Index ); return val; } );
							} // if l1 & l2 valid
						} // if (k1 < k2 )
					} // for l2
				} // for
				return dict;
			} );

			var combineFunc = new Func<ch, ch, ch>( ( tgt, src ) =>
			{
				foreach (var kvp in src)
				{
					// Sets for the same lower index are unioned, so a pair found in cells handled
					// by different partitions appears only once.
					tgt.AddOrUpdate( kvp.Key, kvp.Value, ( key, val ) => { val.UnionWith( kvp.Value ); return val; } );
				}
				return tgt;
			} );

			// Each PLINQ partition starts from its own dictionary, so the per-cell loop needs no
			// locking. The partition results are then merged with combineFunc, and the merged map
			// runs from the lower line index to the set of higher indexes.
			var proc = Enumerable.Range( 0, cells.Count ).AsParallel().Aggregate( () => new ch(), ( dict, i ) => func( dict, i ), ( dict1, dict2 ) => combineFunc( dict1, dict2 ), dict => dict );

			return proc;
		} // GetLinePairsForIntersections3_Concurrent

		private void DebugPrintIntersections( List<IntersectionPointData> intPts )
		{
			Func<IntersectionPointData, int[]> getIds = p =>
			{
				var defId = -1;
				int id1 = Math.Min( ( p.Line1.IsNotNull() ? p.Line1.lineId : defId ), ( p.Line2.IsNotNull() ? p.Line2.lineId : defId ) );
				int id2 = Math.Max( ( p.Line1.IsNotNull() ? p.Line1.lineId : defId ), ( p.Line2.IsNotNull() ? p.Line2.lineId : defId ) );
				return new int[2] { id1, id2 };
			};

			Func<IntersectionPointData, IntersectionPointData, int> comp = ( p1, p2 ) =>
			{
				var ids1 = getIds( p1 );
				int id1_1 = ids1[0];
				int id1_2 = ids1[1];
				var ids2 = getIds( p2 );
				int id2_1 = ids2[0];
				int id2_2 = ids2[1];
				int result =
					id1_1 < id2_1 ?
					-1 :
					(
						id1_1 == id2_1 ?
						(
							id1_2 < id2_2 ? -1 : 1
						)
						: 1
					);
				return result;
			};

			var fileName = string.Format( @"c:\temp\DebugPrintIntersections.{0}.txt", DateTime.Now.Ticks );
			using (var sw = System.IO.File.CreateText( fileName ))
			{
				intPts.Sort( ( a, b ) => comp( a, b ) );
				int ii = 0;
				foreach (var ip in intPts)
				{
					var ids = getIds( ip );
					var int_pt = ( ip.PointIndex == -1 ) ? ip.IntersectionPoint : PointGrid.GetPoint( ip.PointIndex ).Point;
					sw.WriteLine( "[{0,5}] => l1={1}, l2={2} X={3,20:0.000000000000}, Y={4,20:0.000000000000}]", ii++, ids[0], ids[1], int_pt.X, int_pt.Y );
				} // each ip
			}
		} // DebugPrintIntersections

		public IEnumerable<IntersectionPointData> ComputeLineIntersections( Func<GridLine, GridLine, bool> validateFunc = null, Action<object, GMPointGrid2d.GridPoint[], GMPointGrid2d.GridPoint, double> addPointFunc = null )
		{
			// step 1: intersect line pairs to find the intersection points
			var intPts = GetLinePairsForIntersections3_Concurrent( validateFunc )
				.SelectMany( kvp => kvp.Value.Select( v => new { l1 = kvp.Key, l2 = v } ) ) // convert from dictionary to line index pairs
				.Select( lp => new { line1 = this.Lines[lp.l1], line2 = this.Lines[lp.l2], p1 = this.PointGrid[this.Lines[lp.l1].P1Id], p2 = this.PointGrid[this.Lines[lp.l1].P2Id], p3 = this.PointGrid[this.Lines[lp.l2].P1Id], p4 = this.PointGrid[this.Lines[lp.l2].P2Id] } )
				.AsParallel( )
				.SelectMany( lp => ComputeLinePairIntersection( lp.line1, lp.line2, lp.p1, lp.p2, lp.p3, lp.p4 ) ).ToList();

			bool parallelFlag = false;

			if (parallelFlag)
			{
				// step 2: add the intersection points to point grid - can't do this concurrently because the bounds aren't thread safe
				foreach (var intPt in intPts)
				{
					// Overlap results already carry an existing point id. Only true crossings add
					// a new point.
					intPt.PointIndex = intPt.PointIndex == -1 ? this.PointGrid.AddPoint( intPt.IntersectionPoint, null, true ) : intPt.PointIndex;
					// Since grid quantizes the coordinates, let's get back the point from the grid just in case
					intPt.IntersectionPoint = PointGrid.GetPoint( intPt.PointIndex ).Point;
					if (intPt.Line1.IsNotNull())
					{
						intPt.Param1 = intPt.IntersectionPoint.ComputePointOnLineParameter( GetLineGridPoints( intPt.Line1 ).Select( p => p.Point ) );
						intPt.Line1.AddPointOnLine( intPt.PointIndex, intPt.Param1 );
					}
					if (intPt.Line2.IsNotNull())
					{
						intPt.Param2 = intPt.IntersectionPoint.ComputePointOnLineParameter( GetLineGridPoints( intPt.Line2 ).Select( p => p.Point ) );
						intPt.Line2.AddPointOnLine( intPt.PointIndex, intPt.Param2 );
					}
				} // each intPt

				// step 3: sort intersection points on each line - can't put in previous step since a line may have a point added later on
				Lines.ForEach( l => l.SortPointsOnLine() );
			} // if parallelFlag
			else
			{
				// step 2: add the intersection points to point grid 
				var newPts = PointGrid.AddPoints_Concurrent( intPts.Where( ip => ip.PointIndex == -1 ).Select( ip => ip.IntersectionPoint ), true ).ToList();

				// let's assign the indexes of the new points and get back the pts from the grid for the intersection points
				int ipi = 0;
				foreach (var intPt in intPts)
				{
					// New ids are handed out by position. The n-th entry whose PointIndex is -1
					// takes newPts[n], so this loop must walk intPts in the same order as the
					// filter that built newPts.
					intPt.PointIndex = intPt.PointIndex == -1 ? newPts[ipi++] : intPt.PointIndex;
					// The point is read back from the grid because the grid may have quantized it
					// or merged it with an existing point. The line parameters below are then
					// computed from the stored coordinates.
					intPt.IntersectionPoint = PointGrid.GetPoint( intPt.PointIndex ).Point;
					if (intPt.Line1.IsNotNull())
					{
						intPt.Param1 = intPt.IntersectionPoint.ComputePointOnLineParameter( GetLineGridPoints( intPt.Line1 ).Select( p => p.Point ) );
					}
					if (intPt.Line2.IsNotNull())
					{
						intPt.Param2 = intPt.IntersectionPoint.ComputePointOnLineParameter( GetLineGridPoints( intPt.Line2 ).Select( p => p.Point ) );
					}
				} // for each intPt

				// step 3: create callback func to attach aux data to new points
				if (addPointFunc.IsNotNull())
				{
					// The pairs are grouped by point id, so every line meeting at one point is
					// passed to addPointFunc within the same group.
					intPts
						.GroupBy( ip => ip.PointIndex ).AsParallel().ForAll( grp =>
						{
							// For each group(of a single point), ensure that all outgoing lines have the point in their pt set
							foreach (var ip in grp)
							{
								var gp = PointGrid.GetPoint( ip.PointIndex );
								if (ip.Line1.IsNotNull())
								{
									ip.Param1 = ip.IntersectionPoint.ComputePointOnLineParameter( GetLineGridPoints( ip.Line1 ).Select( p => p.Point ) );
									addPointFunc( ip.Line1.GetAuxData(), GetLineGridPoints( ip.Line1 ), gp, ip.Param1 );
								}
								if (ip.Line2.IsNotNull())
								{
									ip.Param2 = ip.IntersectionPoint.ComputePointOnLineParameter( GetLineGridPoints( ip.Line2 ).Select( p => p.Point ) );
									addPointFunc( ip.Line2.GetAuxData(), GetLineGridPoints( ip.Line2 ), gp, ip.Param2 );
								}
							} // each ip
						}
					);

				} // if (addPointFunc.isNotNull())


				// step 4: Since some of these points may be new, let's add them to each line
				intPts.AsParallel().Select( ip => new[] { new { line = ip.Line1, intPt = ip }, new { line = ip.Line2, intPt = ip } } ).SelectMany( newip => newip ).Where( newip => newip.line.IsNotNull() ).GroupBy( newip => newip.line ).ForAll( grp => { int len = grp.Count(); var pts = new List<int>( len ); var pars = new List<double>( len ); foreach (var intPt in grp) { pts.Add( intPt.intPt.PointIndex ); pars.Add( intPt.intPt.Line1 == grp.Key ? intPt.intPt.Param1 : intPt.intPt.Param2 ); } grp.Key.AddPointsOnLine( pts, pars ); grp.Key.SortPointsOnLine(); } );

			} // if (!parallelFlag) - now code is parallel

			return intPts;

		} // ComputeLineIntersections

		public IEnumerable<Tuple<GMPoint2d, double, GridLine, double>> IntersectLineWithGridLines( GMPoint2d p1, GMPoint2d p2 )
		{
			var results = new List<Tuple<GMPoint2d, double, GridLine, double>>();
			var processedLines = new HashSet<GridLine>();

			foreach (var cell in this.ComputeLineCells( p1, p2 ))
			{
				for (int i = 0; i < cell.ObjIds.Count(); i++)
				{
					// A line found in several cells is intersected only once.
					var l = this.Lines[cell.ObjIds.ElementAt( i )];
					if (!processedLines.Contains( l ))
					{
						processedLines.Add( l );
						var linePoints = GetLineEndPoints( l ).ToArray();

						var li = new GMLineIntersection2d( p1.X, p1.Y, p2.X, p2.Y, linePoints[0].X, linePoints[0].Y, linePoints[1].X, linePoints[1].Y );
						var intType = li.Compute();
						if (intType == GMLineIntersection2d.IntersectionType.IntersectingLines)
						{
							var intPoint = li.GetIntersectionPoint();
							var param_l = intPoint.ComputePointOnLineParameter( linePoints );
							var param_1 = intPoint.ComputePointOnLineParameter( new[] { p1, p2 } );
							results.Add( Tuple.Create( intPoint, param_1, l, param_l ) );
						}
						else
						{
							// Nothing for now - we don't have to deal with collinear lines here
						}
					}
				} // for each cell.Obj
			} // foreach cell

			// The hits are ordered by their parameter along p1→p2, which means by their distance
			// from p1.
			results.Sort( ( a, b ) => a.Item2.CompareTo( b.Item2 ) );

			return results;
		} // IntersectLineWithGridLines

		public void Build()
		{
			ComputeLineIntersections( null );
		} // Build

		public double GetYAtXOnLine( double x, GMPoint2d[] linePoints )
		{
			double y = double.NaN;
			// The vertical probe runs past the bounds by the point tolerance, so segments with
			// ends on minY or maxY still cross it. The result is NaN when there is no single
			// crossing, for example with a vertical or parallel segment.
			var xLine = new[] { new GMPoint2d( x, this.Bounds.minY - GMPoint2d.PointEqualTol ), new GMPoint2d( x, this.Bounds.maxY + GMPoint2d.PointEqualTol ) };
			var linePoints_1 = new[] { linePoints[0], linePoints[1], xLine[0], xLine[1] };
			var li = new GMLineIntersection2d( linePoints_1 );
			var intType = li.Compute();
			if (intType == GMLineIntersection2d.IntersectionType.IntersectingLines)
			{
				y = li.GetIntersectionPoint().Y;
			}

			return y;
		} // GetYAtXOnLine

		public double GetXAtYOnLine( double y, GMPoint2d[] linePoints )
		{
			double x = double.NaN;
			// The horizontal probe is built the same way. The result is NaN for horizontal or
			// parallel segments.
			var yLine = new[] { new GMPoint2d( Bounds.minX - GMPoint2d.PointEqualTol, y ), new GMPoint2d( Bounds.maxX + GMPoint2d.PointEqualTol, y ) };
			var linePoints_1 = new[] { linePoints[0], linePoints[1], yLine[0], yLine[1] };
			var li = new GMLineIntersection2d( linePoints_1 );
			var intType = li.Compute();
			if (intType == GMLineIntersection2d.IntersectionType.IntersectingLines)
			{
				x = li.GetIntersectionPoint().X;
			}

			return x;
		} // GetXAtYOnLine

		public double GetHighestYAtX( double x, GMGrid.SplitIndex2d splitIndex )
		{
			var highestYList = new List<double>();
			if (splitIndex.IsNotNull())
			{
				var cells = splitIndex.GetAllGridCellsForValue( 0, x );
				foreach (var cell in cells)
				{
					foreach (int lineIndex in cell.ObjIds)
					{
						var y = GetYAtXOnLine( x, new[] { PointGrid[Lines[lineIndex].P1Id], PointGrid[Lines[lineIndex].P2Id] } );
						if (!double.IsNaN( y )) highestYList.Add( y );
					}
				}
			}
			// The result is NaN when no line in the cells at this x crosses the vertical.
			if (!highestYList.IsEmpty()) return highestYList.Max();

			return double.NaN;

		} // GetHighestYAtX

		public IEnumerable<double> GetAllXsAtY( double y, GMGrid.SplitIndex2d splitIndex )
		{
			var allXsList = new List<double>();
			if (splitIndex.IsNotNull())
			{
				var cells = splitIndex.GetAllGridCellsForValue( 1, y );
				foreach (var cell in cells)
				{
					foreach (int lineIndex in cell.ObjIds)
					{
						var x = GetXAtYOnLine( y, new[] { PointGrid[Lines[lineIndex].P1Id], PointGrid[Lines[lineIndex].P2Id] } );
						if (!double.IsNaN( x )) allXsList.Add( x );
					}
				}
			}
			// The x values are returned in ascending order, so the spans between them can be
			// walked from left to right.
			if (!allXsList.IsEmpty()) return allXsList.OrderBy( x => x ).ToList();

			return allXsList;

		} // GetAllXsAtY

		public GMGrid.SplitIndex2d CreateSplitIndex( double splitIndexGridWidth = 0.0, Func<GMGridCell, GMGridCell> newCellFunc = null )
		{
			return lineGrid.CreateSplitIndex( splitIndexGridWidth, newCellFunc );
		} // CreateSplitIndex()

		// numIndexes indicates how many indexes this should create
		public GMGrid.SplitIndex2d[] CreateMultipleSplitIndexes( int numIndexes, Func<GMGridCell, GMGridCell[]> splitCellFunc )
		{
			return lineGrid.CreateMultipleSplitIndexes( numIndexes, splitCellFunc );
		} // CreateSplitIndex()


		public void GetClippedGridLines( Bounds gridBounds, bool clipHorz, bool clipVert, GMPoint2d gridTI, out List<GMLine2d> VLines, out List<GMLine2d> HLines )
		{
			// First of all create a spliting index for faster computations
			var splitIndex = this.CreateSplitIndex();

			VLines = new List<GMLine2d>();
			foreach (var p in GMVector2d.XAxis.GridPointsAlong( gridBounds.BottomLeft, gridTI.X, gridBounds.Width ))
			{
				var botY = gridBounds.minY;
				var topY = gridBounds.maxY;
				// If we should clip out the vertical lines that go above the polygon boundaries
				if (clipVert)
				{
					// Type I exposed edges - for lines if higher than the polygon's top boundary, clip it off
					if (double.IsNaN( topY = GetHighestYAtX( p.X, splitIndex ) ))
					{
						topY = gridBounds.maxY;
					}
				}
				// We'll only add the line if the top point is higher of meshing area
				if (!double.IsNaN( topY ) && topY > botY) VLines.Add( new GMLine2d( p, new GMPoint2d( p.X, topY ) ) );

			} // foreach x

			HLines = new List<GMLine2d>();
			foreach (var p in GMVector2d.YAxis.GridPointsAlong( gridBounds.BottomLeft, gridTI.Y, gridBounds.Height ))
			{
				var potentialLinePoints = new List<GMPoint2d>();
				if (clipHorz)
				{
					var allXs = new List<double>();
					// The grid bounds are added on both sides so the first and last spans reach
					// the edges of the grid. With crossings at 3 and 7 in bounds 0..10, the spans
					// are [0,3], [3,7] and [7,10].
					allXs.Add( gridBounds.minX );
					allXs.AddRange( GetAllXsAtY( p.Y, splitIndex ).Distinct( new Utils.GMCoordinateComparer() ) );
					allXs.Add( gridBounds.maxX );

					// We will clip the horizontal line to see if it is within a severed region - we do this with single orthogonal line
					GMPoint2d currLinePoint = new GMPoint2d( double.NaN, double.NaN );
					for (int ixIndex = 0; ixIndex < allXs.Count - 1; ixIndex++)
					{
						var startX = allXs[ixIndex];
						var endX = allXs[ixIndex + 1];
						var highestYAtStartX = GetHighestYAtX( startX, splitIndex );
						var highestYAtEndX = GetHighestYAtX( endX, splitIndex );
						// Testing the midpoint as well as both ends keeps a span whose boundary
						// rises above this y only between the two crossing x values.
						var highestYAtMidX = GetHighestYAtX( ( startX + endX ) * 0.5, splitIndex );
						// If any one of these lies within polygon region
						if ((!double.IsNaN( highestYAtStartX ) && highestYAtStartX > p.Y) || ((!double.IsNaN( highestYAtEndX ) && highestYAtEndX > p.Y) || (!double.IsNaN( highestYAtMidX ) && highestYAtMidX > p.Y)))
						{
							// Temporary line created
							var newLinePoint = new GMPoint2d( startX, endX );

							if (double.IsNaN( currLinePoint.X ))
							{
								currLinePoint = newLinePoint;
							}
							// Else if it's not a continuous line, add a new point to list of lines
							else if (!MathUtils.FuzzyEquals( startX, currLinePoint.Y ))
							{
								// Add current line point and start a new point
								potentialLinePoints.Add( currLinePoint );
								currLinePoint = newLinePoint;
							}
							// Otherwise line points can be merged together into one line - NOTE startX == currLinePoint.Y
							else
							{
								currLinePoint.Y = endX;
							}
						} // if In severed region

					} // ixIndex

					// add the final line point
					if (!double.IsNaN( currLinePoint.X ))
					{
						potentialLinePoints.Add( currLinePoint );
					}

					// now let's try to snap the horizontal line ends to intersections with vertical grid points with same Y move the vertical offset to extend a little - should not be necessary as bounds will be exp-eded outside
					if (gridBounds.minX < this.Bounds.minX)
					{
						potentialLinePoints.Add( new GMPoint2d( gridBounds.minX, MathUtils.ClosestLowerMultiple( this.Bounds.minX, gridTI.X ) ) );
					}
					if (gridBounds.maxX > this.Bounds.maxX)
					{
						potentialLinePoints.Add( new GMPoint2d( MathUtils.ClosestHigherMultiple( this.Bounds.maxX, gridTI.X ), gridBounds.maxX ) );
					}
				}
				// Else simply add whole gridded line in adaptive grid
				else
				{
					potentialLinePoints.Add( new GMPoint2d( gridBounds.minX, gridBounds.maxX ) );
				}
				// Now add any line points to the list of lines
				for (int pi = 0; pi < potentialLinePoints.Count; pi++)
				{
					var potLine = potentialLinePoints[pi];
					var potLineX1 = potLine.X;
					// The end x is stored in Y, following the span packing used above.
					var potLineX2 = potentialLinePoints[pi].Y; // Y has the second coord
					HLines.Add( new GMLine2d( new GMPoint2d( potLineX1, p.Y ), new GMPoint2d( potLineX2, p.Y ) ) );
				} // for pi

			} // foreach y

		} // GetClippedGridLines()


		public string DumpGrid()
		{
			var gstr = lineGrid.DumpGrid();
			return gstr;
		}
	}
}
