/*
 * Lists the names of the active drawing's multileader styles into a caller's list. Document and
 * Database resolve the active drawing on every access, so the result reflects whichever drawing is
 * current when BuildLabelStyleList runs.
 */
using System.Windows;
using System.Windows.Interop;
using System.Windows.Controls;
using System.Collections.Generic;

using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.ApplicationServices.Core;
using PlaceBlockGroupCore.Utils;
using Common;
using PlaceBlockGroupCore;

namespace Common
{
    public static class DimensionUtility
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
        /// Names are appended to the given list rather than replacing it, so reusing a list without
        /// clearing it repeats earlier names.
        /// </summary>
        public static void BuildLabelStyleList(ref List<string> styles)
        {
            using (Transaction tr = Database.TransactionManager.StartOpenCloseTransaction())
            {
                DBDictionary dict = (DBDictionary)tr.GetObject(Database.MLeaderStyleDictionaryId, OpenMode.ForRead);
                foreach (var item in dict)
                {
                    var style = (MLeaderStyle)tr.GetObject(item.Value, OpenMode.ForRead);
                    styles.Add(style.Name);
                }
            }
        }
    }
}
