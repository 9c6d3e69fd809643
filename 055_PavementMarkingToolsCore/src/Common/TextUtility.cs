/*
 * Appends the name of every text style in the active drawing to a caller-supplied list, reading
 * the text style table inside an open-close transaction.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using System.Collections.Generic;
using AutoCADApp = Autodesk.AutoCAD.ApplicationServices.Application;

namespace Common
{
    public static class TextUtility
    {
        public static Document Document => AutoCADApp.DocumentManager.MdiActiveDocument;

        public static Database Database => Document.Database;

        public static void BuilldTextStyleList(ref List<string> styles)
        {
            using (var trans = Database.TransactionManager.StartOpenCloseTransaction())
            {
                var texts = (SymbolTable)trans.GetObject(Database.TextStyleTableId, OpenMode.ForRead);

                // Existing list entries are kept, so calling twice lists each style twice; nothing
                // is written, so no commit is needed.
                foreach (ObjectId oId in texts)
                {
                    TextStyleTableRecord txtRec = (TextStyleTableRecord)trans.GetObject(oId, OpenMode.ForRead);
                    styles.Add(txtRec.Name);
                }
            }
        }
    }
}
