using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace BelneVel
{
    /// <summary>
    /// A connector is a LINE from a panel to the post of its assembly. Its "Connector" xrecord holds
    /// four handle values (code 5): empty, the panel's handle, empty, the post's handle, the layout
    /// the legacy upgrade writes and ZoomAndHighlight reads.
    /// </summary>
    public static class Connector
    {
        /// <summary>
        /// Connects every panel of the assembly that has no connector yet to the assembly's post.
        /// </summary>
        public static void AddConnector(string assemblyName)
        {
            try
            {
                ObjectId postId = PeltelinSigns.GetAssemblyPostId(assemblyName);
                if (postId.IsNull)
                {
                    PeltelinSigns.DisplayMessage("Assembly " + assemblyName + " has no post.", false);
                    return;
                }
                foreach (ObjectId panelId in PeltelinSigns.GetAssemblyPanelIds(assemblyName))
                    if (GetPanelConnectorIds(panelId).Count == 0)
                        AddConnector(panelId, postId);
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Connector - AddConnector: " + ex.Message);
            }
        }

        /// <summary>
        /// Draws a line from the panel's centre to the post's centre on the connector layer and
        /// records both ends on it.
        /// </summary>
        internal static ObjectId AddConnector(ObjectId panelId, ObjectId postId)
        {
            ObjectId lineId;
            using (Transaction trans = Active.Database.TransactionManager.StartTransaction())
            {
                var space = (BlockTableRecord)trans.GetObject(Active.Database.CurrentSpaceId, OpenMode.ForWrite);
                var line = new Line(PeltelinSigns.GetCenterPoint(panelId), PeltelinSigns.GetCenterPoint(postId));
                if (PeltelinSigns.LayersToList().Contains(Properties.Settings.Default.userConnectorLayer))
                    line.Layer = Properties.Settings.Default.userConnectorLayer;
                lineId = space.AppendEntity(line);
                trans.AddNewlyCreatedDBObject(line, true);
                trans.Commit();
            }
            PeltelinSigns.AddXrecord(lineId, "Connector", new[]
            {
                new TypedValue(5, null), new TypedValue(5, PeltelinSigns.GetHandle(panelId)),
                new TypedValue(5, null), new TypedValue(5, PeltelinSigns.GetHandle(postId))
            });
            return lineId;
        }

        /// <summary>
        /// The connector lines in model space whose panel end is the given panel.
        /// </summary>
        public static List<ObjectId> GetPanelConnectorIds(ObjectId panelId)
        {
            var res = new List<ObjectId>();
            foreach (ObjectId lineId in GetConnectorIds())
            {
                var connected = new List<ObjectId>();
                ObjectId postId = ObjectId.Null, connectorPanelId = ObjectId.Null;
                GetConnectorEnds(ref connected, ref postId, ref connectorPanelId, lineId);
                if (connectorPanelId == panelId) res.Add(lineId);
            }
            return res;
        }

        /// <summary>
        /// Reads the ends of a connector: the panel from slot 1, the post from slot 3. Ends that
        /// are no longer in the drawing stay null.
        /// </summary>
        public static void GetConnectorEnds(ref List<ObjectId> connectedIds, ref ObjectId postId, ref ObjectId panelId, ObjectId connectorId)
        {
            TypedValue[] values = PeltelinSigns.GetXrecordValues(connectorId, "Connector");
            if (values == null || values.Length != 4)
                return;
            panelId = IdOf(values[1]);
            postId = IdOf(values[3]);
            if (!panelId.IsNull) connectedIds.Add(panelId);
            if (!postId.IsNull) connectedIds.Add(postId);
        }

        /// <summary>
        /// Moves both ends of every connector to the centres of its panel and post, after these
        /// were moved.
        /// </summary>
        public static void UpdateConnectors()
        {
            try
            {
                foreach (ObjectId lineId in GetConnectorIds())
                {
                    var connected = new List<ObjectId>();
                    ObjectId postId = ObjectId.Null, panelId = ObjectId.Null;
                    GetConnectorEnds(ref connected, ref postId, ref panelId, lineId);
                    if (postId.IsNull || panelId.IsNull)
                        continue;
                    Point3d start = PeltelinSigns.GetCenterPoint(panelId), end = PeltelinSigns.GetCenterPoint(postId);
                    using (Transaction trans = Active.Database.TransactionManager.StartTransaction())
                    {
                        var line = (Line)trans.GetObject(lineId, OpenMode.ForWrite);
                        line.StartPoint = start;
                        line.EndPoint = end;
                        trans.Commit();
                    }
                }
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("Connector - UpdateConnectors: " + ex.Message);
            }
        }

        internal static List<ObjectId> GetConnectorIds()
        {
            var res = new List<ObjectId>();
            using (Transaction trans = Active.Database.TransactionManager.StartOpenCloseTransaction())
            {
                var space = (BlockTableRecord)trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Active.Database), OpenMode.ForRead);
                foreach (ObjectId id in space)
                    if (!id.IsErased && id.ObjectClass.DxfName == "LINE" && PeltelinSigns.ContainsXrecord(id, "Connector"))
                        res.Add(id);
                trans.Commit();
            }
            return res;
        }

        private static ObjectId IdOf(TypedValue value)
        {
            if (value.Value == null || string.IsNullOrWhiteSpace(value.Value.ToString()))
                return ObjectId.Null;
            Active.Database.TryGetObjectId(new Handle(Convert.ToInt64(value.Value.ToString(), 16)), out ObjectId id);
            return id.IsNull || id.IsErased ? ObjectId.Null : id;
        }
    }
}
