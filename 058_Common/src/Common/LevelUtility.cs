/*
 * Lists the names of the active drawing's layers into a caller's list; the Database property
 * resolves the current drawing on every access.
 */
using System.Collections.Generic;

using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.ApplicationServices.Core;

namespace Common
{
    public static class LevelUtility
    {
        public static Document Document
        {
            get { return Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument; }
        }

        public static Database Database
        {
            get { return Document.Database; }
        }

        /// <summary>
        /// Every layer record is added in table order, and the list is appended to, not cleared, so
        /// a reused list keeps its earlier entries.
        /// </summary>
        public static void BuilldLayerList(ref List<string> layers)
        {
            using (Transaction tr = Database.TransactionManager.StartOpenCloseTransaction())
            {
                LayerTable ly = tr.GetObject(Database.LayerTableId, OpenMode.ForRead) as LayerTable;
                foreach (var item in ly)
                {
                    var layerTableRecord = tr.GetObject(item, OpenMode.ForRead) as LayerTableRecord;
                    layers.Add(layerTableRecord.Name);
                }
            }
        }
    }
}
