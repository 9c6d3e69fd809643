// Stand-in for AutoCAD Architecture's Autodesk.Aec.PropertyData.DatabaseServices.PropertyDefinitionCollection (see
// stubs/Civil3D): the properties of a definition, numbered 1, 2, ... as they are added.
using System.Collections;
using System.Collections.Generic;

namespace Autodesk.Aec.PropertyData.DatabaseServices
{
    public class PropertyDefinitionCollection : IEnumerable<PropertyDefinition>
    {
        private readonly List<PropertyDefinition> items = new List<PropertyDefinition>();

        public int Count => items.Count;

        public PropertyDefinition this[int index] => items[index];

        public int Add(PropertyDefinition definition)
        {
            definition.Id = items.Count + 1;
            items.Add(definition);
            return items.Count - 1;
        }

        internal void Clear() => items.Clear();

        public IEnumerator<PropertyDefinition> GetEnumerator() => items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
