/*
 * Appends the name of every layer in the active drawing to a caller-supplied list, walking the
 * layer table inside an open-close transaction.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using System.Collections.Generic;
using AutoCADApp = Autodesk.AutoCAD.ApplicationServices.Application;

namespace Common
{
    public static class LevelUtility
    {
        public static Document Document => AutoCADApp.DocumentManager.MdiActiveDocument;

        public static Database Database => Document.Database;

        public static void BuilldLayerList(ref List<string> layers) 
        {
            using (Transaction trans = Database.TransactionManager.StartOpenCloseTransaction())
            {
                var layerTab = trans.GetObject(Database.LayerTableId, OpenMode.ForRead) as LayerTable;

                // The list is not cleared first, so repeated calls with one list add every layer
                // name again.
                foreach (ObjectId layerId in layerTab)
                {
                    var layer = trans.GetObject(layerId, OpenMode.ForWrite) as LayerTableRecord;
                    layers.Add(layer.Name);
                }
            }
        }
    }
}
