// Stand-in for AutoCAD's Autodesk.AutoCAD.UniqueString (see stubs/AutoCAD): one shared object per string.
using System.Collections.Generic;

namespace Autodesk.AutoCAD
{
    public sealed class UniqueString
    {
        private static readonly Dictionary<string, UniqueString> interned = new Dictionary<string, UniqueString>();

        private UniqueString(string value)
        {
            Value = value;
        }

        public string Value { get; }

        public static UniqueString Intern(string value)
        {
            if (!interned.TryGetValue(value, out UniqueString unique)) interned[value] = unique = new UniqueString(value);
            return unique;
        }

        public override string ToString() => Value;
    }
}
