// Stand-in for the core of the Clipper polygon library (5.1 API): a node of a polygon tree (the project's PolyTree
// derives from it). Compiled into 006_BelviRen, in its namespace.
using System.Collections.Generic;

namespace BelviRen.Utilities.Clipper
{
    public class PolyNode
    {
        internal List<PolyNode> m_Childs = new List<PolyNode>();
    }
}
