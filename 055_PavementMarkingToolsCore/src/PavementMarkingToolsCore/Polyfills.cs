// Lets the C# index-from-end operator (list[^1]) compile for net48, which lacks System.Index (.NET Core 3.0+).
namespace System
{
    internal readonly struct Index
    {
        private readonly int value;
        private readonly bool fromEnd;

        public Index(int value, bool fromEnd = false)
        {
            this.value = value;
            this.fromEnd = fromEnd;
        }

        public int GetOffset(int length) => fromEnd ? length - value : value;
    }
}
