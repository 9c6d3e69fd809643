using System;
using System.IO;

namespace WeldaNia.Tests
{
    /// <summary>A new empty folder under the system temp folder for one test.</summary>
    internal static class TempFolder
    {
        public static string Create()
        {
            return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "WeldaNia.Tests", Guid.NewGuid().ToString("N"))).FullName;
        }
    }
}
