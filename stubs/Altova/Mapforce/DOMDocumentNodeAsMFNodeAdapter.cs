// Stand-in for the Altova MapForce runtime (not served by any registry): presents a DOM node (the loaded source, or a
// node a mapping built) to the mapping functions.
using System.Xml;

namespace Altova.Mapforce
{
    public class DOMDocumentNodeAsMFNodeAdapter : IMFNode
    {
        public DOMDocumentNodeAsMFNodeAdapter(XmlNode node, string filename)
        {
            Node = node;
        }

        public XmlNode Node { get; }

        public MFNodeKind NodeKind
        {
            get
            {
                switch (Node.NodeType)
                {
                    case XmlNodeType.Document: return MFNodeKind.Document;
                    case XmlNodeType.Element: return MFNodeKind.Element;
                    case XmlNodeType.Attribute: return MFNodeKind.Attribute;
                    case XmlNodeType.Text:
                    case XmlNodeType.CDATA:
                    case XmlNodeType.Whitespace:
                    case XmlNodeType.SignificantWhitespace: return MFNodeKind.Text;
                    default: return MFNodeKind.Other;
                }
            }
        }
    }
}
