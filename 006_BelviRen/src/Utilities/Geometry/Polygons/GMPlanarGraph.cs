using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using SybeTraAppUtils;

using BelviRen.Utilities;
using BelviRen.Utilities.BaseGeometry;
using BelviRen.Utilities.Geometry;
using MoreLinq;

namespace BelviRen.Utilities.Geometry.Polygons
{
    /// <summary>
    /// A graph computation class that represents a (well formed) planar graph
    /// and that can be used to calculate and extract its faces.
    /// </summary>
    public class GMPlanarGraph
    {
        private GMLineGrid2d grid;

        //Helps generate unique edge ids
        private int _edgeCounter = 0;

        //Helps generate unique face ids
        private int _faceCounter = 0;

        //Helps generate unique contour ids
        private int _contourCounter = 0;


        /// <summary>
        /// Vertex class that represents graph nodes. A vertex holds
        /// information about its outgoing edges and a reference to the
        /// grid point from the grid being processed.
        /// </summary>
        public class Vertex
        {
            public int PointId { get; set; } //index into the point grid

            public List<HalfEdge> Edges { get; set; } //Outgoing half egdes...organized in increasing azimuth ccw order

            public Vertex(int pid)
            {
                PointId = pid;
                Edges = new List<HalfEdge>();
            }

            /// <summary>
            /// Returns the edges of this vertex, starting with an edge
            /// with the given index
            /// </summary>
            /// <param name="startIndex"></param>
            /// <returns></returns>
            public IEnumerable<HalfEdge> EdgesStartingAt(int startIndex)
            {
                int n = Edges.Count;
                for (int i = 0; i < n; i++)
                {
                    // For four edges and start 2 this yields the edges at 2, 3, 0, 1.
                    yield return Edges[(i + startIndex) % n];
                }
            }

            public int NextEdgeIndex(int i)
            {
                return (i + 1) % Edges.Count;
            }

            public int NextEdgeIndex(HalfEdge he)
            {
                return NextEdgeIndex(EdgeIndex(he));
            }

            public HalfEdge NextEdge(int i)
            {
                return Edges[NextEdgeIndex(i)];
            }

            public HalfEdge NextEdge(HalfEdge he)
            {
                return NextEdge(EdgeIndex(he));
            }

            public int PrevEdgeIndex(int i)
            {
                // Index 0 wraps to the last edge, matching the wrap in NextEdgeIndex.
                if (i == 0)
                    return Edges.Count - 1;
                else
                    return i - 1;
            }

            public int PrevEdgeIndex(HalfEdge he)
            {
                return PrevEdgeIndex(EdgeIndex(he));
            }

            public HalfEdge PrevEdge(int i)
            {
                return Edges[PrevEdgeIndex(i)];
            }

            public HalfEdge PrevEdge(HalfEdge he)
            {
                return PrevEdge(EdgeIndex(he));
            }

            /// <summary>
            /// Returns index of given edge in the list of outgoing
            /// edges
            /// </summary>
            /// <param name="he"></param>
            /// <returns></returns>
            public int EdgeIndex(HalfEdge he)
            {
                // Lookup is by reference and returns -1 when the edge is not in the list; the edge
                // helpers that take an edge then work on an invalid index.
                return Edges.FindIndex(e => ReferenceEquals(e, he));
            }

            /// <summary>
            /// Removes an edge from the vertex edge list based on its index.
            /// </summary>
            /// <param name="index"></param>
            public void RemoveEdge(int index)
            {
                Edges.RemoveAt(index);
            }

            /// <summary>
            /// Removes an edge from the vertex edge list
            /// </summary>
            /// <param name="he"></param>
            public void RemoveEdge(HalfEdge he)
            {
                Edges.Remove(he);
            }
        }

        /// <summary>
        /// Half egde class that represents graph edges.
        /// Each graph edge is a pair of oppositely oriented (CW vs CCW)
        /// half edges. A half edge holds information about its end vertex.
        /// A half edge also holds a back reference to its face........this allows
        /// an efficient way to compute boundary faces stored crockwise exception
        /// for the outermost boundary which will always be counter-clockwise.
        /// A half edge may also hold user data provided to it while we are
        /// building the graph. This data may include information about the line that
        /// the half edge represents in the grid.
        /// </summary>
        public class HalfEdge
        {
            public Vertex VertexTo { get; set; } //This is the vertex that the half edge points to

            public HalfEdge Twin { get; set; } //Each edge has an opposite edge called its twin

            public List<object> AuxData { get; set; } //this is auxilary data that may be associated with this edge - say the line that it represents
            
            public Face Face { get; set; }  //An edge can be part of at most one face
            
            public int EdgeId { get; set; } //Iso 0, 1---next index of edge to be produced at time of creation

            public HalfEdge(Vertex v, int edgeId, object lineInfo)
            {
                VertexTo = v;
                EdgeId = edgeId;
                // Only a non-null line info creates the list, so AuxData stays null on the twin
                // built without line data.
                if (lineInfo.IsNotNull())
                    AuxData = new List<object>() {lineInfo};
            }

            public void DetachFromVertex(Vertex v)
            {
                if (v.IsNotNull())
                    v.RemoveEdge(this);
            }

            public void DetachFromFace()
            {
                if (Face.IsNotNull())
                    Face.RemoveEdge(this);
                Face = null;
            }

            public void Remove(bool removeTwin = true, bool removeFromFace = true)
            {
                // This edge is stored in the outgoing list of the vertex its twin points to, so
                // that is the vertex it is detached from.
                DetachFromVertex(Twin.IsNotNull() ? Twin.VertexTo : null);
                if (removeFromFace)
                    DetachFromFace();
                // The twin's vertex link is cleared only after both detach calls have used it,
                // because DetachFromVertex needs the vertex to find the list.
                if (removeTwin && Twin.IsNotNull())
                {
                    Twin.DetachFromVertex(this.VertexTo);
                    if (removeFromFace)
                        Twin.DetachFromFace();
                    Twin.VertexTo = null;
                }
                // Clearing the links last leaves both half edges unreachable from the graph and
                // from each other.
                VertexTo = null;
                Twin = null;
            }

            /// <summary>
            /// Returns comparison of two edges with reference to a pivot starting vertex of a ccw cycle
            /// </summary>
            /// <param name="grid"></param>
            /// <param name="pivot"></param>
            /// <param name="other"></param>
            /// <returns></returns>
            public int CompareToCCW(GMLineGrid2d grid, Vertex pivot, HalfEdge other)
            {
                double thisTeta = Utils.Theta(grid.GetPoint(pivot.PointId), grid.GetPoint(this.VertexTo.PointId));
                double otherTeta = Utils.Theta(grid.GetPoint(pivot.PointId), grid.GetPoint(other.VertexTo.PointId));
                return thisTeta.CompareTo(otherTeta);
            }

            /// <summary>
            /// Returns comparison of two edges with reference to a pivot starting
            /// vertex with reference to the azimuth of the edge.
            /// </summary>
            /// <param name="grid"></param>
            /// <param name="pivot"></param>
            /// <param name="other"></param>
            /// <returns></returns>
            public int CompareByAzm(GMLineGrid2d grid, Vertex pivot, HalfEdge other)
            {
                double thisAzm = Utils.ApproxAzm(grid.GetPoint(pivot.PointId), grid.GetPoint(this.VertexTo.PointId));
                double otherAzm = Utils.ApproxAzm(grid.GetPoint(pivot.PointId), grid.GetPoint(other.VertexTo.PointId));
                return thisAzm.CompareTo(otherAzm);
            }

            public int CompareByInverseAzm(GMLineGrid2d grid, Vertex pivot, HalfEdge other)
            {
                double thisAzm = Utils.ApproxInverseAzm(grid.GetPoint(pivot.PointId), grid.GetPoint(this.VertexTo.PointId));
                double otherAzm = Utils.ApproxInverseAzm(grid.GetPoint(pivot.PointId), grid.GetPoint(other.VertexTo.PointId));
                return thisAzm.CompareTo(otherAzm);
            }

            /// <summary>
            /// Returns the auxData for this edge....the auxdata is kept on only one of the twin halfedges
            /// so we check that appropriately.
            /// </summary>
            /// <returns></returns>
            public IEnumerable<Object> GetAuxData()
            {
                // Aux data is created only on the half edge built from the first line seen, so a
                // lookup on either twin falls back to the other one; an empty list comes back when
                // neither has any.
                if (!this.AuxData.IsNull())
                    return this.AuxData;
                else if (!Twin.AuxData.IsNull())
                    return Twin.AuxData;
                else return new List<Object>();
            }

            /// <summary>
            /// Updates the aux data at the given index with the new aux data
            /// </summary>
            /// <param name="index"></param>
            /// <param name="newAuxData"></param>
            public void UpdateAuxData(int index, Object newAuxData)
            {
                AuxData[index] = newAuxData;
            }
        }

        /// <summary>
        /// A Face is defined by a ccw cycle of edges. Each edge or its twin
        /// may define up two faces at most.......the face to its left which is always
        /// defined by a cw cycle or the face to its right which is always defined by a ccw cycle
        /// in the case of the outermost bounding face. All faces except the outermost face will
        /// have negative area.
        /// </summary>
        public class Face
        {
            public const int NullColor = -1;

            public List<HalfEdge> Edges { get; set; } //list of edges that define this face

            public object FaceData { get; set; } //any data that may be associated with a face say from the extracting client

            public int FaceId { get; set; } //auto generated by the planar graph

            public double Area { get; set; } //Area is positive for counter clockwise orientation.

            public int FaceColor { get; set; } //Extracting client may need to distinguish faces by color

            public double Elevation { get; set; } //support for topo maps

            //---Aux data to help with hit testing...faces by donuts or by parent containment list
            public List<Face> ContainedFaces { get; set; } //These are faces that are contained within this face
            public Face ParentContainer { get; set; } //This is the face that contains this face.

            public GMPoint2d InsidePoint { get; set; }

            public Face(int defaultFaceColor = Face.NullColor)
            {
                Edges = new List<HalfEdge>();
                FaceColor = defaultFaceColor;
                ContainedFaces = new List<Face>();
                ParentContainer = null;
                Area = Double.NaN;
                InsidePoint = GMPoint2d.NullPoint;
                Elevation = 0.0;
            }

            public void AddEdge(HalfEdge he)
            {
                Edges.Add(he);
            }

            public void SetFaceForAllEdges()
            {
                Edges.ForEach(he =>
                {
                    he.Face = this;
                });
            }

            public void RemoveAllEdges()
            {
                while (Edges.Count > 0)
                {
                    // Remove detaches the edge from this face, so the list shrinks each pass and
                    // the loop ends; the twins are removed too and leave their own faces.
                    Edges[Edges.Count - 1].Remove();
                }
            }

            public int GetEdgeIndex(HalfEdge he)
            {
                return Edges.FindIndex(e => ReferenceEquals(e, he));
            }

            public void RemoveEdge(HalfEdge he)
            {
                var index = GetEdgeIndex(he);
                if (index >= 0)
                    Edges.RemoveAt(index);
            }

            /// <summary>
            /// Returns True if any of the neighbors of this face is null or has a different
            /// face color, meaning that this face is part of a boundary of the graph
            /// </summary>
            /// <returns></returns>
            public bool IsBoundaryFace()
            {
                // A null entry stands for an edge with no twin or whose twin has no face, which
                // also counts as a boundary.
                return GetNeighborFaces().Any(nbr => (nbr.IsNull() || (nbr.FaceColor != FaceColor)));
            }

            /// <summary>
            /// Returns the signed area of the polygon, with the sign being a positive value for
            /// counter clockwist orientation.......ie: boundary edges will give a negative area.
            /// </summary>
            /// <returns></returns>
            public double ComputeArea(GMLineGrid2d grid, bool forceRecompute = false)
            {
                // Area starts as NaN, so the first call always computes it; later calls reuse the
                // cached value unless forceRecompute is set.
                if (Double.IsNaN(Area) || forceRecompute)
                {
                    var area = 0.0;
                    var centroid = GMPoint2d.NullPoint;
                    // The points follow the edge order, so the sign of the area gives the
                    // orientation: positive for counter-clockwise, negative for the clockwise
                    // inner faces.
                    var points = PointList(grid).ToArray(); //only interested in outer boundary for face area computation
                    var retVal = Utils.AreaAndCentroidByPoints(points, out area, out centroid);
                    // On a non-zero result Area and InsidePoint keep their previous values, which
                    // may still be NaN and the null point.
                    if (retVal == 0) //succcess
                    {
                        Area = area;
                        // The inside point depends on the orientation, so it is passed whether the
                        // area came out positive.
                        InsidePoint = Utils.CalculatePolygonInsidePoint(points, Area > 0);
                    }
                }
                return Area;
            }

            /// <summary>
            /// Returns the actual points on this face by using the point grid.
            /// </summary>
            /// <param name="grid"></param>
            /// <returns></returns>
            public IEnumerable<GMPoint2d> PointList(GMLineGrid2d grid)
            {
                return GridPointList(grid).Select(gridPt => gridPt.Point);
            }

            public IEnumerable<GMPoint2d> PointList(GMPlanarGraph planarGraph)
            {
                return PointList(planarGraph.grid);
            }

            /// <summary>
            /// Returns the grid points on this face.
            /// </summary>
            /// <param name="planarGraph"></param>
            /// <returns></returns>
            public IEnumerable<GMPointGrid2d.GridPoint> GridPointList(GMPlanarGraph planarGraph)
            {
                return GridPointList(planarGraph.grid);
            }

            /// <summary>
            /// Returns the grid points on this face.
            /// </summary>
            /// <param name="grid"></param>
            /// <returns></returns>
            public List<GMPointGrid2d.GridPoint> GridPointList(GMLineGrid2d grid)
            {
                return GetVertices().Select(v => grid.GetGridPoint(v.PointId)).ToList();
            }

            ///<summary>
            ///Returns the vertices of the bounding face for this face.
            ///</summary>
            ///<remarks>
            ///Vertices are the ending vertices of each halfedge for this face.....the computation
            ///for the points however must start from the halfedge ending vertex and ignore the 
            ///first end vertex. Otherwise, the area computation will pick up the first edge twice
            ///boundaries with positive area (in our graph library - counter clockwise orientation)
            ///is added twice and negatively oriented boundaries (CW orientation) is substracted twice.
            ///</remarks>
            public IEnumerable<Vertex> GetVertices()
            {
                var vertices = new List<Vertex>();
                var count = Edges.Count;
                if (count > 0)
                {
                    // The last edge's end vertex comes first, and the loop stops one short, so
                    // each vertex appears once; for edges ending at A, B, C the list is C, A, B.
                    // Starting from any other position would count one edge twice in the area sum.
                    vertices.Add(Edges[count-1].VertexTo); //Add very first ending vertex
                    for (int i = 0; i < count-1; i++)
                    {
                        vertices.Add(Edges[i].VertexTo);
                    }
                }
                return vertices;
            }

            /// <summary>
            /// Returns the faces that neighbor this face.
            /// </summary>
            /// <returns></returns>
            public IEnumerable<Face> GetNeighborFaces()
            {
                var neighborFaces = new List<Face>();
                foreach (var edge in Edges) //go around this boundary
                {
                    if (edge.Twin.IsNotNull() && edge.Twin.Face.IsNotNull())
                        neighborFaces.Add(edge.Twin.Face);
                    else
                        neighborFaces.Add(null);                        
                }
                // Distinct keeps at most one null entry and one entry per neighboring face.
                return neighborFaces.Distinct(); //dont want any duplicate faces
            }

            /// <summary>
            /// This walks the polygon in the direction of the face orientation and calculates
            /// an on line offset by argument (distance). *Without* creating new points on this
            /// offset.
            /// </summary>
            /// <param name="planarGraph"></param>
            /// <param name="distance">The distance to offset by</param>
            /// <returns></returns>
            public IEnumerable<GMPoint2d> CalculateInsideOffset(GMPlanarGraph planarGraph, double distance)
            {
                // The negative distance makes the offset go inward; its sign follows the
                // orientation handled inside the offset routine.
                return Utils.CalculatePolygonOffset(PointList(planarGraph), -Math.Abs(distance));
            }

            public IEnumerable<GMPoint2d> CalculateOutsideOffset(GMPlanarGraph planarGraph, double distance)
            {
                return Utils.CalculatePolygonOffset(PointList(planarGraph), Math.Abs(distance));
            }

            public static List<Face> GetFaceTree(Face f)
            {
                var fTree = new List<Face>();
                fTree.Add(f);
                foreach (var ff in f.ContainedFaces)
                {
                    fTree.AddRange(GetFaceTree(ff));
                }
                return fTree;
            }
        }

        /// <summary>
        /// Contours are isolines. Conceptually they represent a grouping of
        /// 'connected' points on lines in the grid. Contours only contain
        /// vertex information; they do not materialize edges/halfedges
        /// as the Face class does.
        /// </summary>
        public class Contour
        {
            public List<Vertex> Vertices { get; set; }
            public double Elevation {get;set;} 
            public bool IsClosed { get; set; }
            public int ContourId { get; set; } //auto generated by the planar graph

            public Contour(Vertex start = null)
            {
                Vertices = start.IsNotNull() ? new List<Vertex>() {start} : new List<Vertex>();
                Elevation = 0.0;
                IsClosed = false;
            }

            public void AddVertex(Vertex v)
            {
                Vertices.Add(v);
            }

            public IEnumerable<GMPoint2d> PointList(GMLineGrid2d grid)
            {
                return GridPointList(grid).Select(gridPt => gridPt.Point);
            }

            public IEnumerable<GMPoint2d> PointList(GMPlanarGraph planarGraph)
            {
                return PointList(planarGraph.grid);
            }

            /// <summary>
            /// Returns the grid points of this contour.
            /// </summary>
            /// <param name="planarGraph"></param>
            /// <returns></returns>
            public IEnumerable<GMPointGrid2d.GridPoint> GridPointList(GMPlanarGraph planarGraph)
            {
                return GridPointList(planarGraph.grid);
            }

            /// <summary>
            /// Returns the grid points of this contour.
            /// </summary>
            /// <param name="grid"></param>
            /// <returns></returns>
            public List<GMPointGrid2d.GridPoint> GridPointList(GMLineGrid2d grid)
            {
                return Vertices.Select(v => grid.GetGridPoint(v.PointId)).ToList();
            }
        }

        /// <summary>
        /// A helper class that can be used to keep track of which edges have
        /// been marked or not. This can be useful especially for the face extraction
        /// process. 
        /// </summary>
        /// <remarks>
        /// Normally we would want to
        /// keep mutation away from the graph data structure so that it is immutable.
        /// The edges do keep track of the face they belong - originally, this was
        /// intended to support use cases of traversing face boundaries when clients
        /// would need some kind of marching algorithm.......then again, the client
        /// can use a traversal helper object similar to this.
        /// </remarks>
        public class TraversalHelper
        {
            private BitArray _traversed;
            private GMPlanarGraph _planarGraph;

            public TraversalHelper(GMPlanarGraph planarGraph)
            {
                _planarGraph = planarGraph;
                // The bit array is sized from the edge counter when the helper is made, so edges
                // added after that point would index past its end.
                _traversed = new BitArray(planarGraph._edgeCounter, false);
            }

            public bool IsEdgeTraversed(HalfEdge he)
            {
                // Edge ids index the bit array directly; they are dense from zero because every
                // half edge takes the next counter value.
                return _traversed[he.EdgeId];
            }

            public void SetEdgeTraversed(HalfEdge he, bool setTwinTraversed = false)
            {
                _traversed[he.EdgeId] = true;
                if (setTwinTraversed && he.Twin.IsNotNull())
                {
                    _traversed[he.Twin.EdgeId] = true;
                }
            }

            public HalfEdge FindFirstUnMarkedHalfEdge(Vertex v)
            {
                return (v.Edges.Find(e => !_traversed[e.EdgeId]));
            }

            public HalfEdge FindNextUnMarkedHalfEdge(Vertex v, HalfEdge he)
            {
                HalfEdge nextHe = null;
                int i = v.EdgeIndex(he);
                // The scan stops when it finds an unmarked edge or when i leaves the list;
                // NextEdge wraps around, so at most Edges.Count candidates are tried after the
                // starting index.
                while (i >= 0 && i < v.Edges.Count && _traversed[(nextHe = v.NextEdge(i)).EdgeId])
                {
                    i++;
                }

                // A candidate that leads back to the same point as the arriving edge is refused,
                // so a walk never turns straight back along its own line; if every later edge is
                // marked, null ends the walk.
                if (!nextHe.IsNull() && !_traversed[nextHe.EdgeId] && nextHe.VertexTo.PointId != he.VertexTo.PointId)
                    return nextHe;
                else
                    return null;
            }

            public IEnumerable<IEnumerable<GMPointGrid2d.GridPoint>> GetNextFaceUnmarkedEdgePoints()
            {
                foreach (var face in _planarGraph.GetFaces())
                {
                    var retval = new List<GMPointGrid2d.GridPoint>();
                    foreach (var he in face.Edges)
                    {
                        if (_traversed[he.EdgeId] == false)
                        {
                            retval.Add(_planarGraph.grid.GetGridPoint(he.VertexTo.PointId));
                            _traversed[he.EdgeId] = true;
                        }
                        else if (retval.HasItems())
                        {
                            yield return retval;
                            retval = new List<GMPointGrid2d.GridPoint>();
                        }
                    }

                    if (retval.HasItems())
                        yield return retval;
                }
            }

        }

        #region Event Support

        public class VertexAddedArgs : EventArgs
        {
            public Vertex vertex { get; private set; }

            public VertexAddedArgs(Vertex v)
            {
                vertex = v;
            }
        }

        public class EdgeAddedArgs : EventArgs
        {
            public Vertex v1 { get; private set; }
            public Vertex v2 { get; private set; }
            public HalfEdge he1 { get; private set; }
            public HalfEdge he2 { get; private set; }
            public GMLineGrid2d.GridLine line { get; private set; }
            public EdgeAddedArgs(Vertex v1, Vertex v2, HalfEdge he1, HalfEdge he2, GMLineGrid2d.GridLine line)
            {
                this.v1 = v1;
                this.v2 = v2;
                this.he1 = he1;
                this.he2 = he2;
                this.line = line;
            }
        }

        //This allows a client to sync up line edge orientations.
        public class EdgeDirectionSwappedArgs : EventArgs
        {
            public HalfEdge he { get; private set; }

            public Object lineAuxData { get; private set; }

            public int auxDataIndex { get; private set; }

            public EdgeDirectionSwappedArgs(HalfEdge he,Object lineAuxData , int auxDataIndex )
            {
                this.he = he;
                this.lineAuxData = lineAuxData;
                this.auxDataIndex = auxDataIndex;
            }

        }


        #endregion

        /// <summary>
        /// This IComparer is used to figure out face containment for
        /// face extractions from a given grid
        /// </summary>
        /// <remarks>
        /// We first sort the faces by their absolute area - the notion being
        /// that the larger faces would be able to contain the smaller faces.
        /// A face is considered contained by another face when its inside point
        /// lies inside the other face.
        /// </remarks>
        public class FaceComparer : IComparer<Face>
        {
            private Dictionary<Face, GMClipGrid> clipGrids;
            private GMLineGrid2d grid;

            public FaceComparer(List<Face> faceList, GMLineGrid2d grid)
            {
                // A clip polygon is built once for each face so repeated comparisons reuse it.
                this.clipGrids = faceList.Select(f => new { fc = f, clip = new GMClipGrid(f.PointList(grid), grid.GridWidth) })
                                         .ToDictionary(t => t.fc, t => t.clip);
                this.grid = grid;
            }

            public int Compare(Face f1, Face f2)
            {
                var retval = 0;
                if (f1 != f2)
                {
                    var f1Points = f1.PointList(grid).ToList();
                    var f2Points = f2.PointList(grid).ToList();

                    if (f1Points.Count > 0 && f2Points.Count > 0)
                    {
                        GMClipGrid f1Clip = null;
                        clipGrids.TryGetValue(f1, out f1Clip);
                        GMClipGrid f2Clip = null;
                        clipGrids.TryGetValue(f2, out f2Clip);
                        if (f1Clip.IsNotNull() && f2Clip.IsNotNull())
                        {
                            // Containment is decided only by the inside point of one face against
                            // the polygon of the other; 0 comes back when neither holds or a clip
                            // grid is missing, so this does not define a total order.
                            var ptRel = f2Clip.PointInPolygon(f1.InsidePoint);
                            if (ptRel == PointPolygonRelationship.Inside)
                            {
                                retval = 1;
                            }
                            else
                            {
                                ptRel = f1Clip.PointInPolygon(f2.InsidePoint);
                                if (ptRel == PointPolygonRelationship.Inside)
                                {
                                    retval = -1;
                                }
                            }
                        }


                    }
                }
                return retval;
            }
        }

        private Dictionary<int, Vertex> vertices = new Dictionary<int, Vertex>();
        private List<Face> faceList = new List<Face>();
        private List<Contour> contourList = new List<Contour>();

        /// <summary>
        ///This may become a property of the graph akind of child graph hierarchy, but initially
        ///this sets up a context paradigm for some higher level computational grouping of multiple
        ///planar graphs.
        /// </summary>
        public List<GMPlanarGraph> EmbeddedPlanarGraphs = new List<GMPlanarGraph>();

        public GMPlanarGraph(GMLineGrid2d grid)
        {
            this.grid = grid;

            // The events start empty; handlers added later receive every vertex and edge added by
            // the next build.
            this.VertexAddedEvent = null;
            this.EdgeAddedEvent = null;
            this.EdgeDirectionSwappedEvent = null;
        }
        

        public Bounds Bounds { get { return grid.Bounds; } }

        public int FaceCount { get { return faceList.Count; } }

        public void Reset()
        {
            vertices.Clear();
            ClearFaceList();
        }

        private Vertex GetVertex(int pointId)
        {
            //Some nodes may not have any edges
            Vertex v = null;
            vertices.TryGetValue(pointId, out v);
            return v;
        }

        public GMPoint2d GetVertexPoint(Vertex v)
        {
            return grid.PointGrid[v.PointId];
        }

        public IEnumerable<GMPoint2d> GetAllPoints()
        {
            return grid.PointGrid.GridPoints.Select(gp => gp.Point);
        }

        public IEnumerable<GMPointGrid2d.GridPoint> GetAllGridPoints()
        {
            return grid.PointGrid.GridPoints;
        }

        public GMPointGrid2d.GridPoint GetVertexGridPoint(Vertex v)
        {
            return GetGridPoint(v.PointId);
        }

        public GMPointGrid2d.GridPoint GetGridPoint(int pointId)
        {
            return grid.GetGridPoint(pointId);
        }

        public IEnumerable<GMPoint2d> HalfEdgePoints(HalfEdge he)
        {
            var retval = new List<GMPoint2d>();
            if (he.Twin.IsNotNull() && he.Twin.VertexTo.IsNotNull())
            {
                retval.Add(GetVertexPoint(he.Twin.VertexTo));
            }        
            retval.Add(GetVertexPoint(he.VertexTo));
            return retval;
        }

        public event EventHandler<VertexAddedArgs> VertexAddedEvent;
        
        public event EventHandler<EdgeAddedArgs> EdgeAddedEvent;

        /// <summary>
        /// This was added so that it is possible to synchronize edge-line
        /// association when the edge may have different orientation as compared
        /// to its line. Twin may have different line orientation which is acceptable
        /// but when an edge has a different orientation that will make it the parent
        /// half edge, the lineOrientation must also be flipped.
        /// </summary>
        public event EventHandler<EdgeDirectionSwappedArgs> EdgeDirectionSwappedEvent;


        /// <summary>
        /// This collapses the given face. Its edges are removed and its vertices are
        /// merged into a single representative vertex.
        /// </summary>
        /// <param name="face"></param>
        /// <returns>Returns list of neighboring faces that were marked for elimination - you could
        /// use this as a recursive invocation to continue the cleanup if needed.</returns>
        public List<Face> CollapseFace(Face face)
        {
            //First identify the faces that are neighbors of this face
            List<Face> nbrFaces = face.GetNeighborFaces().ToList();

            List<Vertex> faceVertices = face.GetVertices().ToList(); // still holding the face vertices

            // The vertices are copied out before the edges are removed, since GetVertices reads
            // the edge list.
            face.RemoveAllEdges();

            //now get to the first vertex of this face with outgoing edges
            var repV = faceVertices.Where(v => v.Edges.Count > 0).FirstOrDefault();
            if (repV.IsNotNull())
            {
                //get the face outgoing edges - this may be empty as well.
                var faceRepVedges = new HashSet<HalfEdge>(faceVertices.SelectMany(v => v.Edges));

                //reset all vertices of the outgoing edges....no more need for these edges as the face is removed
                faceVertices.ForEach(v => { v.Edges.Clear(); }); //remove all faceEdges from the affected vertices

                //Once the face rep vertex is "owned" by the parent face edges...i.e: the
                //twins to these face edges need to be made to point to this rep parent vertex
                var repVEdges = faceRepVedges.DistinctBy(he => he.VertexTo).ToList();
                repV.Edges = repVEdges;
                // The twins of the kept edges come back to the merged vertex, so they must now
                // point to it.
                repVEdges.ForEach(he => { he.Twin.VertexTo = repV;  }); //perform a connecting twin fix on the distinct rep vertex

                faceRepVedges.Except(repVEdges).ToList()
                             .ForEach(he => { he.Remove(true, true); }); //the twins of these duplicates edges now simply remove the reference to the actual edge

                // The merged edge list must be in ccw order again for later face walks.
                repV.Edges.Sort((a, b) => a.CompareToCCW(grid, repV, b));

                //Now, set the new face for the nbrFaces that were lost - there could at worst be two distinct faces
                nbrFaces = repV.Edges.SelectMany(he => new List<Face>() { he.Face, he.Twin.Face })
                                     .Where(f => f.IsNotNull() && f.Edges.HasItems())
                                     .Distinct().ToList();
                nbrFaces.ForEach(f => f.ComputeArea(grid, true));
            }
                

            //Now let the cleared of the parent face clean up itself - the area no longer makes sense, and the edge count is 0
            //Ok to leave it but it will run into issues - say we want to calculate a face fill then most likely the enumeration 
            // over the face edges will give us a null ref...so we could choose to remove this face altogether....
            faceList.Remove(face);

            //Next, the neighboring faces need to be subjected to a face area calculation because they
            //may have just have lost an edge or become smallr in area.
            List<Face> emptyFaces = null;
            if (nbrFaces.HasItems())
            {
                emptyFaces = nbrFaces.Where(f => f.IsNotNull() && !f.Edges.HasItems()).ToList();
                emptyFaces.ForEach(f => faceList.Remove(f));
            }
            // Both lists are combined even though the empty faces are already gone from the face
            // list, so a caller can see every face that was touched.
            return (nbrFaces ?? Enumerable.Empty<Face>()).Union(emptyFaces ?? Enumerable.Empty<Face>()).ToList();
        }

        public void RemoveFace(Face face)
        {
            RemoveFace(face, true, true);
        }

        private void RemoveFace(Face face, bool removeEdges, bool removeFromFaceList)
        {
            //First identify the faces that are neighbors of this face
            List<Face> nbrFaces = face.GetNeighborFaces().ToList();
           
            if (removeEdges)
                face.RemoveAllEdges();

            if (removeFromFaceList)
            {
                faceList.Remove(face);
                nbrFaces.ForEach(f => faceList.Remove(f));
            }
        }

        public void CollapseSmallFaces()
        {
            var iter = true;
            while (iter)
            {
                // 1e-05 is the area below which a face counts as degenerate. The list is built
                // again each pass because a collapse can shrink a neighbor below that limit.
                List<Face> smallFaces = GetFaces().Where(f => Math.Abs(f.Area) < 1e-05).ToList();
                iter = !smallFaces.IsEmpty();
                foreach(var face in smallFaces)
                {
                    // A face collapsed earlier in this pass may have been taken out of the face
                    // list, so membership and area are checked again before collapsing.
                    if (faceList.Find(f => f == face).IsNotNull() && Math.Abs(face.Area) < 1e-05)
                        CollapseFace(face);
                }
            }
            
        }

        /// <summary>
        /// /// **Niche***
        /// This is a very specific close up of the faces generated for a plot
        /// interval grid. Say you have a topo grid with contours at 500 interval
        /// and the plot interval is at 50. The process of creating the plot interval
        /// faces would give you faces that are +/- 50 around a planted top contour
        /// face of 502. To get rid of all the of the the bands in between the top
        /// contour bands simply merge all faces of the plot interval grid that have
        /// the same face color. A little weak in that the color distinction is
        /// to identify the planted top faces pushed onto the aux data of the face, but
        /// this helps us find the bands formed by the +-50 bands. Logically, the grap structure
        /// original had all the +-50 bands as one face so that the he list may get confused
        /// in the original get face routine.
        /// 
        /// This method is of very limited utility to a general grid face construction...
        /// </summary>
        /// <returns></returns>
        public GMPlanarGraph MergeFaces()
        {
            // The colors and elevations are stored by edge id before the faces are rebuilt,
            // because rebuilding clears the faces and gives out new face ids.
            var faceColors = new int[this._edgeCounter];
            var edgeFaceElevtions = new double[this._edgeCounter];
            var edgesToRemove = new List<HalfEdge>();
            for (var i = 0; i < this.FaceCount; i++)
            {
                var face = this.faceList[i];
                foreach (var he in face.Edges)
                {
                    faceColors[he.EdgeId] = face.FaceColor;
                    edgeFaceElevtions[he.EdgeId] = face.Elevation;
                    // Both half edges of a shared side are added here, once from each face; Remove
                    // clears the twin too, so the second call only finds detached edges.
                    if(he.Twin.IsNotNull() && he.Twin.Face.IsNotNull() && face.FaceColor == he.Twin.Face.FaceColor)
                    {
                        edgesToRemove.Add(he);
                    }
                }
            }

            //Remove edges and gradually rebuild the faces - so most of the faces will not merge out, and
            //now that we know which ones will merge out - we could reset them with the appropriate colors.
            edgesToRemove.ForEach(he => { he.Remove(); });
            // The faces are rebuilt from the edges that remain; the old face list refers to
            // removed edges.
            ClearFaceList();
            // The edges are not sorted again here; the ccw order left by the earlier sort is used
            // as it stands.
            RemoveUnusableEdges();
            CreateFaces();

            var faceToResetList = this.faceList.Where(face => face.Edges.Count > 0);

            foreach (var face in faceToResetList)
            {
                //Reseting the face color does not work if we get the cycle going the other way in the modified
                //face - so we reset the color based on whats going on in the previous edge color.....
                face.FaceColor = faceColors[face.Edges[0].EdgeId];
                // When a merged face joins bands of different elevation, it takes the highest of
                // them.
                face.Elevation = face.Edges.Select(he => edgeFaceElevtions[he.EdgeId]).Max();
            }

            return this;
        }

        #region Private Data Setup Methods

        private void AddGridData(bool addLineEndSegmentsAsEdges, IEnumerable<int> slectedLineIds = null)
        {
            foreach (var pointId in grid.PointGrid.PointIndices)
            {
                this.AddVertex(pointId);
            }
       
            // With no selection every line is used, in index order.
            foreach (var gridLineId in slectedLineIds.IsNull() ? Enumerable.Range(0, grid.Lines.Count) : slectedLineIds)
            {
                var line = grid.Lines[gridLineId];

                // Without end segments v1 starts as null, so the piece from P1 to the first point
                // on the line is skipped, and the same holds for the last piece to P2.
                var v1 = addLineEndSegmentsAsEdges ? GetVertex(line.P1Id) : null;
                Vertex v2 = null;

                for (int i = 0; i < line.PointsOnLine.Count(); i++)
                {
                    v2 = GetVertex(line.PointsOnLine.ElementAt(i));

                    // Consecutive identical points on a line are skipped, so no edge runs from a
                    // vertex to itself.
                    if (v1.IsNotNull() && v2.IsNotNull() && v1.PointId != v2.PointId)
                        AddEdge(v1, v2, line);
                    v1 = v2;
                }

                //The last end piece needs to be figured in here
                v2 = addLineEndSegmentsAsEdges ? GetVertex(line.P2Id) : null;
                if (v1.IsNotNull() && v2.IsNotNull() && v1.PointId != v2.PointId)
                    AddEdge(v1, v2, line);
            }
        }

        private Vertex AddVertex(int pId)
        {
            var v = new Vertex(pId);
            // Dictionary.Add throws on a repeated id, so adding grid data twice without Reset
            // fails here.
            vertices.Add(pId, v);

            if (VertexAddedEvent.IsNotNull())
                VertexAddedEvent(this, new VertexAddedArgs(v));

            return v;
        }

        private Tuple<HalfEdge, HalfEdge> AddEdge(Vertex v1, Vertex v2, GMLineGrid2d.GridLine line)
        {
            var retVal = AddHalfEdges(v1, v2, line.GetAuxData());

            if (retVal.IsNotNull() && EdgeAddedEvent.IsNotNull())
                EdgeAddedEvent(this, new EdgeAddedArgs(v1, v2, retVal.Item1, retVal.Item2, line));
            
            return retVal;
        }

        private Tuple<HalfEdge, HalfEdge> AddHalfEdges(Vertex v1, Vertex v2, Object lineAuxData)
        {
            Tuple<HalfEdge, HalfEdge> retVal = null;
            if(v1.PointId != v2.PointId)
            {
                // An edge from v1 to v2 may already exist when two lines share a segment; in that
                // case no new half edges are made and null is returned, so EdgeAddedEvent is not
                // raised.
                var he1 = v1.Edges.Find(e => e.VertexTo.PointId == v2.PointId);
                if(he1.IsNull())
                {
                    // Two ids are used per edge, so the counter grows by two and the traversal bit
                    // array covers both halves.
                    var he1ToV2 = new HalfEdge(v2, _edgeCounter++, lineAuxData);
                    v1.Edges.Add(he1ToV2);

                    var he2ToV1 = new HalfEdge(v1, _edgeCounter++, null);
                    v2.Edges.Add(he2ToV1);

                    //We have the twins - so map them
                    he1ToV2.Twin = he2ToV1;
                    he2ToV1.Twin = he1ToV2;

                    retVal = new Tuple<HalfEdge, HalfEdge>(he1ToV2, he2ToV1);
                }
                else if(lineAuxData.IsNotNull()) //edge with this vertex starting point already exists - so just add the aux data for this to *one of* the halfedges
                {
                    bool twinCasetoSyncWithLine = false;
                    // The aux list lives on only one of the twins; when the found edge lacks it,
                    // the twin carries the data and runs opposite to this line.
                    if (he1.AuxData.IsNull()) //simply implies that this halfedge instance doesnt have data - but, its twin should.
                    {
                        twinCasetoSyncWithLine = true; //twin is unknown at this point.....
                        he1 = he1.Twin; //then get the twin
                    }
                    
                    if (he1.AuxData.IsNotNull()) //this: could have been AuxData of the orginal he, or of the newly swapped twin
                    {
                        he1.AuxData.Add(lineAuxData);
                        if (twinCasetoSyncWithLine && EdgeDirectionSwappedEvent.IsNotNull())
                            //ie: this was the twin case where the orientation of this edge is different than the orientation
                            //of the passed in line, and the direction of this edge was swapped. In this case, the twin edge
                            //would have a different orientation than the original line and this situation may not be acceptable
                            //to many algorithms.......Hence, this event allows a client to sync.
                            EdgeDirectionSwappedEvent(this, new EdgeDirectionSwappedArgs(he1, lineAuxData, he1.AuxData.Count-1));
                    }
                }
            }
            return retVal;
        }

        public void AddFace(Face face)
        {
            face.FaceId = this._faceCounter++;
            face.SetFaceForAllEdges();
            faceList.Add(face);
        }

        public void AddContour(Contour contour)
        {
            contour.ContourId = _contourCounter++;
            contourList.Add(contour);
        }

        public void ClearFaceList()
        {
            faceList.Clear();
            this._faceCounter = 0;
        }

        private void RemoveUnusableEdges()
        {
            //Removing this keeps an already classified graph as it is computed
            //over - computing over a dirty one would mess up the nbr lists, but
            //the graph itself would still be ok
            List<Vertex> singleEndVertices = null;

            do //chopping edges one at a time slows down the program to a crawl
            {
                // Removing a dangling edge can leave its other end with a single edge, so the loop
                // repeats until no vertex has exactly one edge; a vertex with two edges to the
                // same neighbor is never reached since duplicates are not created.
                singleEndVertices = vertices.Values.ToList()
                                  .FindAll(v => v.Edges.Count == 1).ToList();

                foreach (var v in singleEndVertices)
                {
                    // Removing one dangling edge can also take the only edge of another vertex in
                    // this same batch, so the count is checked again.
                    if (v.Edges.Count == 1) // this edge could have already been removed if its Twin had already been removed
                        v.Edges[0].Remove();
                }
               
            }
            while (singleEndVertices.IsNotNull() && singleEndVertices.Count > 0);
        }

        /// <summary>
        /// The triangle algorithm requires that halfedge list at a node be sorted
        /// in ccw order. Once sorted the faces (boundaries) can be enumerated by
        /// consulting the next, prev pointers as per this logic:
        ///     The next halfedge at a graph node is defined as Predecessor in the
        ///     ordered list of edges....or thats how it reads in the literature
        /// </summary>
        private void SortEdges()
        {
            //Sorting this is 80% of the processing load of building the graph,
            //so the vertices are processed in parallel.
            vertices.Values.AsParallel<Vertex>().ForAll(v =>
            {
                // Each vertex sorts only its own list, so the parallel work touches no shared
                // list; grid reads happen on several threads at once.
                v.Edges.Sort((a, b) => a.CompareToCCW(grid, v, b));
            });
        }

        private void CreateFaces(int defaultFaceColor = Face.NullColor)
        {
            var helper = new TraversalHelper(this);
            foreach (var v in vertices.Values)
            {
                // Vertices with fewer than two edges cannot start a closed cycle, so they are
                // skipped.
                if (v.Edges.Count >= 2)
                //the smallest face has to have at least two edges - using this check won't
                //descend down lonely paths or elbow paths (paths whose ends make a V on the grid)
                {
                    HalfEdge he = helper.FindFirstUnMarkedHalfEdge(v);
                    while (he.IsNotNull()) //could not find an unvisited  edge - either had none or all were vistied
                    {
                        var face = new Face(defaultFaceColor);
                        var heToMark = he;
                        var heEnd = he;
                        do
                        {
                            face.AddEdge(heToMark);
                            helper.SetEdgeTraversed(heToMark);
                            heEnd = heToMark;
                            // The next edge of a face is chosen at the far vertex, starting from
                            // the twin of the edge just walked, so the walk turns by the ccw order
                            // of that vertex's edge list; this needs SortEdges to have run first.
                            heToMark = helper.FindNextUnMarkedHalfEdge(heToMark.VertexTo, heToMark.Twin);
                        }
                        while (heToMark.IsNotNull() && heEnd.VertexTo.PointId != v.PointId);

                        // A face is kept only when the walk returned to its start vertex and its
                        // signed area is negative; the outer boundary walks counter-clockwise with
                        // positive area and is dropped here, and so are open walks that stopped on
                        // a dead end.
                        if (heEnd.VertexTo.PointId == v.PointId && face.ComputeArea(grid, false) < 0) //seems like a face which is negative is a closed face - good!
                        {
                            AddFace(face);
                        }

                        he = helper.FindNextUnMarkedHalfEdge(v, he);
                    }
                }
            }
        }

        /// <summary>
        /// Contours are gnerated similar to faces - except that the method requires
        /// some execution time inspite of the efficient edge traversing - the reason
        /// being that a lot of the time, we may just be running down a length in the grid
        /// and not making any non-closing contours.
        /// </summary>
        private void CreateContours()
        {
            var helper = new TraversalHelper(this);
            // Vertices with fewer edges come first, so open paths are walked from an end instead
            // of being entered in the middle.
            foreach (var vertex in this.vertices.Values.OrderBy(vert => vert.Edges.Count)) //usually in the process of removing eased off the paths - the first pass
                                                                                           //over the vertices yields a path with a 2 valence at the least unless its a complete contour
            {
                //Since we cant tell when we have a contour upfront - we will try to reduce the execution time of the method
                //by getting the vertices with lesser edges to sort through first - and since we remove all the single ended edges,
                //we will probably find a contour through the vertex with 2 edges or the vertex with a higher valence in the 
                //order of the list.
                //Open paths are captured as contours as well.
                {
                    HalfEdge he = helper.FindFirstUnMarkedHalfEdge(vertex);
                    while (he.IsNotNull()) //could not find an unvisited  edge - either had none or all were vistied
                    {
                        var contour = new Contour(vertex);
                        var heToMark = he;
                        var heEnd = he;
                        do
                        {
                            contour.AddVertex(heToMark.VertexTo);
                 
                            // Both halves are marked, so each segment of a contour is used only
                            // once, in one direction.
                            helper.SetEdgeTraversed(heToMark, true);
                            heEnd = heToMark;
                            heToMark = helper.FindNextUnMarkedHalfEdge(heToMark.VertexTo, heToMark.Twin);
                        }
                        while (heToMark.IsNotNull() && heEnd.VertexTo.PointId != vertex.PointId);

                        // A contour that stops without coming back to its start vertex is kept as
                        // an open one.
                        if (heEnd.VertexTo.PointId == vertex.PointId)
                        {
                            contour.IsClosed = true;
                        }
                        AddContour(contour);
                        he = helper.FindNextUnMarkedHalfEdge(vertex, he);
                    }
                }
            }
        }
        #endregion process


        /// <summary>
        /// Builds the graph.
        /// </summary>
        public void Build(bool addLineEndSegmentsAsEdges, IEnumerable<int> selectedLineIds = null, int defaultFaceColor = Face.NullColor)
        {
            AddGridData(addLineEndSegmentsAsEdges, selectedLineIds);
            RemoveUnusableEdges();
            // Sorting follows the removal of dangling edges, so only the edges that remain are put
            // in ccw order.
            SortEdges();
            CreateFaces(defaultFaceColor); //pretty CPU intensive
        }

        public void BuildContours()
        {
            // No dangling edges are removed here, so open lines still end up as contours.
            AddGridData(true);
            SortEdges();
            CreateContours(); 
        }

        public IEnumerable<Face> GetFaces()
        {
            return faceList;
        }

        public IEnumerable<Contour> GetContours()
        {
            return contourList;
        }

        /// <summary>
        /// Boundary algorithm #1 -- this algorithm would always find the outermost face in linear time
        /// if given a valid set of graph vertices because it will be composed of at least two distinct
        /// vertices - the left most and the right most vertex. It also relies on the inherent guarantee that
        /// the edge grouping around any vertex in the graph is ccw sorted. A good window to this boundary is
        /// to imagine a ray emanating from the left most point and sweeping ccw until it hits the next point
        /// that it is able to find. By virtue of using a ccw sweep - the area that the angle defines gets bigger
        /// and bigger until the rightmost vertex is part of the angle rotation - at this point, even if there are 
        /// more edges from the leftmost vertex in ccw order - we can quit because the rightmost vertex will not
        /// have any outgoing edges for the upper part of the envelope........however, this algorithm will get
        /// run into dead end loops for other faces of the graph because those do not neccesarily have distinctive left
        /// and rightmost vertices - and they also will not have the sort order for the edges hitting the face
        /// vertices in the ccw sense. Examples seen so far are for paths/edges that encompass parts of a border
        /// or are open grid paths in general.
        /// 
        /// Retained this for twist/pinch end testing of edges
        /// </summary>
        /// <returns></returns>
        public IEnumerable<GMPoint2d> ComputeTopmostEnvelope()
        {
            var envVertices = new List<Vertex>();
            Vertex leftMostV = null;
            Vertex rightMostV = null;
            EventHandler<GMPlanarGraph.VertexAddedArgs> updLeftMostVertexHandler = (object sender, VertexAddedArgs e) =>
            {
                var v = e.vertex;
                // The handler runs once for each vertex added, so the extremes are known once the
                // grid data is in place without another pass.
                if (leftMostV.IsNull() || GetVertexPoint(v).LeftOf(GetVertexPoint(leftMostV), true))
                    leftMostV = v;

                rightMostV = rightMostV.IsNull() || GetVertexPoint(v).RightOf(GetVertexPoint(rightMostV), true) ? v : rightMostV;
            };

            this.VertexAddedEvent += updLeftMostVertexHandler;
            this.AddGridData(true);
            this.VertexAddedEvent -= updLeftMostVertexHandler;

            //Need to sort the edge lists ccw over the distinct vertices that we should now have
            foreach (var v in vertices.Values)
            {
                v.Edges.Sort((a, b) => a.CompareByAzm(grid, v, b)); //ascending ccw - consistent with the initial sort order     
            }

            var tHelper = new TraversalHelper(this);
            HalfEdge he = null;
            envVertices.Add(leftMostV);
            var prevV = leftMostV;
            // The walk goes from the leftmost to the rightmost vertex, always taking the first
            // unmarked edge in azimuth order; it ends early when a vertex has none left.
            while (prevV.PointId != rightMostV.PointId)
            {
                he = tHelper.FindFirstUnMarkedHalfEdge(prevV);
                if (he.IsNull())
                    break;
                envVertices.Add(he.VertexTo);
                tHelper.SetEdgeTraversed(he);
                prevV = he.VertexTo;
            }

            return envVertices.Select(v => GetVertexPoint(v));        }

        /// <summary>
        /// This is boundary detection algorithm #2 - similar to algorithm #1, this detection algorithm assumes that
        /// the graph vertices are properly arranged in a ccw sense - it walks the outermost face starting from
        /// the left most vertex.
        /// </summary>
        /// <param name="closeBoundary">Adds the starting vertex again at the end of the boundary.</param>
        /// <returns></returns>
        public IEnumerable<GMPointGrid2d.GridPoint> ComputeOutermostBoundary(bool closeBoundary = false)
        {
            List<Vertex> envVertices = new List<Vertex>();
            Vertex leftMostV = null;
            EventHandler<GMPlanarGraph.VertexAddedArgs> updLeftMostVertexHandler = (object sender, VertexAddedArgs e) =>
            {
                var v = e.vertex;
                leftMostV = (leftMostV.IsNull() || GetVertexPoint(v).LeftOf(GetVertexPoint(leftMostV), true)) ? v : leftMostV;
            };

            this.VertexAddedEvent += updLeftMostVertexHandler;
            this.AddGridData(true);
            this.VertexAddedEvent -= updLeftMostVertexHandler;

            //Sort the edge lists ccw to set up the traversal
            foreach (var v in vertices.Values)
            {
                v.Edges.Sort((a, b) => a.CompareByAzm(grid, v, b)); //ascending ccw
            }

            var tHelper = new TraversalHelper(this);
            var prevV = leftMostV;

            envVertices.Add(leftMostV);

            //This is the start
            HalfEdge he = tHelper.FindFirstUnMarkedHalfEdge(prevV);

            // The walk stops on returning to the leftmost vertex or when no unmarked edge is left.
            while (he.IsNotNull() && he.VertexTo.PointId != leftMostV.PointId)
            {
                envVertices.Add(he.VertexTo);
                tHelper.SetEdgeTraversed(he);
                // Both halves are marked so the walk cannot return along the edge it just took.
                tHelper.SetEdgeTraversed(he.Twin);
                he = tHelper.FindNextUnMarkedHalfEdge(he.VertexTo, he.Twin);
            }

            if (closeBoundary)
                envVertices.Add(leftMostV);
            return envVertices.Select(v => GetVertexGridPoint(v));
        }

        /// Answers:
        /// a) Used for grid face extractions - sets the ParentContainer and ContainedFaces
        ///  
        /// b) The parent containment of faces that neighbor - can this be used to generate a set of donuts
        /// may be based on some criteria for neighbors being essentially contained...say we set up an adjacency between faces satisfying
        /// the neb conditions and we create adjacency matrix of the plot...something like that.
        public void SetFacesContainment()
        {
            // Faces are sorted by absolute area, smallest first, so only larger faces are later
            // tested as containers.
            faceList.Sort((a, b) => (Math.Abs(a.Area).CompareTo(Math.Abs(b.Area))));
            faceList.ForEach(f => f.ContainedFaces.Clear());

            int nFaces = faceList.Count();
            var comparer = new FaceComparer(faceList, this.grid);
            for (int i = 0; i < nFaces - 1; i++)
            {
                Face f1 = faceList[i];
                for (int j = i + 1; j < nFaces; j++)
                {
                    Face f2 = faceList[j];
                    int retVal = comparer.Compare(f1, f2);
                    // A positive result means the inside point of f1 lies inside f2.
                    if (retVal > 0)
                    {
                        f2.ContainedFaces.Add(f1);
                        f1.ParentContainer = f2;
                        break;
                    }
                }
            }
        }

        public List<List<Face>> GetFacesOrderedByContainement()
        {
            SetFacesContainment();
            var numFaces = faceList.Count();
            var faceTreeList = new List<List<Face>>();
            // Walking from the largest face down gives the outermost trees first; only faces
            // without a parent start a tree.
            for (int i = numFaces - 1; i >= 0; i--)
            {
                Face f = faceList[i];
                if (f.ParentContainer.IsNull())
                    faceTreeList.Add(Face.GetFaceTree(f));
            }
            return faceTreeList;
        }

        public string WriteToString()
        {
            var str = "";
            str += string.Format("\tPlanar Graph\n");

            str += string.Format("\t\tVertices:\n");
            var i = 0;
            foreach (var v in vertices.Values)
            {
                // The index i counts position in the dictionary enumeration and is not the point
                // id.
                str += string.Format("\t\t\t[{0}], Id={1}, P=({2,9:F4},{3,9:F4}), E=[", i++, v.PointId, grid.GetPoint(v.PointId).X, grid.GetPoint(v.PointId).Y);
                foreach (var e in v.Edges)
                {
                    str += string.Format("{0}(e{1}),", e.VertexTo.PointId, e.EdgeId);
                }
                str += string.Format("]\n");
            }

            str += string.Format("\t\tFaces:\n");
            i = 0;
            foreach (var f in faceList)
            {
                str += string.Format("\t\t\t[{0}], FId={1}, V=[", i++, f.FaceId) + string.Join(",", f.Edges
                                                                                                 .Select(e => string.Format("{0}",
                                                                                                        e.Twin.VertexTo.PointId))) + "]";
                str += string.Format("\tE=[") + string.Join(",", f.Edges.Select(e => string.Format("{0}", e.EdgeId))) + "]\n";
            }
            return str;
        }
    }
}
