// Stand-in for the Sheet Set Manager interop ACSMCOMPONENTS25Lib.AcSmCustomPropertyBag (see stubs/SheetSet): the named custom properties,
// in file order.
using System.Collections.Generic;

namespace ACSMCOMPONENTS25Lib
{
    public class AcSmCustomPropertyBag
    {
        internal readonly List<KeyValuePair<string, AcSmCustomPropertyValue>> Properties = new List<KeyValuePair<string, AcSmCustomPropertyValue>>();

        public IAcSmEnumProperty GetPropertyEnumerator() => new Enumerator(Properties);
    }
}
