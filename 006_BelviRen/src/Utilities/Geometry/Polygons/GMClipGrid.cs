/*
 * Splits a line segment against a closed polygon and classifies points as inside, outside or on
 * its boundary, using a uniform grid of the polygon's edges to limit which edges are tested. The
 * constructor closes the polygon, puts its edges in a GMLineGrid2d, and builds a split index and
 * the area; every later query reads this state and changes none of it. PointInPolygon casts a
 * horizontal ray to the right and counts edge crossings by parity. ClipLine gathers the segment's
 * crossings with the edges, sorts them along the segment and alternates inside and outside pieces,
 * calling PointInPolygon to find the state of the first piece.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelviRen.Utilities.BaseGeometry;

namespace BelviRen.Utilities.Geometry.Polygons
{
    using MoreLinq;
    using static BelviRen.Utilities.MiscExtensions;

    public class GMClipGrid
    {
        GMLineGrid2d clipGrid;
        Bounds clipBounds;
        /// <summary>
        /// Built once from the filled grid; PointInPolygon asks it for the cells matched to the
        /// query point's Y value, so only edges near the ray's row are tested.
        /// </summary>
        GMGrid.SplitIndex2d splitIndex;
        GMPoint2d[] clipPolygon;
        double area;

        public double Area => this.area;
        public Bounds ClipBounds => this.clipBounds;

        public GMClipGrid(IEnumerable<GMPoint2d> clipPoly, double useGridWidth)
        {
            // Closing the polygon makes the edge from the last point back to the first both a grid
            // line and part of the area sum.
            this.clipPolygon = Utils.ClosePolygon(clipPoly).ToArray();
            this.clipGrid = new GMLineGrid2d(useGridWidth);
            this.clipGrid.AddLines(this.clipPolygon);
            this.clipBounds = this.clipGrid.Bounds;
            // Created after every edge is added, so the index covers every edge.
            this.splitIndex = this.clipGrid.CreateSplitIndex();
            GMPoint2d centroid;
            // Only the area is kept; the centroid is thrown away.
            Utils.AreaAndCentroidByPoints(this.clipPolygon, out area, out centroid);
        }

        public PointPolygonRelationship PointInPolygon(GMPoint2d pt)
        {
            var pointPolyRel = PointPolygonRelationship.Unknown;
            // Stays Unknown when there is no grid or its bounds are empty; a point outside the
            // polygon's bounds is Outside without any edge test.
            if (this.clipGrid.IsNotNull() && !this.clipGrid.Bounds.IsEmpty())
            {
                pointPolyRel = PointPolygonRelationship.Outside;
                if (this.clipBounds.IsPointInside(pt))
                {
                    // The ray's far end lies two grid widths past maxX, so it reaches beyond every
                    // edge to the right of the point.
                    GMPoint2d[] horzQueryLine = { pt, new GMPoint2d(this.clipBounds.maxX + 2.0 * this.clipGrid.GridWidth, pt.Y) };
                    var gridCells = this.splitIndex.GetAllGridCellsForValue(1, pt.Y).ToList();
                    int numCrosses = 0;
                    // One edge can lie in several cells; without this set it would be counted once
                    // per cell and flip the parity.
                    HashSet<int> objIdsChecked = new HashSet<int>();
                    // The On check in the loop condition stops the outer loop after the inner
                    // break.
                    for (int i = 0; i < gridCells.Count && pointPolyRel != PointPolygonRelationship.On; i++)
                    {
                        var gridCell = gridCells[i];
                        if (gridCell.IsNotNull())
                        {
                            for (int j = 0; j < gridCell.ObjIds.Count(); j++)
                            {
                                var objId = gridCell.ObjIds.ElementAt(j);
                                var clipEdge = this.clipGrid.GetLineEndPoints(objId).ToArray();
                                if (!objIdsChecked.Contains(objId))
                                {
                                    objIdsChecked.Add(objId);
                                    var res = IntersectHorzLineAndClipEdge(horzQueryLine, clipEdge);
                                    if (res == -1)
                                    {
                                        pointPolyRel = PointPolygonRelationship.On;
                                        break;
                                    }
                                    else
                                    {
                                        numCrosses += res;
                                    }
                                }
                            }
                        }
                    }
                    if (pointPolyRel != PointPolygonRelationship.On)
                    {
                        // Odd parity means inside: for a square, a point in the middle crosses
                        // only the right edge (1, Inside), while a point left of the square but
                        // within its bounds crosses both sides (2, Outside).
                        pointPolyRel = numCrosses % 2 == 0 ? PointPolygonRelationship.Outside : PointPolygonRelationship.Inside;
                    }
                }
            }
            return pointPolyRel;
        }

        /// <summary>
        /// Returns -1 when the ray's start lies on the edge, else 1 or 0 crossings.
        /// </summary>
        int IntersectHorzLineAndClipEdge(GMPoint2d[] horzQueryLine, GMPoint2d[] clipEdge)
        {
            int numIntersects = 0;
            GMPoint2d[] endpts = { clipEdge[0], clipEdge[1], horzQueryLine[0], horzQueryLine[1] };
            GMLineIntersection2d intersectPtCalc = new GMLineIntersection2d(endpts);
            var res = intersectPtCalc.Compute();
            if (res == GMLineIntersection2d.IntersectionType.IntersectingLines)
            {
                GMPoint2d intersectPt = intersectPtCalc.GetIntersectionPoint();
                if (intersectPt.EqualPoint(horzQueryLine[0]))
                {
                    // the point is on the clip edge
                    numIntersects = -1;
                }
                else if (intersectPt.EqualPoint(clipEdge[0]))
                {
                    // A hit on an edge end counts only if the edge's other end is below the ray.
                    // Where the ray passes through a vertex joining a descending and a rising
                    // edge, the total is 1; at a peak with both edges below it is 2 and at a
                    // valley 0, so parity changes only when the boundary truly crosses.
                    numIntersects = clipEdge[1].Y < horzQueryLine[0].Y ? 1 : 0;
                }
                else if (intersectPt.EqualPoint(clipEdge[1]))
                {
                    numIntersects = clipEdge[0].Y < horzQueryLine[0].Y ? 1 : 0;
                }
                else
                {
                    numIntersects = 1;
                }
            }

            return numIntersects;
        }

        /// <summary>
        /// Only the first two points are used, so linePts needs at least two. Each result holds a
        /// piece and its start and end parameters along the segment, 0 at the first point and 1 at
        /// the second.
        /// </summary>
        public IEnumerable<Tuple<GMLine2d, double, double>> ClipLine(IEnumerable<GMPoint2d> linePts, ClipType clipType)
        {
            List<Tuple<GMLine2d, double, double>> clippedLinesOutside = new List<Tuple<GMLine2d, double, double>>();
            List<Tuple<GMLine2d, double, double>> clippedLinesInside = new List<Tuple<GMLine2d, double, double>>();
            if (this.clipGrid.IsNotNull() && !this.clipGrid.Bounds.IsEmpty())
            {
                // Seeding both ends with parameters 0 and 1 makes the pieces between sorted points
                // cover the whole segment.
                List<Tuple<GMPoint2d, double>> intersectionPoints = new List<Tuple<GMPoint2d, double>>()
                {
                    Tuple.Create(linePts.ElementAt(0),0.0),
                    Tuple.Create(linePts.ElementAt(1),1.0)
                };
                HashSet<int> objIdsChecked = new HashSet<int>();
                // Only edges in the cells the segment passes through are tested, each once thanks
                // to objIdsChecked.
                foreach (var gridCell in this.clipGrid.ComputeLineCells(linePts.ElementAt(0), linePts.ElementAt(1)))
                {
                    for (int j = 0; j < gridCell.ObjIds.Count(); j++)
                    {
                        var objId = gridCell.ObjIds.ElementAt(j);
                        var clipEdge = this.clipGrid.GetLineEndPoints(objId).ToArray();
                        if (!objIdsChecked.Contains(objId))
                        {
                            objIdsChecked.Add(objId);
                            var res = IntersectLineAndClipEdge(linePts.ToArray(), clipEdge);
                            if (res.IsNotNull())
                            {
                                var param = Utils.ComputePointOnLineParameter(res, linePts);
                                intersectionPoints.Add(Tuple.Create(res, param));
                            }
                        }
                    }
                }

                // Sorting by parameter orders the points from the segment's start to its end, so
                // consecutive points bound one piece.
                intersectionPoints = intersectionPoints.OrderBy(tup => tup.Item2).ToList();
                PointPolygonRelationship outInRel = PointInPolygon(intersectionPoints[0].Item1);
                // If the start lies on the boundary its state says nothing about the first piece,
                // so the first piece's midpoint is tested.
                if (outInRel == PointPolygonRelationship.On || outInRel == PointPolygonRelationship.Unknown)
                {
                    outInRel = PointInPolygon(GMPoint2d.MidPoint(intersectionPoints[0].Item1, intersectionPoints[1].Item1));
                }
                bool isInside = outInRel == PointPolygonRelationship.Inside;
                {
                    // The state flips at every point, even after a piece too short to keep, so a
                    // vertex recorded twice leaves the state unchanged.
                    for (int i = 0; i < intersectionPoints.Count() - 1; i++)
                    {
                        GMLine2d line = new GMLine2d(intersectionPoints[i].Item1, intersectionPoints[i + 1].Item1);
                        if (line.Length() > GMPoint2d.PointEqualTol)
                        {
                            Tuple<GMLine2d, double, double> lineInfo = Tuple.Create(line, intersectionPoints[i].Item2, intersectionPoints[i + 1].Item2);
                            if (isInside)
                            {
                                // Pieces inside the polygon go to clippedLinesOutside and pieces
                                // outside go to clippedLinesInside.
                                clippedLinesOutside.Add(lineInfo);
                            }
                            else
                            {
                                clippedLinesInside.Add(lineInfo);
                            }
                        }
                        isInside = !isInside;
                    }
                }
            }
            // clipInside returns the outside pieces; any other clip type returns the inside
            // pieces. Both lists are empty when there is no grid or its bounds are empty.
            return clipType != ClipType.clipInside ? clippedLinesOutside : clippedLinesInside;
        }

        /// <summary>
        /// Returns NullPoint when the edge adds no crossing point.
        /// </summary>
        GMPoint2d IntersectLineAndClipEdge(GMPoint2d[] line, GMPoint2d[] clipEdge)
        {
            GMPoint2d intersectPt = GMPoint2d.NullPoint;
            GMPoint2d[] endpts = { clipEdge[0], clipEdge[1], line[0], line[1] };
            GMLineIntersection2d intersectPtCalc = new GMLineIntersection2d(endpts);
            var res = intersectPtCalc.Compute();
            if (res == GMLineIntersection2d.IntersectionType.IntersectingLines)
            {
                GMPoint2d interPt = intersectPtCalc.GetIntersectionPoint();
                if (interPt.EqualPoint(clipEdge[0]))
                {
                    // At an edge end the point is kept only if the edge's other end lies right of
                    // the line. Two edges meeting at a vertex the line crosses keep it once; if
                    // both far ends lie to the right it is kept twice and yields a zero-length
                    // piece, and if both lie to the left it is dropped.
                    intersectPt = clipEdge[1].GetOrientaionWRTLine(line) == PointLineRelationship.RightOf ? interPt : GMPoint2d.NullPoint;
                }
                else if (interPt.EqualPoint(clipEdge[1]))
                {
                    // the point is on the clip edge
                    intersectPt = clipEdge[0].GetOrientaionWRTLine(line) == PointLineRelationship.RightOf ? interPt : GMPoint2d.NullPoint;
                }
                else
                {
                    intersectPt = interPt;
                }
            }

            return intersectPt;
        }
    }
}
