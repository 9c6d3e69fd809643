// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.StationEquationCollection (see stubs/Civil3D): an alignment's
// station equations in station order.
using System.Collections;
using System.Collections.Generic;

namespace Autodesk.Civil.DatabaseServices
{
    public class StationEquationCollection : IEnumerable<StationEquation>
    {
        private readonly List<StationEquation> items;

        internal StationEquationCollection(List<StationEquation> items)
        {
            this.items = items;
        }

        public int Count => items.Count;
        public StationEquation this[int index] => items[index];
        public IEnumerator<StationEquation> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => items.GetEnumerator();
    }
}
