using Autodesk.AutoCAD.DatabaseServices;

namespace BelneVel
{
    public static class CADProperties
    {
        /// <summary>
        /// Puts a placed panel or post on its layer: the given one when db has it, else the layer
        /// of its state (the panel or post layer of the StateSymbology entry); otherwise the layer
        /// is left as it is.
        /// </summary>
        public static void SetEntityProperties(ObjectId id, bool isPanel, string state, string layer, Database db)
        {
            using (Transaction trans = db.TransactionManager.StartOpenCloseTransaction())
            {
                var layers = (LayerTable)trans.GetObject(db.LayerTableId, OpenMode.ForRead);
                string stateLayer = isPanel ? PeltelinSigns.appSettings.GetPanelLayer(state) : PeltelinSigns.appSettings.GetPostLayer(state);
                var entity = (Entity)trans.GetObject(id, OpenMode.ForWrite);
                if (!string.IsNullOrWhiteSpace(layer) && layers.Has(layer))
                    entity.Layer = layer;
                else if (!string.IsNullOrWhiteSpace(stateLayer) && layers.Has(stateLayer))
                    entity.Layer = stateLayer;
                trans.Commit();
            }
        }
    }
}
