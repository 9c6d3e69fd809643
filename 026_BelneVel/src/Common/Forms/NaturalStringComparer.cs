/*
 * Orders strings naturally, so runs of digits compare by numeric value and "Sign2" sorts before
 * "Sign10". Compare calls the Windows function StrCmpLogicalW from shlwapi.dll. Only when that
 * library cannot be loaded does it fall back to CompareNatural, with null treated as empty.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Common.Forms
{

    /// <summary>
    /// Compares strings using natural sort order.
    /// Uses Windows API on windows.
    /// </summary>
    public class NaturalStringComparer : IComparer<string>
    {
        /// <summary>
        /// CharSet.Unicode marshals the strings as UTF-16, as the W entry point takes.
        /// </summary>
        [DllImport("shlwapi.dll", CharSet = CharSet.Unicode)]
        private static extern int StrCmpLogicalW(string x, string y);

        public int Compare(string x, string y)
        {
            try
            {
                return StrCmpLogicalW(x, y);
            }
            catch (System.DllNotFoundException)
            {
                // DllNotFoundException is the only exception caught, so other interop failures
                // propagate to the caller.
                return CompareNatural(x ?? string.Empty, y ?? string.Empty);
            }
        }

        /// <summary>
        /// Elsewhere than on Windows: runs of digits compare by their value, other characters
        /// ignoring case, so "Sign2" comes before "Sign10".
        /// </summary>
        private static int CompareNatural(string x, string y)
        {
            // i and j advance separately because digit runs of different lengths, such as "007"
            // and "7", consume different counts of characters.
            int i = 0, j = 0;
            while (i < x.Length && j < y.Length)
            {
                if (char.IsDigit(x[i]) && char.IsDigit(y[j]))
                {
                    int si = i, sj = j;
                    while (i < x.Length && char.IsDigit(x[i])) i++;
                    while (j < y.Length && char.IsDigit(y[j])) j++;
                    // Leading zeros are trimmed so "007" equals "7"; a shorter remaining run is
                    // the smaller number and equal lengths compare digit by digit, so runs of any
                    // length work without parsing or overflow. E.g. "2" against "10": lengths 1
                    // and 2 give -1.
                    string a = x.Substring(si, i - si).TrimStart('0'), b = y.Substring(sj, j - sj).TrimStart('0');
                    int byValue = a.Length != b.Length ? a.Length.CompareTo(b.Length) : string.CompareOrdinal(a, b);
                    if (byValue != 0) return byValue;
                }
                else
                {
                    // Non-digit characters compare one at a time after upper-casing, so "a" and
                    // "A" are equal.
                    int byChar = char.ToUpperInvariant(x[i]).CompareTo(char.ToUpperInvariant(y[j]));
                    if (byChar != 0) return byChar;
                    i++;
                    j++;
                }
            }
            // When one string runs out, the one with more characters left is greater, so "ab"
            // sorts before "abc"; equal leftovers, as with "a01" and "a1", return 0.
            return (x.Length - i).CompareTo(y.Length - j);
        }
    }
}
