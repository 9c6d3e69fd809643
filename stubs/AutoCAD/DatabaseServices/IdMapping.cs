// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.IdMapping (see stubs/AutoCAD): the source and clone ids of a
// WblockCloneObjects.
using System.Collections.Generic;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class IdMapping : System.IDisposable
    {
        internal readonly Dictionary<ObjectId, ObjectId> Pairs = new Dictionary<ObjectId, ObjectId>();

        public void Dispose() { }
    }
}
