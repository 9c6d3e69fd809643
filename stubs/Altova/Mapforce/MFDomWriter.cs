// Stand-in for the Altova MapForce runtime (not served by any registry): writes the items a mapping yields (elements,
// attributes, text) into a DOM document or element.
using System.Xml;

namespace Altova.Mapforce
{
    public static class MFDomWriter
    {
        public static void Write(System.Collections.IEnumerable items, XmlNode target)
        {
            XmlDocument document = target as XmlDocument ?? target.OwnerDocument;
            foreach (object item in items)
            {
                if (item is IMFNode node)
                {
                    XmlNode imported = document.ImportNode(node.Node, true);
                    if (imported is XmlAttribute attribute)
                    {
                        ((XmlElement)target).SetAttributeNode(attribute);
                    }
                    else
                    {
                        target.AppendChild(imported);
                    }
                }
                else if (item != null)
                {
                    target.AppendChild(document.CreateTextNode(Functions.Core.ItemToString(item)));
                }
            }
        }
    }
}
