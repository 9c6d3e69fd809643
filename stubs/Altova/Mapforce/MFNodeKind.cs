// Stand-in for the Altova MapForce runtime (not served by any registry): the kinds of node a mapping reads and builds.
namespace Altova.Mapforce
{
    public enum MFNodeKind
    {
        Document,
        Element,
        Attribute,
        Text,
        Other
    }
}
