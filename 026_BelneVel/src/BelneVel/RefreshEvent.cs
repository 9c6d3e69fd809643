using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;

namespace BelneVel
{
    /// <summary>
    /// After each command of the active document, connectors follow their panels and posts, and
    /// labels and connectors whose sign is gone are erased.
    /// </summary>
    public class RefreshEvent
    {
        public RefreshEvent()
        {
            Active.Document.CommandEnded += CommandEnded;
        }

        private void CommandEnded(object sender, CommandEventArgs e)
        {
            if (e.GlobalCommandName.StartsWith("FDOT"))
                return;
            CleanLabels();
            CleanConnectors();
            Connector.UpdateConnectors();
        }

        /// <summary>
        /// Erases the note labels whose Sign xrecord names an object that is no longer there.
        /// </summary>
        public static void CleanLabels()
        {
            try
            {
                var orphans = new List<ObjectId>();
                using (Transaction trans = Active.Database.TransactionManager.StartOpenCloseTransaction())
                {
                    var space = (BlockTableRecord)trans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Active.Database), OpenMode.ForRead);
                    foreach (ObjectId id in space)
                        if (!id.IsErased && id.ObjectClass.DxfName == "AECC_GENERAL_NOTE_LABEL" && PeltelinSigns.ContainsXrecord(id, "Sign")
                            && PeltelinSigns.GetLabelSign(id) is ObjectId sign && (sign.IsNull || sign.IsErased))
                            orphans.Add(id);
                    trans.Commit();
                }
                PeltelinSigns.RemoveEnt(orphans);
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("RefreshEvent - CleanLabels: " + ex.Message);
            }
        }

        /// <summary>
        /// Erases the connectors that lost their panel or their post.
        /// </summary>
        public static void CleanConnectors()
        {
            try
            {
                var orphans = new List<ObjectId>();
                foreach (ObjectId lineId in Connector.GetConnectorIds())
                {
                    var connected = new List<ObjectId>();
                    ObjectId postId = ObjectId.Null, panelId = ObjectId.Null;
                    Connector.GetConnectorEnds(ref connected, ref postId, ref panelId, lineId);
                    if (postId.IsNull || panelId.IsNull) orphans.Add(lineId);
                }
                PeltelinSigns.RemoveEnt(orphans);
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("RefreshEvent - CleanConnectors: " + ex.Message);
            }
        }
    }
}
