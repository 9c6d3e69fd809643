// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.IdMapping (see stubs/AutoCAD): after a clone, each source id and
// the id of its copy.
using System.Collections.Generic;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class IdMapping
    {
        private readonly Dictionary<ObjectId, ObjectId> pairs = new Dictionary<ObjectId, ObjectId>();

        internal void Add(ObjectId key, ObjectId value) => pairs[key] = value;

        public bool Contains(ObjectId key) => pairs.ContainsKey(key);

        public ObjectId this[ObjectId key] => pairs[key];
    }
}
