// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.IdMapping (see stubs/AutoCAD): which object each cloned one became.
using System.Collections;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class IdMapping : IEnumerable<IdPair>
    {
        private readonly List<IdPair> pairs = new List<IdPair>();

        internal void Add(IdPair pair) => pairs.Add(pair);

        public IEnumerator<IdPair> GetEnumerator() => pairs.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
