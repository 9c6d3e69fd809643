using System;
using Autodesk.AutoCAD.DatabaseServices;

namespace BelneVel
{
    public static class DimensionCmds
    {
        /// <summary>
        /// Gives a placed panel its attributes from the block definition, FIELD1 to FIELD6 taking
        /// the panel's fields, and puts it on the layer of its class or state.
        /// </summary>
        public static void AddBlock(ObjectId id, SignPanel panel, Database db)
        {
            if (id.IsNull)
                return;
            try
            {
                using (Transaction trans = db.TransactionManager.StartOpenCloseTransaction())
                {
                    var br = (BlockReference)trans.GetObject(id, OpenMode.ForWrite);
                    var definition = (BlockTableRecord)trans.GetObject(br.BlockTableRecord, OpenMode.ForRead);
                    foreach (ObjectId entId in definition)
                    {
                        if (!(trans.GetObject(entId, OpenMode.ForRead) is AttributeDefinition def) || def.Constant)
                            continue;
                        var attribute = new AttributeReference();
                        attribute.SetAttributeFromBlock(def, br.BlockTransform);
                        int index = def.Tag.StartsWith("FIELD") && int.TryParse(def.Tag.Substring(5), out int n) ? n - 1 : -1;
                        if (index >= 0 && index < 6 && panel.Fields[index] != null)
                            attribute.TextString = panel.Fields[index];
                        br.AttributeCollection.AppendAttribute(attribute);
                        trans.AddNewlyCreatedDBObject(attribute, true);
                    }
                    trans.Commit();
                }
                CADProperties.SetEntityProperties(id, true, panel.State, PeltelinSigns.appSettings.GetPanelClassLayer(panel.PanelClass), db);
            }
            catch (Exception ex)
            {
                LoggerUtility.Log("DimensionCmds - AddBlock: " + ex.Message);
            }
        }
    }
}
