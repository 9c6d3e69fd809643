// Stand-in for SybeTraAppUtils (outside library, not served by any registry): tests on sequences.
using System.Collections.Generic;
using System.Linq;

namespace SybeTraAppUtils.Collections
{
    public static class CollectionExtensions
    {
        public static bool IsNullOrEmpty<T>(this IEnumerable<T> items)
        {
            return items == null || !items.Any();
        }
    }
}
