// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection (see stubs/AutoCAD).
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class ObjectIdCollection : Collection<ObjectId>
    {
        public ObjectIdCollection() { }

        public ObjectIdCollection(IEnumerable<ObjectId> ids)
        {
            foreach (ObjectId id in ids) Add(id);
        }
    }
}
