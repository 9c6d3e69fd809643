// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Point (see stubs/Civil3D): a corridor point a subassembly adds,
// its offset and elevation measured from the subassembly's origin. Dispose lets go of the caller's handle only: the point
// stays in the section.
using System;

namespace Autodesk.Civil.DatabaseServices
{
    public class Point : IPoint, IDisposable
    {
        internal Point(int index, double offset, double elevation)
        {
            Index = index;
            Offset = offset;
            Elevation = elevation;
        }

        /// <summary>0, 1, ... in the order the subassembly added its points.</summary>
        public int Index { get; }
        public double Offset { get; set; }
        public double Elevation { get; set; }
        public bool IsHidden { get; set; }
        /// <summary>Marks the point that closes a shape's loop; kept only.</summary>
        public bool IsLoopPoint { get; set; }
        public CodeCollection Codes { get; } = new CodeCollection();

        public void Dispose() { }
    }
}
