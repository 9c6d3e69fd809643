// Stand-in for the Altova MapForce runtime (not served by any registry): a qualified XML name.
namespace Altova.Types
{
    public class QName
    {
        public QName(string namespaceUri, string prefix, string localName)
        {
            NamespaceURI = namespaceUri ?? "";
            Prefix = prefix ?? "";
            LocalName = localName;
        }

        public string NamespaceURI { get; }
        public string Prefix { get; }
        public string LocalName { get; }
    }
}
