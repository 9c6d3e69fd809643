// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.AttributeCollection (see stubs/AutoCAD): a block reference's attributes.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class AttributeCollection : IEnumerable<ObjectId>
    {
        private readonly BlockReference owner;
        internal readonly List<AttributeReference> Items = new List<AttributeReference>();

        internal AttributeCollection(BlockReference owner)
        {
            this.owner = owner;
        }

        public int Count => Items.Count(a => !a.IsErased);

        public ObjectId this[int index] => Items.Where(a => !a.IsErased).ElementAt(index).ObjectId;

        public ObjectId AppendAttribute(AttributeReference attributeReference)
        {
            if (owner.Database == null) throw new Runtime.Exception(ErrorStatus.NotInDatabase, "append the block reference first");
            if (attributeReference.Layer == null) attributeReference.Layer = owner.Layer;
            owner.Database.AddObject(attributeReference, owner);
            Items.Add(attributeReference);
            return attributeReference.ObjectId;
        }

        public IEnumerator<ObjectId> GetEnumerator() => Items.Where(a => !a.IsErased).Select(a => a.ObjectId).ToList().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
