// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.XrefGraph (see stubs/AutoCAD): a drawing's tree of external
// references. The stand-in's drawings attach none, so the tree holds the host drawing alone (node 0).
using System.Collections.Generic;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class XrefGraph
    {
        private readonly List<XrefGraphNode> nodes = new List<XrefGraphNode>();

        internal XrefGraph(Database host)
        {
            nodes.Add(new XrefGraphNode(System.IO.Path.GetFileNameWithoutExtension(host.Filename), host, SymbolUtilityServices.GetBlockModelSpaceId(host)));
        }

        public int NumNodes => nodes.Count;

        public XrefGraphNode GetXrefNode(int index) => nodes[index];
    }
}
