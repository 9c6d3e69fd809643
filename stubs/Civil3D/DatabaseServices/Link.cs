// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Link (see stubs/Civil3D): a corridor link through its points.
namespace Autodesk.Civil.DatabaseServices
{
    public class Link
    {
        internal Link(int index, IPoint[] points)
        {
            Index = index;
            Points = points;
        }

        public int Index { get; }
        public IPoint[] Points { get; }
        public CodeCollection Codes { get; } = new CodeCollection();
    }
}
