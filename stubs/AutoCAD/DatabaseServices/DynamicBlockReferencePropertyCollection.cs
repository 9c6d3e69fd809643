// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.DynamicBlockReferencePropertyCollection (see stubs/AutoCAD).
using System.Collections;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class DynamicBlockReferencePropertyCollection : IEnumerable<DynamicBlockReferenceProperty>
    {
        private readonly List<DynamicBlockReferenceProperty> items;

        internal DynamicBlockReferencePropertyCollection(List<DynamicBlockReferenceProperty> items)
        {
            this.items = items;
        }

        public int Count => items.Count;
        public DynamicBlockReferenceProperty this[int index] => items[index];
        public IEnumerator<DynamicBlockReferenceProperty> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => items.GetEnumerator();
    }
}
