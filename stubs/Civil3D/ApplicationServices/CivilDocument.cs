// Stand-in for Civil 3D's Autodesk.Civil.ApplicationServices.CivilDocument (see stubs/Civil3D): the Civil 3D side of one
// drawing: its alignments and surfaces, and the state of the corridor being built.
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.Runtime;

namespace Autodesk.Civil.ApplicationServices
{
    public class CivilDocument
    {
        internal CivilDocument(Database database)
        {
            Database = database;
        }

        internal Database Database { get; }

        public CorridorState CorridorState { get; internal set; } = new CorridorState();

        public ObjectIdCollection GetAlignmentIds() => IdsOf<Autodesk.Civil.DatabaseServices.Alignment>();

        public ObjectIdCollection GetSurfaceIds() => IdsOf<Autodesk.Civil.DatabaseServices.Surface>();

        private ObjectIdCollection IdsOf<T>()
        {
            var ids = new ObjectIdCollection();
            using (Transaction tr = Database.TransactionManager.StartTransaction())
            {
                var space = (BlockTableRecord)tr.GetObject(((BlockTable)tr.GetObject(Database.BlockTableId, OpenMode.ForRead))[BlockTableRecord.ModelSpace], OpenMode.ForRead);
                foreach (ObjectId id in space)
                    if (tr.GetObject(id, OpenMode.ForRead) is T) ids.Add(id);
                tr.Commit();
            }
            return ids;
        }
    }
}
