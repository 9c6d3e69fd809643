// Stand-in for the Sheet Set Manager interop's enumerators (see stubs/SheetSet): components or properties in file order.
using System.Collections.Generic;

namespace ACSMCOMPONENTS25Lib
{
    internal sealed class Enumerator : IAcSmEnumComponent, IAcSmEnumProperty
    {
        private readonly IEnumerator<IAcSmComponent> components;
        private readonly IEnumerator<KeyValuePair<string, AcSmCustomPropertyValue>> properties;

        internal Enumerator(IEnumerable<IAcSmComponent> components) => this.components = new List<IAcSmComponent>(components).GetEnumerator();

        internal Enumerator(IEnumerable<KeyValuePair<string, AcSmCustomPropertyValue>> properties) =>
            this.properties = new List<KeyValuePair<string, AcSmCustomPropertyValue>>(properties).GetEnumerator();

        public IAcSmComponent Next() => components.MoveNext() ? components.Current : null;

        public void Next(out string propName, out AcSmCustomPropertyValue ppValue)
        {
            bool more = properties.MoveNext();
            propName = more ? properties.Current.Key : null;
            ppValue = more ? properties.Current.Value : null;
        }
    }
}
