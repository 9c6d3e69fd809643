// The host's own commands, each plain: LIST (the screen: kind, handle, fields, XData, owned objects and what is drawn),
// REGEN, OPEN, SAVE, SAVEAS, NETLOAD, REBUILDCORRIDOR (Civil 3D's), and LINE and PLINE (POLYLINE), which parts send and scripts use to make input.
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
            Add("REBUILDCORRIDOR", RebuildCorridor);
            DrawingCommands.Register();
            WindowCommands.Register();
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

        /// <summary>Civil 3D's corridor rebuild: every corridor of the drawing runs its assembly again at each station.</summary>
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
