// Stand-in for Civil 3D's Autodesk.Civil.ApplicationServices.CivilDocument (see stubs/Civil3D): the Civil 3D objects of one
// drawing.
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices;

namespace Autodesk.Civil.ApplicationServices
{
    public sealed class CivilDocument
    {
        private readonly Database database;

        internal CivilDocument(Database database)
        {
            this.database = database;
        }

        /// <summary>The alignments (surfaces) of the drawing's model space, in drawing order.</summary>
        public ObjectIdCollection GetAlignmentIds() => Ids<Alignment>();

        public ObjectIdCollection GetSurfaceIds() => Ids<Surface>();

        private ObjectIdCollection Ids<T>()
        {
            using (Transaction tr = database.TransactionManager.StartTransaction())
            {
                var space = (BlockTableRecord)tr.GetObject(database.CurrentSpaceId, OpenMode.ForRead);
                var ids = new ObjectIdCollection(space.Cast<ObjectId>().Where(id => tr.GetObject(id, OpenMode.ForRead) is T).ToArray());
                tr.Commit();
                return ids;
            }
        }
    }
}
