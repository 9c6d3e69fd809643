// The host's own commands, each plain: LIST (the screen: kind, handle, fields, XData, owned objects and what is drawn),
// REGEN, OPEN, SAVE, SAVEAS, NETLOAD, REBUILDCORRIDOR and APPLYRULES (Civil 3D's), and LINE and PLINE (POLYLINE), which parts send and scripts use to make input.
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Runtime;
using StandIn;

namespace Host
{
    public static class BuiltInCommands
    {
        private static Document Doc => Application.DocumentManager.MdiActiveDocument;

        public static void Register()
        {
            Add("LIST", List);
            Add("REGEN", () => Doc.Editor.Regen());
            Add("OPEN", Open);
            Add("SAVE", Save);
            Add("SAVEAS", SaveAs);
            Add("NETLOAD", NetLoad);
            Add("LINE", Line);
            Add("PLINE", Pline);
            Add("POLYLINE", Pline);
            Add("BLOCKICON", BlockIcon);
            Add("ZOOM", Zoom);
            RibbonCommands.Register();
            Add("REBUILDCORRIDOR", RebuildCorridor);
            Add("APPLYRULES", ApplyRules);
            DrawingCommands.Register();
            WindowCommands.Register();
            ContextMenuCommands.Register();
        }

        private static void Add(string name, CommandCallback command) => Utils.AddCommand("HOST", name, name, CommandFlags.Modal, command);

        private static void List()
        {
            PromptSelectionResult selection = Doc.Editor.GetSelection();
            if (selection.Status != PromptStatus.OK) return;
            using (Transaction tr = Doc.TransactionManager.StartTransaction())
            {
                foreach (ObjectId id in selection.Value.GetObjectIds())
                {
                    var entity = (Entity)tr.GetObject(id, OpenMode.ForRead);
                    Print(DrawingFile.ToXml(entity, null), 1);
                    if (Display.Highlighted.Contains(entity)) CommandLine.Write("\n    highlighted");
                    foreach (string primitive in Display.Draw(entity)) CommandLine.Write("\n    drawn: " + primitive);
                }
                tr.Commit();
            }
        }

        private static void Print(XElement element, int depth)
        {
            string fields = string.Join(" ", element.Attributes().Select(a => a.Name.LocalName + "=" + a.Value));
            string text = element.HasElements ? "" : " " + element.Value;
            CommandLine.Write("\n" + new string(' ', 2 * depth) + element.Name.LocalName + " " + fields + text.TrimEnd());
            foreach (XElement child in element.Elements()) Print(child, depth + 1);
        }

        private static string AskFileName(string message)
        {
            PromptResult r = Doc.Editor.GetString(new PromptStringOptions(message) { AllowSpaces = true });
            return r.Status == PromptStatus.OK && r.StringResult.Length > 0 ? r.StringResult : null;
        }

        private static void Open()
        {
            string file = AskFileName("Enter name of drawing to open:");
            if (file != null) Application.DocumentManager.Open(file, false);
        }

        private static void Save()
        {
            if (Path.IsPathRooted(Doc.Name) && Doc.Database.Filename != "") Doc.Database.SaveAs(Doc.Name, DwgVersion.Current);
            else SaveAs();
        }

        private static void SaveAs()
        {
            string file = AskFileName("Save drawing as:");
            if (file == null) return;
            Doc.Database.SaveAs(file, DwgVersion.Current);
            Doc.Name = Doc.Database.Filename;
            CommandLine.Write("\nSaved " + Doc.Name);
        }

        private static void NetLoad()
        {
            string file = AskFileName("Assembly file name:");
            if (file != null) PluginLoader.Load(File.Exists(file) ? file : Path.Combine(Session.RepositoryRoot, file));
        }

        private static void Line()
        {
            PromptPointResult first = Doc.Editor.GetPoint("Specify first point:");
            if (first.Status != PromptStatus.OK) return;
            Point3d from = first.Value;
            while (true)
            {
                PromptPointResult next = Doc.Editor.GetPoint(new PromptPointOptions("Specify next point:") { AllowNone = true });
                if (next.Status != PromptStatus.OK) return;
                Append(new Line(from, next.Value));
                from = next.Value;
            }
        }

        private static void Pline()
        {
            PromptPointResult first = Doc.Editor.GetPoint("Specify start point:");
            if (first.Status != PromptStatus.OK) return;
            var pline = new Polyline();
            pline.AddVertexAt(0, new Point2d(first.Value.X, first.Value.Y), 0, 0, 0);
            pline.Elevation = first.Value.Z;
            var options = new PromptPointOptions("Specify next point") { AllowNone = true };
            options.Keywords.Add("Close");
            while (true)
            {
                PromptPointResult next = Doc.Editor.GetPoint(options);
                if (next.Status == PromptStatus.OK) pline.AddVertexAt(pline.NumberOfVertices, new Point2d(next.Value.X, next.Value.Y), 0, 0, 0);
                else
                {
                    if (next.Status == PromptStatus.Keyword) pline.Closed = true;
                    if (next.Status != PromptStatus.Cancel && pline.NumberOfVertices > 1) Append(pline);
                    return;
                }
            }
        }

        /// <summary>Makes a 32x32 preview icon for each block whose name matches one of the comma-separated patterns (* and ?).</summary>
        private static void BlockIcon()
        {
            PromptResult names = Doc.Editor.GetString("Enter block names <*>:");
            if (names.Status != PromptStatus.OK) return;
            string[] patterns = (names.StringResult.Length == 0 ? "*" : names.StringResult).Split(',')
                .Select(n => "^" + System.Text.RegularExpressions.Regex.Escape(n.Trim()).Replace("\\*", ".*").Replace("\\?", ".") + "$").ToArray();
            foreach (ObjectId id in (BlockTable)Doc.Database.BlockTableId.Target)
            {
                var block = (BlockTableRecord)id.Target;
                if (block.IsLayout || block.IsAnonymous ||
                    !patterns.Any(p => System.Text.RegularExpressions.Regex.IsMatch(block.Name, p, System.Text.RegularExpressions.RegexOptions.IgnoreCase))) continue;
                block.PreviewIcon = Icon(block);
                CommandLine.Write("\nIcon made for block " + block.Name + ".");
            }
        }

        /// <summary>The block's curves as an insert at the origin draws them, scaled into 32x32 pixels, black on white.</summary>
        private static System.Drawing.Bitmap Icon(BlockTableRecord block)
        {
            var curves = new System.Collections.Generic.List<Point3d[]>();
            var pieces = new DBObjectCollection();
            new BlockReference(Point3d.Origin, block.ObjectId).Explode(pieces);
            for (int i = 0; i < pieces.Count; i++)
            {
                if (pieces[i] is BlockReference nested) nested.Explode(pieces);
                else foreach (Segment s in ((Entity)pieces[i]).Segments())
                        curves.Add(Enumerable.Range(0, 17).Select(k => s.PointAt(k / 16.0)).ToArray());
            }
            var bitmap = new System.Drawing.Bitmap(32, 32);
            using (var g = System.Drawing.Graphics.FromImage(bitmap))
            {
                g.Clear(System.Drawing.Color.White);
                if (curves.Count == 0) return bitmap;
                double minX = curves.SelectMany(c => c).Min(p => p.X), maxX = curves.SelectMany(c => c).Max(p => p.X);
                double minY = curves.SelectMany(c => c).Min(p => p.Y), maxY = curves.SelectMany(c => c).Max(p => p.Y);
                double scale = 30 / System.Math.Max(System.Math.Max(maxX - minX, maxY - minY), 1e-9);
                foreach (Point3d[] c in curves)
                    g.DrawLines(System.Drawing.Pens.Black, c.Select(p => new System.Drawing.PointF((float)(1 + (p.X - minX) * scale), (float)(31 - (p.Y - minY) * scale))).ToArray());
            }
            return bitmap;
        }

        /// <summary>ZOOM Extents: the view takes the current space's extents (and is printed: the stand-in's screen).</summary>
        private static void Zoom()
        {
            var options = new PromptKeywordOptions("Specify corner of window or");
            options.Keywords.Add("All");
            options.Keywords.Add("Extents");
            if (Doc.Editor.GetKeywords(options).Status != PromptStatus.OK) return;
            var space = (BlockTableRecord)Doc.Database.CurrentSpaceId.Target;
            System.Collections.Generic.List<Extents3d> all = space.Cast<ObjectId>().Select(i => ((Entity)i.Target).Bounds)
                .Where(b => b.HasValue).Select(b => b.Value).ToList();
            if (all.Count == 0) return;
            double minX = all.Min(e => e.MinPoint.X), minY = all.Min(e => e.MinPoint.Y);
            double maxX = all.Max(e => e.MaxPoint.X), maxY = all.Max(e => e.MaxPoint.Y);
            var view = new ViewTableRecord
            {
                CenterPoint = new Point2d((minX + maxX) / 2, (minY + maxY) / 2), Width = maxX - minX, Height = maxY - minY
            };
            Doc.Editor.SetCurrentView(view);
            CommandLine.Write("\nView: center " + view.CenterPoint + " width " + Point3d.Format(view.Width) + " height " + Point3d.Format(view.Height));
        }

        /// <summary>Civil 3D's corridor rebuild: every corridor of the drawing runs its assembly again at each station.</summary>
        /// <summary>Civil 3D's Apply Rules: the network rules on the chosen pipes and structures, in the order chosen.</summary>
        private static void ApplyRules()
        {
            PromptSelectionResult selection = Doc.Editor.GetSelection();
            if (selection.Status != PromptStatus.OK) return;
            using (Transaction tr = Doc.TransactionManager.StartTransaction())
            {
                var parts = selection.Value.GetObjectIds().Where(id => tr.GetObject(id, OpenMode.ForRead) is Autodesk.Civil.DatabaseServices.Part).ToList();
                foreach (var network in parts.GroupBy(id => ((Autodesk.Civil.DatabaseServices.Part)tr.GetObject(id, OpenMode.ForRead)).NetworkId))
                    foreach (string line in ((Autodesk.Civil.DatabaseServices.Network)tr.GetObject(network.Key, OpenMode.ForRead)).ApplyRules(network))
                        CommandLine.Write("\n" + line);
                tr.Commit();
            }
        }

        private static void RebuildCorridor()
        {
            using (Transaction tr = Doc.TransactionManager.StartTransaction())
            {
                foreach (ObjectId id in (BlockTableRecord)tr.GetObject(Doc.Database.CurrentSpaceId, OpenMode.ForRead))
                    if (tr.GetObject(id, OpenMode.ForWrite) is Autodesk.Civil.DatabaseServices.Corridor corridor)
                    {
                        corridor.Rebuild();
                        CommandLine.Write("\nCorridor " + corridor.Name + " rebuilt.");
                    }
                tr.Commit();
            }
        }

        internal static void Append(Entity entity)
        {
            using (Transaction tr = Doc.TransactionManager.StartTransaction())
            {
                var space = (BlockTableRecord)tr.GetObject(Doc.Database.CurrentSpaceId, OpenMode.ForWrite);
                space.AppendEntity(entity);
                tr.AddNewlyCreatedDBObject(entity, true);
                tr.Commit();
            }
        }
    }
}
