// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.CodeCollection (see stubs/Civil3D): the codes of a corridor point,
// link or shape, in the order given; empty codes are not kept.
using System.Collections;
using System.Collections.Generic;

namespace Autodesk.Civil.DatabaseServices
{
    public class CodeCollection : IEnumerable<string>
    {
        private readonly List<string> codes = new List<string>();

        public int Count => codes.Count;
        public string this[int index] => codes[index];

        public void Add(string code)
        {
            if (!string.IsNullOrEmpty(code)) codes.Add(code);
        }

        public void Add(string[] codes)
        {
            if (codes != null) foreach (string code in codes) Add(code);
        }

        public bool Contains(string code) => codes.Contains(code);

        public IEnumerator<string> GetEnumerator() => codes.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        public override string ToString() => string.Join(",", codes);
    }
}
