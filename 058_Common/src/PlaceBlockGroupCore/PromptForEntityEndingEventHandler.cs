using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;

namespace PlaceBlockGroupCore
{
    /// <summary>
    /// Asks for one entity and opens it in the caller's transaction.
    /// </summary>
    public static class PromptForEntityEndingEventHandler
    {
        public static Point3d PickedPoint { get; set; }

        /// <summary>
        /// Null when the prompt is cancelled or fails, or when an exception is logged.
        /// </summary>
        public static Common.SelectedEntity GetEntity(Document doc, Transaction tr, string message)
        {
            try
            {
                PromptEntityResult entityResult = doc.Editor.GetEntity(new PromptEntityOptions("\n" + message));
                if (entityResult.Status != PromptStatus.OK)
                {
                    PickedPoint = default(Point3d);
                    return null;
                }

                PickedPoint = entityResult.PickedPoint;
                DBObject selected = tr.GetObject(entityResult.ObjectId, OpenMode.ForRead);
                return new Common.SelectedEntity { SelectedObject = selected, Message = "Object Id: " + selected.ObjectId.ToString() };
            }
            catch (System.Exception ex)
            {
                LoggerUtility.LogEx(ex);
            }
            return null;
        }
    }
}
