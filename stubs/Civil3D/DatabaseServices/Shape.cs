// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Shape (see stubs/Civil3D): a closed area bounded by links.
namespace Autodesk.Civil.DatabaseServices
{
    public class Shape
    {
        internal Shape(int index, Link[] links)
        {
            Index = index;
            Links = links;
        }

        public int Index { get; }
        public Link[] Links { get; }
        public CodeCollection Codes { get; } = new CodeCollection();
    }
}
