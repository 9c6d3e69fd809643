using System;
using System.Collections.Generic;
using System.Linq;

namespace BelviRen.Utilities
{
    /// <summary>
    /// Null and count tests on objects and sequences, and small helpers on numbers, types and
    /// dictionaries.
    /// </summary>
    public static class MiscExtensions
    {
        public static bool IsNull(this object obj)
        {
            return obj == null;
        }

        public static bool IsNotNull(this object obj)
        {
            return obj != null;
        }

        /// <summary>True when the sequence is not null and holds at least one item.</summary>
        public static bool HasItems<T>(this IEnumerable<T> items)
        {
            return items != null && items.Any();
        }

        public static bool IsNullOrEmpty(this System.Collections.IEnumerable items)
        {
            return items == null || !items.GetEnumerator().MoveNext();
        }

        /// <summary>True for an empty sequence; a null one throws, as Any does.</summary>
        public static bool IsEmpty<T>(this IEnumerable<T> items)
        {
            return !items.Any();
        }

        public static bool HasNItems<T>(this IEnumerable<T> items, int n)
        {
            return items != null && items.Count() == n;
        }

        public static bool HasNOrMoreItems<T>(this IEnumerable<T> items, int n)
        {
            return items != null && items.Count() >= n;
        }

        public static bool HasNOrFewerItems<T>(this IEnumerable<T> items, int n)
        {
            return items == null || items.Count() <= n;
        }

        public static T Second<T>(this IEnumerable<T> items)
        {
            return items.ElementAt(1);
        }

        public static T SecondOrDefault<T>(this IEnumerable<T> items)
        {
            return items.Skip(1).FirstOrDefault();
        }

        public static T SecondToLast<T>(this IEnumerable<T> items)
        {
            return items.ElementAt(items.Count() - 2);
        }

        /// <summary>The items' texts joined with the delimiter: 1, 2, 3 with "," gives "1,2,3".</summary>
        public static string AsDelimited<T>(this IEnumerable<T> items, string delimiter)
        {
            return string.Join(delimiter, items.Select(i => Convert.ToString(i)));
        }

        /// <summary>Adds value under key, or replaces the value held there by update(key, old value).</summary>
        public static TValue AddOrUpdate<TKey, TValue>(this IDictionary<TKey, TValue> dict, TKey key, TValue value, Func<TKey, TValue, TValue> update)
        {
            TValue old;
            TValue result = dict.TryGetValue(key, out old) ? update(key, old) : value;
            dict[key] = result;
            return result;
        }

        public static bool ImplementsInterface<TInterface>(this Type type)
        {
            return typeof(TInterface).IsAssignableFrom(type) && type != typeof(TInterface);
        }

        public static bool FuzzyEquals(this double a, double b, double tolerance = MathUtils.DefaultTolerance)
        {
            return MathUtils.FuzzyEquals(a, b, tolerance);
        }

        public static bool FuzzyEquals(this System.Windows.Vector a, System.Windows.Vector b, double tolerance = MathUtils.DefaultTolerance)
        {
            return MathUtils.FuzzyEquals(a, b, tolerance);
        }

        /// <summary>-1, 0 or 1.</summary>
        public static int Sign(this double value)
        {
            return Math.Sign(value);
        }

        public static double ClosestHigherFactor(this double value, double gridWidth)
        {
            return MathUtils.ClosestHigherFactor(value, gridWidth);
        }

        public static double ClosestHigherMultiple(this double value, double multiple)
        {
            return MathUtils.ClosestHigherMultiple(value, multiple);
        }

        public static double ClosestLowerMultiple(this double value, double multiple)
        {
            return MathUtils.ClosestLowerMultiple(value, multiple);
        }
    }
}
