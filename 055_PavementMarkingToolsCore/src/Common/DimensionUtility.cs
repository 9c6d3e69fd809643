/*
 * Collects the name of every multileader style in the active drawing into a caller-supplied list
 * by walking the drawing's multileader style dictionary inside an open-close transaction.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using System.Collections.Generic;
using AutoCADApp = Autodesk.AutoCAD.ApplicationServices.Application;

namespace Common
{
    public static class DimensionUtility
    {
        public static Document Document => AutoCADApp.DocumentManager.MdiActiveDocument;

        public static Database Database => Document.Database;

        /// <summary>
        /// Builds the leader dimension label styles.
        /// </summary>
        /// <param name="styles"></param>
        public static void BuildLabelStyleList(ref List<string> styles)
        {
            // Nothing is changed, so the transaction is disposed without a commit; with no active
            // drawing, the Database getter throws before any style is read.
            using (var trans = Database.TransactionManager.StartOpenCloseTransaction())
            {
                var NamedObjectsDictionary = (DBDictionary)trans.GetObject(Database.MLeaderStyleDictionaryId, OpenMode.ForRead);

                foreach (DBDictionaryEntry item in NamedObjectsDictionary)
                {
                    MLeaderStyle style = (MLeaderStyle)trans.GetObject(item.Value, OpenMode.ForRead);
                    // Names are appended without clearing the list first, so calling twice with
                    // the same list gives each style name twice.
                    styles.Add(style.Name);
                }
            }
        }
    }
}
