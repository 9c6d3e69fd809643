using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using BelneVel.Properties;

namespace BelneVel
{
    /// <summary>
    /// The commands the palette sends: place the current assembly's panels and post, connect a
    /// panel to its post, move signs to the active alignment, and group or ungroup labels.
    /// </summary>
    public static class PlacementCommands
    {
        /// <summary>
        /// Lays out the current assembly's panels and inserts them about a picked point; back
        /// panels are turned 180 degrees. Each gets its Panel record (13 values), and its
        /// Alignment record and alignment angle when an alignment is active.
        /// </summary>
        [CommandMethod("FDOTDRAWPANELENT")]
        public static void DrawPanels()
        {
            SignAssembly assembly = PeltelinSigns.CurAssembly;
            if (assembly == null || assembly.Panels.Count == 0 || assembly.IsPostOnly)
            {
                PeltelinSigns.DisplayMessage("The assembly has no panels to place.", false);
                return;
            }
            if (!TryGetPlacement("Pick the panel location", true, out Point3d location, out ObjectId alignmentId, out double angle))
                return;

            PeltelinSigns.UpdateSignAssemblyLayout(assembly);
            var ids = new List<ObjectId>();
            foreach (SignPanel panel in assembly.Panels)
            {
                panel.AssemblyName = assembly.Name;
                ObjectId id = PeltelinSigns.AddSignPanelToDatabase(panel, !panel.Front, Active.Database);
                if (id.IsNull)
                {
                    PeltelinSigns.DisplayMessage("Panel " + panel.PanelName + " not found in its block library.", false);
                    continue;
                }
                Move(id, location - Point3d.Origin);
                PeltelinSigns.AddXrecord(id, "Panel", Texts(assembly.Name, panel.Application, panel.PanelClass, panel.PanelName, panel.PanelDescription,
                    panel.PanelSize, panel.State, panel.Front.ToString(), panel.Row.ToString(), panel.Column.ToString(),
                    assembly.CreatedTime.Ticks.ToString(), panel.PayName, panel.PayItem));
                if (assembly.Structure == "Panel and Post Combined")
                    PeltelinSigns.AddXrecord(id, "PostCombined", PostValues(assembly));
                ids.Add(id);
            }
            Finish(ids, alignmentId, location, angle, true);
            if (Settings.Default.userGroupPanels && ids.Count > 0)
                AddGroup(assembly.Name, ids);
            PeltelinSigns.DisplayMessage(ids.Count + " panel(s) of " + assembly.Name + " placed.", true);
        }

        /// <summary>
        /// Inserts the current assembly's post at a picked point with its Post record: assembly
        /// name, pay item, installation, mounting, state, sign type, option, creation ticks, block,
        /// then the pay item number and, per added pay item, its number and description.
        /// </summary>
        [CommandMethod("FDOTDRAWPOSTENT")]
        public static void DrawPost()
        {
            SignAssembly assembly = PeltelinSigns.CurAssembly;
            if (assembly == null || assembly.IsPanelOnly || string.IsNullOrWhiteSpace(assembly.Post.BlockName))
            {
                PeltelinSigns.DisplayMessage("The assembly has no post to place.", false);
                return;
            }
            if (!TryGetPlacement("Pick the post location", false, out Point3d location, out ObjectId alignmentId, out double angle))
                return;

            assembly.Post.AssemblyName = assembly.Name;
            ObjectId id = PeltelinSigns.AddSignPostToDatabase(assembly.Post, Active.Database);
            if (id.IsNull)
            {
                PeltelinSigns.DisplayMessage("Post " + assembly.Post.BlockName + " not found in the post library.", false);
                return;
            }
            Move(id, location - Point3d.Origin);
            PeltelinSigns.AddXrecord(id, "Post", PostValues(assembly));
            Finish(new List<ObjectId> { id }, alignmentId, location, angle, false);
            PeltelinSigns.DisplayMessage("Post of " + assembly.Name + " placed.", true);
        }

        /// <summary>
        /// Draws a connector from a picked panel to a picked post of the same assembly.
        /// </summary>
        [CommandMethod("FDOTCONNECTPANELPOST")]
        public static void ConnectPanelPost()
        {
            ObjectId panelId = PickSign("\nSelect panel: ", "Panel");
            if (panelId.IsNull) return;
            ObjectId postId = PickSign("\nSelect post: ", "Post");
            if (postId.IsNull) return;
            if (PeltelinSigns.GetPanelAssemblyNameXrecord(panelId) != PeltelinSigns.GetPostAssemblyNameXrecord(postId))
            {
                PeltelinSigns.DisplayMessage("The panel and the post belong to different assemblies.", false);
                return;
            }
            Connector.AddConnector(panelId, postId);
            PeltelinSigns.DisplayMessage("Connected.", true);
        }

        /// <summary>
        /// Connects a panel in an external reference to a post of this drawing.
        /// </summary>
        [CommandMethod("FDOTCONNECTXREF")]
        public static void ConnectXref()
        {
            PromptEntityResult xref = Active.Editor.GetEntity(new PromptEntityOptions("\nSelect the external reference: "));
            if (xref.Status != PromptStatus.OK) return;
            PromptResult child = Active.Editor.GetString(new PromptStringOptions("\nHandle of the panel in the reference: "));
            if (child.Status != PromptStatus.OK) return;
            ObjectId panelId = PeltelinSigns.GetXrefChildId(xref.ObjectId.Handle, new Handle(Convert.ToInt64(child.StringResult, 16)));
            if (panelId.IsNull || !PeltelinSigns.ContainsXrecord(panelId, "Panel"))
            {
                PeltelinSigns.DisplayMessage("No panel of an external reference there.", false);
                return;
            }
            ObjectId postId = PickSign("\nSelect post: ", "Post");
            if (!postId.IsNull) Connector.AddConnector(panelId, postId);
        }

        /// <summary>
        /// Ties every panel and post of a picked assembly to the active alignment and turns them
        /// to it.
        /// </summary>
        [CommandMethod("FDOTUPDATEALIGNMENT")]
        public static void UpdateAlignment()
        {
            ObjectId alignmentId = ActiveAlignment();
            if (alignmentId.IsNull)
            {
                PeltelinSigns.DisplayMessage("No active alignment.", false);
                return;
            }
            string assemblyName = PickAssembly();
            if (assemblyName == null) return;
            List<ObjectId> panelIds = PeltelinSigns.GetAssemblyPanelIds(assemblyName);
            ObjectId postId = PeltelinSigns.GetAssemblyPostId(assemblyName);
            if (panelIds.Count > 0)
            {
                Point3d center = PeltelinSigns.GetCenterPoint(panelIds);
                Finish(panelIds, alignmentId, center, PeltelinSigns.GetAlignAngle(alignmentId, true, center) - CurrentAngle(panelIds[0]), true);
            }
            if (!postId.IsNull)
            {
                Point3d center = PeltelinSigns.GetCenterPoint(postId);
                Finish(new List<ObjectId> { postId }, alignmentId, center, PeltelinSigns.GetAlignAngle(alignmentId, false, center) - CurrentAngle(postId), false);
            }
            Connector.UpdateConnectors();
            PeltelinSigns.DisplayMessage(assemblyName + " follows alignment " + PeltelinSigns.GetAlignmentName(alignmentId) + ".", true);
        }

        /// <summary>
        /// Puts the labels of a picked assembly's panels into the assembly's group.
        /// </summary>
        [CommandMethod("FDOTGROUPLABEL")]
        public static void GroupLabels()
        {
            string assemblyName = PickAssembly();
            if (assemblyName == null) return;
            List<ObjectId> panelIds = PeltelinSigns.GetAssemblyPanelIds(assemblyName);
            List<ObjectId> ids = panelIds.Concat(panelIds.SelectMany(PeltelinSigns.GetLabels)).ToList();
            RemoveGroup(assemblyName);
            AddGroup(assemblyName, ids);
            PeltelinSigns.DisplayMessage("Group " + assemblyName + ": " + ids.Count + " object(s).", true);
        }

        /// <summary>
        /// Removes a picked assembly's group; its objects stay.
        /// </summary>
        [CommandMethod("FDOTUNGROUPLABEL")]
        public static void UngroupLabels()
        {
            string assemblyName = PickAssembly();
            if (assemblyName == null) return;
            PeltelinSigns.DisplayMessage(RemoveGroup(assemblyName) ? "Group " + assemblyName + " removed." : "No group " + assemblyName + ".", true);
        }

        private static bool TryGetPlacement(string message, bool isPanel, out Point3d location, out ObjectId alignmentId, out double angle)
        {
            angle = 0;
            alignmentId = ActiveAlignment();
            PromptPointResult point = Active.Editor.GetPoint(new PromptPointOptions("\n" + message + ": "));
            location = point.Value;
            if (point.Status != PromptStatus.OK)
                return false;
            if (!alignmentId.IsNull)
                return true;
            var options = new PromptDoubleOptions("\nAngle <0>: ") { AllowNone = true, DefaultValue = 0, UseDefaultValue = true };
            PromptDoubleResult result = Active.Editor.GetDouble(options);
            if (result.Status != PromptStatus.OK && result.Status != PromptStatus.None)
                return false;
            angle = (result.Status == PromptStatus.OK ? result.Value : 0) * Math.PI / 180;
            return true;
        }

        /// <summary>
        /// Turns the placed signs about the point, by the alignment's angle when there is an
        /// alignment (which each sign then records), else by the given angle.
        /// </summary>
        private static void Finish(List<ObjectId> ids, ObjectId alignmentId, Point3d center, double angle, bool isPanel)
        {
            if (ids.Count == 0) return;
            if (!alignmentId.IsNull)
            {
                string handle = alignmentId.Handle.ToString();
                foreach (ObjectId id in ids)
                    PeltelinSigns.AddXrecord(id, "Alignment", Texts(handle));
                if (angle == 0)
                    angle = PeltelinSigns.GetAlignAngle(alignmentId, isPanel, center);
            }
            if (angle != 0)
                PeltelinSigns.RotateBlocks(ids, center, angle);
        }

        private static double CurrentAngle(ObjectId id)
        {
            using (Transaction trans = Active.Database.TransactionManager.StartOpenCloseTransaction())
                return ((BlockReference)trans.GetObject(id, OpenMode.ForRead)).Rotation;
        }

        private static ObjectId ActiveAlignment()
        {
            string name = Settings.Default.userActiveAlignmentName;
            if (string.IsNullOrWhiteSpace(name)) return ObjectId.Null;
            foreach (ObjectId id in Active.CivilDoc.GetAlignmentIds())
                if (PeltelinSigns.GetAlignmentName(id) == name) return id;
            return ObjectId.Null;
        }

        private static ObjectId PickSign(string message, string record)
        {
            PromptEntityResult result = Active.Editor.GetEntity(new PromptEntityOptions(message));
            if (result.Status != PromptStatus.OK) return ObjectId.Null;
            if (PeltelinSigns.ContainsXrecord(result.ObjectId, record)) return result.ObjectId;
            PeltelinSigns.DisplayMessage("Not a valid " + record.ToLower() + ".", false);
            return ObjectId.Null;
        }

        private static string PickAssembly()
        {
            PromptEntityResult result = Active.Editor.GetEntity(new PromptEntityOptions("\nSelect a panel or post of the assembly: "));
            if (result.Status != PromptStatus.OK) return null;
            if (PeltelinSigns.GetAssemblyName(result.ObjectId, out string name)) return name;
            PeltelinSigns.DisplayMessage("Not part of an assembly.", false);
            return null;
        }

        private static void Move(ObjectId id, Vector3d displacement)
        {
            using (Transaction trans = Active.Database.TransactionManager.StartTransaction())
            {
                ((Entity)trans.GetObject(id, OpenMode.ForWrite)).TransformBy(Matrix3d.Displacement(displacement));
                trans.Commit();
            }
        }

        private static TypedValue[] PostValues(SignAssembly assembly)
        {
            SignPost post = assembly.Post;
            var values = new List<string> { assembly.Name, post.PayItem, post.Installation, post.Mounting, post.State, post.SignType, post.Option,
                assembly.CreatedTime.Ticks.ToString(), post.BlockName, post.PayName };
            foreach (PayItemEntry entry in post.PayItems)
            {
                values.Add(entry.PayItemNumber);
                values.Add(entry.PayItemDescription);
            }
            return Texts(values.ToArray());
        }

        private static TypedValue[] Texts(params string[] values) =>
            values.Select(v => new TypedValue((int)DxfCode.Text, v ?? string.Empty)).ToArray();

        private static void AddGroup(string name, List<ObjectId> ids)
        {
            using (Transaction trans = Active.Database.TransactionManager.StartTransaction())
            {
                var groups = (DBDictionary)trans.GetObject(Active.Database.GroupDictionaryId, OpenMode.ForWrite);
                var group = new Group(name, true);
                groups.SetAt(name, group);
                trans.AddNewlyCreatedDBObject(group, true);
                group.Append(new ObjectIdCollection(ids));
                trans.Commit();
            }
        }

        private static bool RemoveGroup(string name)
        {
            using (Transaction trans = Active.Database.TransactionManager.StartTransaction())
            {
                var groups = (DBDictionary)trans.GetObject(Active.Database.GroupDictionaryId, OpenMode.ForWrite);
                if (!groups.Contains(name)) return false;
                trans.GetObject(groups.Remove(name), OpenMode.ForWrite).Erase();
                trans.Commit();
                return true;
            }
        }
    }
}
