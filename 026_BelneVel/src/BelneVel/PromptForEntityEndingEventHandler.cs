using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;

namespace BelneVel
{
    public static class PromptForEntityEndingEventHandler
    {
        /// <summary>
        /// Asks for one entity and opens it for read in the caller's transaction. Null when
        /// nothing was picked.
        /// </summary>
        public static SelectedEntity GetEntity(Document doc, Transaction trans, string message)
        {
            PromptEntityResult result = doc.Editor.GetEntity(new PromptEntityOptions("\n" + message + ": "));
            if (result.Status != PromptStatus.OK)
                return null;
            DBObject obj = trans.GetObject(result.ObjectId, OpenMode.ForRead);
            return new SelectedEntity { SelectedObject = obj, Message = obj.GetType().Name + ": [" + result.ObjectId.Handle + "]" };
        }
    }
}
