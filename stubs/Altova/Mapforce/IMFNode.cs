// Stand-in for the Altova MapForce runtime (not served by any registry): a node of a source or result tree.
namespace Altova.Mapforce
{
    public interface IMFNode
    {
        MFNodeKind NodeKind { get; }
        System.Xml.XmlNode Node { get; }
    }
}
