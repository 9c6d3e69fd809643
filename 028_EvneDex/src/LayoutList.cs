using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;

namespace EvneDex
{
    internal class LayoutList
    {
        /// <summary>
        /// The paper-space layouts of the current drawing in tab order.
        /// </summary>
        public List<Layout> GetLayoutsPaperSpace()
        {
            List<Layout> layouts = new List<Layout>();
            Database db = CADProperties.GetDB();
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                DBDictionary layoutDictionary = (DBDictionary)tr.GetObject(db.LayoutDictionaryId, OpenMode.ForRead);
                foreach (DBDictionaryEntry entry in layoutDictionary)
                {
                    Layout layout = (Layout)tr.GetObject(entry.Value, OpenMode.ForRead);
                    if (!layout.ModelType) layouts.Add(layout);
                }
                tr.Commit();
            }
            return layouts.OrderBy(l => l.TabOrder).ToList();
        }
    }
}
