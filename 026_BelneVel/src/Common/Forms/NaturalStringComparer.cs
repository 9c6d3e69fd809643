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
        [DllImport("shlwapi.dll", CharSet = CharSet.Unicode)]
        private static extern int StrCmpLogicalW(string x, string y);

        public int Compare(string x, string y)
        {
            // Relies on shlwapi.dll, so this only runs on Windows.
            return StrCmpLogicalW(x, y);
        }
    }
}
