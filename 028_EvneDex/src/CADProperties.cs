using System.Globalization;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;

namespace EvneDex
{
    /// <summary>
    /// Resolves the drawing properties named in the settings file against the current drawing.
    /// </summary>
    internal static class CADProperties
    {
        public static Database GetDB()
        {
            return Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database;
        }

        /// <summary>
        /// A colour index 0-256, "ByLayer" or "ByBlock"; null when the text is none of these.
        /// </summary>
        public static Color GetColor(string color)
        {
            string text = (color ?? "").Trim();
            if (text.ToUpper() == "BYLAYER") return Color.FromColorIndex(ColorMethod.ByLayer, 256);
            if (text.ToUpper() == "BYBLOCK") return Color.FromColorIndex(ColorMethod.ByBlock, 0);
            short index;
            if (short.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out index) && index >= 0 && index <= 256)
                return Color.FromColorIndex(ColorMethod.ByAci, index);
            return null;
        }

        public static ObjectId GetTextStyle(string name, out bool found, Database db)
        {
            return GetRecord(db.TextStyleTableId, name, out found, db);
        }

        public static ObjectId GetLayer(string name, out bool found, Database db)
        {
            return GetRecord(db.LayerTableId, name, out found, db);
        }

        public static ObjectId GetLineType(string name, out bool found, Database db)
        {
            return GetRecord(db.LinetypeTableId, name, out found, db);
        }

        /// <summary>
        /// A width in millimetres ("0.35") as the nearest lineweight at or below it; anything else is ByLayer.
        /// </summary>
        public static LineWeight GetLineWeight(string weight)
        {
            double millimetres;
            if (!double.TryParse((weight ?? "").Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out millimetres) || millimetres < 0)
                return LineWeight.ByLayer;
            LineWeight result = LineWeight.LineWeight000;
            foreach (LineWeight lineWeight in System.Enum.GetValues(typeof(LineWeight)))
                if ((int)lineWeight >= 0 && (int)lineWeight <= millimetres * 100 + 1e-9 && (int)lineWeight > (int)result) result = lineWeight;
            return result;
        }

        private static ObjectId GetRecord(ObjectId tableId, string name, out bool found, Database db)
        {
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                SymbolTable table = (SymbolTable)tr.GetObject(tableId, OpenMode.ForRead);
                found = !string.IsNullOrEmpty(name) && table.Has(name);
                ObjectId id = found ? table[name] : ObjectId.Null;
                tr.Commit();
                return id;
            }
        }
    }
}
