/*
 * Lists the names of the active drawing's text styles into a caller's list, resolving the current
 * drawing on every access. TimeRecord holds a name, an elapsed time and a count.
 */
using System;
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
    public static class TextUtility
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
        /// Appends rather than replaces, so a reused list gains duplicates; each record is cast to
        /// TextStyleTableRecord to read its name.
        /// </summary>
        public static void BuilldTextStyleList(ref List<string> styles)
        {
            using (Transaction tr = Database.TransactionManager.StartOpenCloseTransaction())
            {
                SymbolTable table = (SymbolTable)tr.GetObject(Database.TextStyleTableId, OpenMode.ForRead);
                foreach (var item in table)
                {
                    var tableStyle = (TextStyleTableRecord)tr.GetObject(item, OpenMode.ForRead);
                    styles.Add(tableStyle.Name);
                }
            }
        }
    }

    public class TimeRecord
    {
        public String Name { get; set; }
        public TimeSpan Elapsed { get; set; }
        public int Count { get; set; }
    }
}
