// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.XrefGraph (see stubs/AutoCAD): the host drawing and its external
// references (the stand-in attaches none, so only the host node).
using System.Collections.Generic;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class XrefGraph
    {
        private readonly List<XrefGraphNode> nodes;

        internal XrefGraph(params XrefGraphNode[] nodes)
        {
            this.nodes = new List<XrefGraphNode>(nodes);
        }

        public int NumNodes => nodes.Count;

        public XrefGraphNode GetXrefNode(int index) => nodes[index];
    }
}
