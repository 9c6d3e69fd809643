// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.XrefGraphNode (see stubs/AutoCAD): one drawing in a drawing's
// tree of external references.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public class XrefGraphNode
    {
        internal XrefGraphNode(string name, Database database, ObjectId blockTableRecordId)
        {
            Name = name;
            Database = database;
            BlockTableRecordId = blockTableRecordId;
        }

        public string Name { get; }
        public Database Database { get; }
        public ObjectId BlockTableRecordId { get; }
    }
}
