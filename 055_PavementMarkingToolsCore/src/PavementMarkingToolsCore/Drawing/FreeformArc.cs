using System;
using System.Collections.Generic;

using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;

using Application = Autodesk.AutoCAD.ApplicationServices.Application;

namespace PavementMarkingToolsCore.Drawing
{
    // Jig for freeform three-point arcs. Uses Polyline bulges to represent arcs.
    // Bulge = tangent of one-fourth of the included angle of the arc.
    // Points on a Polyline have zero width and are stored 2d, represented by Point2ds.
    public class FreeformArc : DrawJig
    {
        private Point3d _tempPoint = new Point3d();
        private Point3d _startPoint = new Point3d();
        private Point3d _pointOnArc = new Point3d();
        private Point3d _endPoint = new Point3d();
        private readonly Plane _plane;
        private readonly Polyline _pline;
        private bool _hasTemporaryPoint;
        private bool _isUndoing;
        private bool _hasCompletedArc;
        private ArcInputStage _stage;
        private enum ArcInputStage
        {
            StartPoint,
            PointOnArc,
            EndPoint,
            Complete
        }
        private DrawStriping? _stripe;
        private List<Polyline> _plines;
        private readonly Transaction _tr;
        private readonly DocumentLock _doclock;
        private readonly BlockTable _bt;
        private readonly BlockTableRecord _btr;
        public FreeformArc(Matrix3d ucs, Plane plane, Polyline pline, List<Polyline> plines, BlockTable bt, BlockTableRecord btr, Transaction tr, DocumentLock doclock)
        {
            _plane = plane;
            _pline = pline;
            _plines = new List<Polyline>(plines);
            _bt = bt;
            _btr = btr;
            _tr = tr;
            _doclock = doclock;
            _stage = ArcInputStage.StartPoint;
            // Seeds a single placeholder vertex so that the first preview in WorldDraw has a
            // vertex 0 to move.
            _pline.AddVertexAt(0, new Point2d(0, 0), 0, 0, 0);
        }
        protected override bool WorldDraw(WorldDraw worldDraw)
        {
            if (!_hasTemporaryPoint)
                return true;

            switch (_stage)
            {
                case ArcInputStage.StartPoint:
                    // Move the first vertex to the cursor
                    _pline.SetPointAt(0, _tempPoint.Convert2d(_plane));
                    break;
                case ArcInputStage.PointOnArc:
                    // Preview a line from the last arc point to the cursor
                    // This ensures that if the user undoes from the EndPoint stage,
                    // the pline has an accurate set of vertices
                    _pline.SetPointAt(_pline.NumberOfVertices - 1, _tempPoint.Convert2d(_plane));
                    // Set a 0-length line
                    _pline.SetBulgeAt(_pline.NumberOfVertices - 2, 0);
                    break;
                case ArcInputStage.EndPoint:
                    // Preview the full three-point arc
                    _pline.SetPointAt(_pline.NumberOfVertices - 1, _tempPoint.Convert2d(_plane));
                    if (TryApplyThreePointArc(_startPoint, _pointOnArc, _tempPoint))
                    {
                        InitStripe();
                        DrawOffsetPreview();
                    }
                    break;
            }

            // Skips drawing when a regen is aborted. The polyline edits above have already been
            // made either way.
            if (!worldDraw.RegenAbort)
            {
                worldDraw.Geometry.Draw(_pline);
                foreach (var pl in _plines)
                    worldDraw.Geometry.Draw(pl);
            }
            return true;
        }
        protected override SamplerStatus Sampler(JigPrompts prompts)
        {
            var opts = new JigPromptPointOptions
            {
                Cursor = CursorType.NoSpecialCursor,
                UserInputControls = UserInputControls.Accept3dCoordinates
                             | UserInputControls.NoNegativeResponseAccepted
                             | UserInputControls.NullResponseAccepted
                             | UserInputControls.GovernedByOrthoMode
            };

            _isUndoing = false;

            switch (_stage)
            {
                case ArcInputStage.StartPoint:
                    opts.Message = "\nSpecify arc start point: ";
                    break;
                case ArcInputStage.PointOnArc:
                    opts.Cursor = CursorType.RubberBand;
                    opts.BasePoint = _startPoint;
                    opts.UseBasePoint = true;
                    opts.SetMessageAndKeywords("\nSpecify point on arc or [Undo]: ", "Undo");
                    break;
                case ArcInputStage.EndPoint:
                    opts.Cursor = CursorType.RubberBand;
                    opts.BasePoint = _startPoint;
                    opts.UseBasePoint = true;
                    opts.SetMessageAndKeywords("\nSpecify arc endpoint or [Undo]: ", "Undo");
                    break;
                default:
                    return SamplerStatus.Cancel;
            }

            var res = prompts.AcquirePoint(opts);

            if (res.Status == PromptStatus.Keyword)
            {
                // Any other keyword leaves _isUndoing false, so the command loop just re-prompts.
                _isUndoing = string.Equals(res.StringResult, "Undo", StringComparison.OrdinalIgnoreCase);
                return SamplerStatus.OK;
            }

            if (res.Status != PromptStatus.OK)
                return SamplerStatus.Cancel;

            // Returning NoChange for an unmoved cursor skips redundant redraws, which would
            // rebuild the stripe preview each time.
            if (_hasTemporaryPoint && _tempPoint == res.Value)
                return SamplerStatus.NoChange;

            _tempPoint = res.Value;
            _hasTemporaryPoint = true;

            return SamplerStatus.OK;
        }
        public bool IsUndoing => _isUndoing;
        public bool IsComplete => _stage == ArcInputStage.Complete;
        public void AcceptCurrentPoint()
        {
            switch (_stage)
            {
                case ArcInputStage.StartPoint:
                    _startPoint = _tempPoint;
                    _pline.SetPointAt(0, _startPoint.Convert2d(_plane));
                    // Duplicates the start point as vertex 1. That gives the polyline the two
                    // trailing vertices that the arc stages reposition.
                    _pline.AddVertexAt(1, _startPoint.Convert2d(_plane), 0, 0, 0);
                    _stage = ArcInputStage.PointOnArc;
                    break;
                case ArcInputStage.PointOnArc:
                    _pointOnArc = _tempPoint;
                    _stage = ArcInputStage.EndPoint;
                    break;
                case ArcInputStage.EndPoint:
                    _endPoint = _tempPoint;
                    _stage = ArcInputStage.Complete;
                    break;
            }
            _hasTemporaryPoint = false;
        }
        public void Undo()
        {
            _hasTemporaryPoint = false;

            switch (_stage)
            {
                case ArcInputStage.EndPoint:
                    // We are working on the EndPoint, undo to PointOnArc
                    _stage = ArcInputStage.PointOnArc;
                    // Avoid possibility of drawing an arc
                    // if the user cancels with no commited endpoint
                    _pline.SetBulgeAt(_pline.NumberOfVertices - 2, 0);
                    break;
                case ArcInputStage.PointOnArc:
                    // We are working on a PointOnArc, undo to a new StartPoint
                    if (!_hasCompletedArc)
                    {   // If no arcs have been completed, go back one step
                        _stage = ArcInputStage.StartPoint;
                        // Guards against the removal when only the seed vertex exists.
                        if (_pline.NumberOfVertices > 1)
                            _pline.RemoveVertexAt(1);   // Remove the added vertex (if any)
                    }
                    else
                    {   // This is a subsequent arc, restore checkpoint
                        // Remove the uncomplete arc's vertices (two)
                        _pline.RemoveVertexAt(_pline.NumberOfVertices - 1);
                        _pline.RemoveVertexAt(_pline.NumberOfVertices - 1);
                        // Use the last vertex as the next arc start point
                        _startPoint = _pline.GetPoint3dAt(_pline.NumberOfVertices - 1);
                        // Add the vertex (0,0) for the next arc start point / midpoint
                        _pline.AddVertexAt(_pline.NumberOfVertices, new Point2d(0, 0), 0, 0, 0);
                        // Update state
                        _hasCompletedArc = _pline.NumberOfVertices > 2;
                    }
                    break;
            }
        }
        public bool CompleteArc()
        {
            if (_stage != ArcInputStage.Complete)
                return false;

            if (!TryApplyThreePointArc(_startPoint, _pointOnArc, _endPoint))
            {
                _stage = ArcInputStage.EndPoint;
                return false;
            }

            InitStripe();
            // Add the offset polylines as intermediate objects,
            // as the user may wish to undo the last arc
            _stripe!.AddToDrawing(ref _plines, Point3d.Origin, Point3d.Origin);

            _hasCompletedArc = true;
            // Chains the next arc from this one's end. The stage goes straight to PointOnArc, so
            // the user is never asked for a new start point.
            _startPoint = _endPoint;
            // Set the new state
            _stage = ArcInputStage.PointOnArc;
            // Add the (0,0) vertex that will be our "midpoint" for the next arc
            _pline.AddVertexAt(_pline.NumberOfVertices, new Point2d(0, 0), 0, 0, 0);

            return true;
        }
        public bool Finish()
        {
            // Finish is only allowed if at least one arc has been completed.
            if (!_hasCompletedArc)
                return false;
            // Remove the temporary *vertex* (not the previously completed one)
            _pline.RemoveVertexAt(_pline.NumberOfVertices - 1);
            InitStripe();
            // Add the offset polylines as intermediate objects,
            // as the user may wish to undo the last (incomplete) arc
            _stripe!.AddToDrawing(ref _plines, Point3d.Origin, Point3d.Origin);
            return true;
        }
        public void AddExtraLines()
        {
            // Add the extra polylines to the database now
            foreach (var pl in _plines)
            {
                // Only the stripe polylines are appended here. The command does not append the
                // main polyline in this code.
                _btr.AppendEntity(pl);
                _tr.AddNewlyCreatedDBObject(pl, true);
            }
        }
        private void InitStripe()
        {
            // Rebuilt on every call from the current polyline, so the stripes reflect any vertex
            // or bulge changes.
            _stripe = new DrawStriping(_pline, 0, _pline.StartPoint, _tr, _doclock, _bt, _btr, true);
        }
        private void DrawOffsetPreview()
        {
            // Skips the preview when no stripe exists yet or there are no target polylines.
            if (_stripe is null || _plines.Count == 0)
                return;
            _stripe.AddToDrawing(ref _plines, Point3d.Origin, Point3d.Origin);
        }
        // Tries to make an arc out of the last two vertices in the polyline:
        // sets their points and the bulge of the second to last vertex.
        private bool TryApplyThreePointArc(Point3d startPoint, Point3d pointOnArc, Point3d endPoint)
        {
            try
            {
                // The constructor throws on coincident or collinear points. The catch turns that
                // into a false result, and the polyline is left untouched because no vertex is set
                // before the throw.
                var arc = new CircularArc3d(startPoint, pointOnArc, endPoint);
                var center = arc.Center;
                var startVector = center.GetVectorTo(startPoint).GetNormal();
                var middleVector = center.GetVectorTo(pointOnArc).GetNormal();
                var endVector = center.GetVectorTo(endPoint).GetNormal();
                var endAngle = GetCounterClockwiseAngle(startVector, endVector, _plane.Normal);
                var middleAngle = GetCounterClockwiseAngle(startVector, middleVector, _plane.Normal);
                // Picks the signed sweep from start to end that passes through the point on the
                // arc. If the point on the arc lies counter-clockwise before the end, the sweep is
                // the positive angle; otherwise the arc runs clockwise and the negative remainder
                // is used. Example: end at 90 degrees with the middle at 45 gives +90; end at 90
                // with the middle at 180 gives 90 - 360 = -270.
                var includedAngle = middleAngle <= endAngle ? endAngle : endAngle - (2d * Math.PI);
                // The arc always occupies the last two vertices. Callers must ensure the polyline
                // has at least two vertices here, which holds from the PointOnArc stage onward.
                int bulgeStartIndex = _pline.NumberOfVertices - 2;
                int bulgeEndIndex = _pline.NumberOfVertices - 1;
                _pline.SetPointAt(bulgeStartIndex, startPoint.Convert2d(_plane));
                _pline.SetPointAt(bulgeEndIndex, endPoint.Convert2d(_plane));
                // Bulge is the tangent of a quarter of the signed included angle. A +90 degree arc
                // gives tan(22.5 degrees), about 0.414, and a semicircle gives a bulge of 1; a
                // negative sign makes the arc clockwise.
                _pline.SetBulgeAt(bulgeStartIndex, Math.Tan(includedAngle / 4d));
                return true;
            }
            catch
            {
                return false;
            }
        }
        private static double GetCounterClockwiseAngle(Vector3d startVector, Vector3d endVector, Vector3d normal)
        {
            // Atan2 of the normal-projected cross product and the dot product gives the signed
            // angle about the plane normal, in the range -pi to pi. The next line maps it to 0 up
            // to 2*pi, so -pi/2 becomes 3*pi/2.
            var angle = Math.Atan2(normal.DotProduct(startVector.CrossProduct(endVector)), startVector.DotProduct(endVector));
            return angle < 0 ? angle + (2d * Math.PI) : angle;
        }
        [CommandMethod("FFARC")]
        public static void RunFreeformArcJig()
        {
            var originalOsMode = Application.GetSystemVariable("OSMODE");
            try
            {
                // Sets running object snaps for the duration of the command. The finally block
                // restores the user's original value even on cancel or error.
                Application.SetSystemVariable("OSMODE", 32 + 1);
                using (var tr = Active.Database.TransactionManager.StartTransaction())
                {
                    using (var doclock = Active.Document.LockDocument())
                    {
                        var bt = tr.GetObject(Active.Database.BlockTableId, OpenMode.ForWrite) as BlockTable;
                        var btr = tr.GetObject(bt![BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;
                        var cs = Active.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d;
                        var ucsZAxis = cs.Zaxis;
                        var plane = new Plane(Point3d.Origin, ucsZAxis);
                        var pline = new Polyline();
                        pline.SetDatabaseDefaults();
                        pline.Normal = ucsZAxis;
                        // Projects the UCS origin onto a plane through the world origin with the
                        // UCS normal. The signed distance becomes the elevation, so vertices
                        // stored as 2D plane coordinates land at the UCS height.
                        var planeOrigin = cs.Origin.Project(plane, ucsZAxis);
                        var elevationVector = planeOrigin - cs.Origin;
                        pline.Elevation = elevationVector.IsCodirectionalTo(ucsZAxis) ? -elevationVector.Length : elevationVector.Length;
                        // One polyline always exists, plus one for each stripe enabled in the
                        // settings. The jig copies this list into its own.
                        var pls = new List<Polyline>() { new Polyline() };
                        if (Properties.Settings.Default.userStripe01) pls.Add(new Polyline());
                        if (Properties.Settings.Default.userStripe02) pls.Add(new Polyline());
                        if (Properties.Settings.Default.userStripe03) pls.Add(new Polyline());
                        if (Properties.Settings.Default.userStripe04) pls.Add(new Polyline());
                        if (Properties.Settings.Default.userStripe05) pls.Add(new Polyline());
                        var jig = new FreeformArc(Active.Editor.CurrentUserCoordinateSystem, plane, pline, pls, bt, btr, tr, doclock);
                        while (true)
                        {
                            var res = Active.Editor.Drag(jig);
                            // Each Drag call gathers one point or keyword. The loop continues
                            // until Enter or cancel.
                            switch (res.Status)
                            {
                                case Autodesk.AutoCAD.EditorInput.PromptStatus.Keyword:
                                    if (jig.IsUndoing)
                                        jig.Undo();
                                    break;
                                case Autodesk.AutoCAD.EditorInput.PromptStatus.OK:
                                    jig.AcceptCurrentPoint();
                                    if (jig.IsComplete)
                                    {
                                        // If we are done, create the arc with the provided points
                                        if (!jig.CompleteArc())
                                        {
                                            Active.Editor.WriteMessage("\nUnable to create an arc. The three points must be distinct and non-collinear.");
                                            // The jig is back at the endpoint stage, so the
                                            // user is asked for the endpoint again.
                                            continue;
                                        }
                                    }
                                    continue;
                                case Autodesk.AutoCAD.EditorInput.PromptStatus.None:
                                    // If the user pressed Enter to terminate, finalize
                                    // and remove extraneous geometry from the arc, then exit the loop
                                    if (!jig.Finish())
                                        return;
                                    jig.AddExtraLines();
                                    // Commit happens only after Enter with at least one completed
                                    // arc. Every other exit path discards the work.
                                    tr.Commit();
                                    return;
                                default:
                                    return;
                            }
                        }
                    }
                }
            }
            finally
            {
                Application.SetSystemVariable("OSMODE", originalOsMode);
            }
        }
    }
}
