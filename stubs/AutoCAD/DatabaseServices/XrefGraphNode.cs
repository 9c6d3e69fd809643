// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.XrefGraphNode (see stubs/AutoCAD): a drawing of the xref graph.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public class XrefGraphNode
    {
        internal XrefGraphNode(string name, Database database)
        {
            Name = name;
            Database = database;
        }

        public string Name { get; }
        public Database Database { get; }

        /// <summary>The xref's block: the host drawing's node has none.</summary>
        public ObjectId BlockTableRecordId => ObjectId.Null;
    }
}
