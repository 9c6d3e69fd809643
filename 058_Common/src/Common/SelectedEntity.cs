/*
 * Carries one picked database object together with a message and a Remove flag, with no behaviour
 * of its own.
 */
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.ApplicationServices.Core;

namespace Common
{
    public class SelectedEntity
    {
        public string Message { get; set; }
        public DBObject SelectedObject { get; set; }
        public bool Remove { get; set; }
    }
}
