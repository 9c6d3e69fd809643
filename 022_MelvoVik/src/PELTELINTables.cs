using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace MelvoVik
{
    /// <summary>
    /// Drawing tables of the line calculator's list.
    /// </summary>
    public static class PELTELINTables
    {
        /// <summary>
        /// Asks for an insertion point and adds a table to the current space: a header row (Layer, LineType, Length), one
        /// row per listed curve, and a total row. Lengths stay in the unit the list holds.
        /// </summary>
        public static void CreateTable(List<PELTELINEntity> entities)
        {
            Document doc = Application.DocumentManager.MdiActiveDocument;
            PromptPointResult at = doc.Editor.GetPoint("\nTable insertion point: ");
            if (at.Status != PromptStatus.OK) return;
            using (doc.LockDocument())
            using (Transaction tr = doc.Database.TransactionManager.StartTransaction())
            {
                var table = new Table { Position = at.Value };
                table.SetSize(entities.Count + 2, 3);
                string[] header = { "Layer", "LineType", "Length" };
                for (int c = 0; c < 3; c++) table.Cells[0, c].TextString = header[c];
                for (int r = 0; r < entities.Count; r++)
                {
                    table.Cells[r + 1, 0].TextString = entities[r].Layer;
                    table.Cells[r + 1, 1].TextString = entities[r].LineType;
                    table.Cells[r + 1, 2].TextString = entities[r].Length.ToString("0.00###");
                }
                table.Cells[entities.Count + 1, 0].TextString = "Total";
                table.Cells[entities.Count + 1, 2].TextString = entities.Sum(e => e.Length).ToString("0.000");
                var space = (BlockTableRecord)tr.GetObject(doc.Database.CurrentSpaceId, OpenMode.ForWrite);
                space.AppendEntity(table);
                tr.AddNewlyCreatedDBObject(table, true);
                tr.Commit();
            }
        }
    }
}
