// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput.Editor (see stubs/AutoCAD): messages go to the command line's output,
// and each prompt takes the next line of the running script: a point "x,y[,z]", a number, a keyword (or its first letters),
// text, an entity's handle or a point on or near it (within 1 drawing unit), "ALL" for a selection; an empty line is Enter.
// When the script has no line left, the prompt is cancelled.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.AutoCAD.EditorInput
{
    public sealed class Editor
    {
        internal Editor(Document document)
        {
            Document = document;
        }

        public Document Document { get; }
        public Matrix3d CurrentUserCoordinateSystem { get; set; } = Matrix3d.Identity;

        public void WriteMessage(string message) => CommandLine.Write(message);

        public void WriteMessage(string message, params object[] parameter) =>
            CommandLine.Write(parameter.Length == 0 ? message : string.Format(message, parameter));

        /// <summary>Redraws the current space and prints what is drawn (the stand-in's screen).</summary>
        public void Regen() => Display.Regen(Document.Database);

        public void UpdateScreen() { }

        /// <summary>Raised while the cursor moves in a point prompt; the stand-in has no cursor: it raises it on each point answered.</summary>
        public event PointMonitorEventHandler PointMonitor;

        /// <summary>The entity inside a block reference (an xref's drawing included) nearest the point, within 1 unit.</summary>
        public PromptNestedEntityResult GetNestedEntity(PromptNestedEntityOptions options)
        {
            Point3d at = options.NonInteractivePickPoint;
            if (!options.UseNonInteractivePickPoint)
            {
                string answer = Ask(options.FullMessage);
                if (answer == null || !TryPoint(answer, out at)) return new PromptNestedEntityResult(PromptStatus.Cancel, ObjectId.Null, at, Matrix3d.Identity);
            }
            foreach (BlockReference reference in SpaceEntities().OfType<BlockReference>())
            {
                var block = (BlockTableRecord)reference.BlockTableRecord.Target;
                BlockTableRecord inside = block.IsFromExternalReference
                    ? (BlockTableRecord)block.GetXrefDatabase(false).CurrentSpaceId.Target
                    : block;
                Point3d local = reference.BlockTransform.Inverse() * at;
                Entity found = inside.Select(id => (Entity)id.Target).Select(e => new { e, d = DistanceTo(e, local) })
                    .Where(x => x.d <= 1).OrderBy(x => x.d).FirstOrDefault()?.e;
                if (found != null) return new PromptNestedEntityResult(PromptStatus.OK, found.ObjectId, at, reference.BlockTransform);
            }
            return new PromptNestedEntityResult(PromptStatus.Error, ObjectId.Null, at, Matrix3d.Identity);
        }

        private ViewTableRecord currentView = new ViewTableRecord();

        /// <summary>A copy of the current view (the stand-in has no screen: the view is only kept).</summary>
        public ViewTableRecord GetCurrentView() => currentView.Copy();

        public void SetCurrentView(ViewTableRecord value) => currentView = value.Copy();

        /// <summary>Runs a command now: the name, then its inputs (points, numbers, ids, text; "" is Enter).</summary>
        public void Command(params object[] parameter)
        {
            if (parameter.Length == 0) return;
            CommandLine.Execute(Text(parameter[0]), parameter.Skip(1).Select(Text).ToList());
        }

        private static string Text(object value)
        {
            switch (value)
            {
                case Point3d p: return DrawingFiler.Format(p);
                case Point2d p: return DrawingFiler.Format(p.X) + "," + DrawingFiler.Format(p.Y);
                case ObjectId id: return id.Handle.ToString();
                case IFormattable f: return f.ToString(null, CultureInfo.InvariantCulture);
                default: return Convert.ToString(value);
            }
        }

        /// <summary>Shows the prompt and takes the script's next line (null: cancelled, also by a line *Cancel*, the Esc key).</summary>
        private static string Ask(string message)
        {
            string answer = CommandLine.Read();
            if (answer?.Trim() == "*Cancel*") answer = null;
            CommandLine.Write("\n" + message.TrimStart('\n') + " " + (answer ?? "*Cancel*"));
            return answer?.Trim();
        }

        private static bool IsKeyword(PromptOptions options, string answer, out Keyword keyword)
        {
            keyword = options.Keywords.Match(answer);
            return keyword != null;
        }

        public PromptPointResult GetPoint(string message) => GetPoint(new PromptPointOptions(message));

        public PromptPointResult GetPoint(PromptPointOptions options)
        {
            while (true)
            {
                string answer = Ask(options.FullMessage);
                if (answer == null) return new PromptPointResult(PromptStatus.Cancel, null, Point3d.Origin);
                if (answer == "" && (options.AllowNone || options.Keywords.Default != null))
                    return options.Keywords.Default != null
                        ? new PromptPointResult(PromptStatus.Keyword, options.Keywords.Default, Point3d.Origin)
                        : new PromptPointResult(PromptStatus.None, null, Point3d.Origin);
                if (TryPoint(answer, out Point3d point))
                {
                    Monitor(point);
                    return new PromptPointResult(PromptStatus.OK, null, point);
                }
                if (IsKeyword(options, answer, out Keyword k)) return new PromptPointResult(PromptStatus.Keyword, k.GlobalName, Point3d.Origin);
                CommandLine.Write("\nPoint or option keyword required.");
            }
        }

        /// <summary>Raises PointMonitor for the point and prints the tool tip and what the handlers draw (the stand-in's screen).</summary>
        private void Monitor(Point3d point)
        {
            if (PointMonitor == null) return;
            var draw = new GraphicsInterface.ViewportDraw();
            var e = new PointMonitorEventArgs(new InputPointContext(point, point, draw));
            PointMonitor(this, e);
            if (e.ToolTip.Length > 0) CommandLine.Write("\n[tool tip] " + e.ToolTip);
            foreach (string drawn in draw.Geometry.Drawn) CommandLine.Write("\nPreview: " + drawn);
        }

        internal static bool TryPoint(string text, out Point3d point)
        {
            point = Point3d.Origin;
            if (!text.Contains(",")) return false;
            try
            {
                point = DrawingFiler.ParsePoint(text);
                return true;
            }
            catch (FormatException)
            {
                return false;
            }
        }

        public PromptResult GetString(string message) => GetString(new PromptStringOptions(message));

        public PromptResult GetString(PromptStringOptions options)
        {
            string answer = Ask(options.FullMessage);
            if (answer == null) return new PromptResult(PromptStatus.Cancel, null);
            if (answer == "" && options.UseDefaultValue) answer = options.DefaultValue;
            if (!options.AllowSpaces && answer.Contains(" ")) answer = answer.Substring(0, answer.IndexOf(' '));
            return new PromptResult(PromptStatus.OK, answer);
        }

        public PromptResult GetKeywords(string message, params string[] globalKeywords)
        {
            var options = new PromptKeywordOptions(message);
            foreach (string k in globalKeywords) options.Keywords.Add(k);
            return GetKeywords(options);
        }

        public PromptResult GetKeywords(PromptKeywordOptions options)
        {
            while (true)
            {
                string answer = Ask(options.FullMessage);
                if (answer == null) return new PromptResult(PromptStatus.Cancel, null);
                if (answer == "" && options.Keywords.Default != null) return new PromptResult(PromptStatus.OK, options.Keywords.Default);
                if (answer == "" && options.AllowNone) return new PromptResult(PromptStatus.None, null);
                if (IsKeyword(options, answer, out Keyword k)) return new PromptResult(PromptStatus.OK, k.GlobalName);
                CommandLine.Write("\nInvalid option keyword.");
            }
        }

        public PromptIntegerResult GetInteger(string message) => GetInteger(new PromptIntegerOptions(message));

        public PromptIntegerResult GetInteger(PromptIntegerOptions options)
        {
            PromptDoubleResult r = GetNumber(options, options.AllowNone, options.UseDefaultValue, options.DefaultValue,
                options.AllowZero, options.AllowNegative, options.LowerLimit, options.UpperLimit, true);
            return new PromptIntegerResult(r.Status, r.StringResult, (int)r.Value);
        }

        public PromptDoubleResult GetDouble(string message) => GetDouble(new PromptDoubleOptions(message));

        public PromptDoubleResult GetDouble(PromptDoubleOptions options) =>
            GetNumber(options, options.AllowNone, options.UseDefaultValue, options.DefaultValue,
                options.AllowZero, options.AllowNegative, options.LowerLimit, options.UpperLimit, false);

        private static PromptDoubleResult GetNumber(PromptOptions options, bool allowNone, bool useDefault, double defaultValue,
            bool allowZero, bool allowNegative, double lower, double upper, bool integer)
        {
            while (true)
            {
                string answer = Ask(options.FullMessage);
                if (answer == null) return new PromptDoubleResult(PromptStatus.Cancel, null, 0);
                if (answer == "" && useDefault) return new PromptDoubleResult(PromptStatus.OK, null, defaultValue);
                if (answer == "" && allowNone) return new PromptDoubleResult(PromptStatus.None, null, 0);
                if (IsKeyword(options, answer, out Keyword k)) return new PromptDoubleResult(PromptStatus.Keyword, k.GlobalName, 0);
                bool ok = integer
                    ? int.TryParse(answer, NumberStyles.Integer, CultureInfo.InvariantCulture, out int i) && (answer = i.ToString()) != null
                    : double.TryParse(answer, NumberStyles.Float, CultureInfo.InvariantCulture, out double _);
                if (!ok) CommandLine.Write(integer ? "\nRequires an integer value." : "\nRequires numeric value.");
                else
                {
                    double value = double.Parse(answer, CultureInfo.InvariantCulture);
                    if (value == 0 && !allowZero) CommandLine.Write("\nValue must not be zero.");
                    else if (value < 0 && !allowNegative) CommandLine.Write("\nValue must be positive.");
                    else if (value < lower || value > upper) CommandLine.Write("\nValue out of range.");
                    else return new PromptDoubleResult(PromptStatus.OK, null, value);
                }
            }
        }

        public PromptEntityResult GetEntity(string message) => GetEntity(new PromptEntityOptions(message));

        public PromptEntityResult GetEntity(PromptEntityOptions options)
        {
            while (true)
            {
                string answer = Ask(options.FullMessage);
                if (answer == null) return new PromptEntityResult(PromptStatus.Cancel, null, ObjectId.Null, Point3d.Origin);
                if (answer == "" && options.AllowNone) return new PromptEntityResult(PromptStatus.None, null, ObjectId.Null, Point3d.Origin);
                if (IsKeyword(options, answer, out Keyword k)) return new PromptEntityResult(PromptStatus.Keyword, k.GlobalName, ObjectId.Null, Point3d.Origin);
                Entity picked = Pick(answer, out Point3d at);
                if (picked == null) CommandLine.Write("\nNothing selected.");
                else if (!options.Allows(picked.GetType())) CommandLine.Write("\n" + options.RejectMessage.TrimStart('\n'));
                else return EntityEnding(new PromptEntityResult(PromptStatus.OK, null, picked.ObjectId, at));
            }
        }

        /// <summary>Raised as an entity prompt ends; a handler may put another object in the result (a plain EventHandler:
        /// the parts' own classes named PromptForEntityEndingEventHandler would clash with AutoCAD's delegate of that name).</summary>
        public event EventHandler<PromptForEntityEndingEventArgs> PromptForEntityEnding;

        private PromptEntityResult EntityEnding(PromptEntityResult result)
        {
            if (PromptForEntityEnding == null) return result;
            var e = new PromptForEntityEndingEventArgs(result);
            PromptForEntityEnding(this, e);
            return e.Result;
        }

        /// <summary>Runs one step of a jig: its sampler takes the next input, then it updates; returns that input's result.</summary>
        public PromptResult Drag(Jig jig)
        {
            var prompts = new JigPrompts(this);
            SamplerStatus status = jig.RunSampler(prompts);
            PromptResult result = prompts.Last ?? new PromptResult(PromptStatus.Cancel, null);
            if (status == SamplerStatus.Cancel && result.Status == PromptStatus.OK) return new PromptResult(PromptStatus.Cancel, null);
            if (result.Status == PromptStatus.OK) jig.RunUpdate();
            return result;
        }

        /// <summary>The entity of the current space that a handle names, or the nearest one within 1 unit of a point.</summary>
        private Entity Pick(string answer, out Point3d at)
        {
            List<Entity> entities = SpaceEntities();
            if (TryPoint(answer, out at))
            {
                Point3d p = at;
                return entities.Select(e => new { e, d = DistanceTo(e, p) }).Where(x => x.d <= 1).OrderBy(x => x.d).FirstOrDefault()?.e;
            }
            return entities.FirstOrDefault(e => string.Equals(e.Handle.ToString(), answer, StringComparison.OrdinalIgnoreCase));
        }

        private static double DistanceTo(Entity e, Point3d p)
        {
            if (e is Curve c && c.Segments().Count > 0) return c.GetClosestPointTo(p, false).DistanceTo(p);
            Extents3d? box = e.Bounds;
            if (box == null) return double.MaxValue;
            Point3d min = box.Value.MinPoint, max = box.Value.MaxPoint;
            var inside = new Point3d(Math.Max(min.X, Math.Min(p.X, max.X)), Math.Max(min.Y, Math.Min(p.Y, max.Y)), Math.Max(min.Z, Math.Min(p.Z, max.Z)));
            return inside.DistanceTo(p);
        }

        private List<Entity> SpaceEntities() =>
            ((BlockTableRecord)Document.Database.CurrentSpaceId.Target).Select(id => (Entity)id.Target).ToList();

        /// <summary>The smallest closed curve of the current space around the point (a copy, not in the drawing) and, with
        /// islands, copies of the closed curves inside it; the stand-in finds no areas bounded by several open curves.</summary>
        public DBObjectCollection TraceBoundary(Point3d seedPoint, bool detectIslands)
        {
            var result = new DBObjectCollection();
            List<Curve> closed = SpaceEntities().OfType<Curve>().Where(c => c.Segments().Count > 0 && c.Closed).ToList();
            Curve outer = closed.Where(c => Chain.Encloses(c.Segments(), seedPoint)).OrderBy(c => Math.Abs(Segment.Area(c.Segments()))).FirstOrDefault();
            if (outer == null) return result;
            result.Add((DBObject)outer.Clone());
            if (detectIslands)
                foreach (Curve island in closed.Where(c => c != outer && !Chain.Encloses(c.Segments(), seedPoint) &&
                                                           Chain.Points(c.Segments()).All(p => Chain.Encloses(outer.Segments(), p))))
                    result.Add((DBObject)island.Clone());
            return result;
        }

        public PromptSelectionResult GetSelection() => GetSelection(new PromptSelectionOptions(), null);

        public PromptSelectionResult GetSelection(SelectionFilter filter) => GetSelection(new PromptSelectionOptions(), filter);

        public PromptSelectionResult GetSelection(PromptSelectionOptions options) => GetSelection(options, null);

        /// <summary>Each line adds entities (a handle, a point, or ALL) until an empty line; the filter then applies.</summary>
        public PromptSelectionResult GetSelection(PromptSelectionOptions options, SelectionFilter filter)
        {
            var chosen = new List<Entity>();
            while (true)
            {
                string answer = Ask(options.MessageForAdding);
                if (answer == null && chosen.Count == 0) return new PromptSelectionResult(PromptStatus.Cancel, null, null);
                if (string.IsNullOrEmpty(answer)) break;
                if (answer.Equals("ALL", StringComparison.OrdinalIgnoreCase)) chosen.AddRange(SpaceEntities());
                else if (Pick(answer, out Point3d _) is Entity e) chosen.Add(e);
                else CommandLine.Write("\nNothing selected.");
                if (options.SingleOnly && chosen.Count > 0) break;
            }
            if (options.RejectObjectsOnLockedLayers) chosen.RemoveAll(e => e.LayerId.Target is LayerTableRecord layer && layer.IsLocked);
            return Selected(chosen.Distinct().Where(e => filter == null || filter.Matches(e)));
        }

        public PromptSelectionResult SelectAll() => SelectAll(null);

        public PromptSelectionResult SelectAll(SelectionFilter filter) =>
            Selected(SpaceEntities().Where(e => filter == null || filter.Matches(e)));

        private ObjectId[] implied = new ObjectId[0];

        /// <summary>What SetImpliedSelection left picked (a script picks nothing ahead of a command).</summary>
        public PromptSelectionResult SelectImplied() =>
            implied.Length == 0 ? new PromptSelectionResult(PromptStatus.Error, null, null) : new PromptSelectionResult(PromptStatus.OK, null, new SelectionSet(implied.ToList()));

        public void SetImpliedSelection(ObjectId[] selectedObjects) => implied = selectedObjects.Where(id => !id.IsNull && !id.IsErased).ToArray();

        private static PromptSelectionResult Selected(IEnumerable<Entity> entities)
        {
            List<ObjectId> ids = entities.Select(e => e.ObjectId).ToList();
            return ids.Count == 0
                ? new PromptSelectionResult(PromptStatus.Error, null, null)
                : new PromptSelectionResult(PromptStatus.OK, null, new SelectionSet(ids));
        }
    }
}
