/*
 * Resolves a base path for the application. A path is built from two values on Program; when a
 * file exists there it is returned, otherwise the folder holding the executing assembly.
 */
using System.IO;
using System.Reflection;

namespace BelneVel
{
    public static class ApplicationFolders
    {

        public static string AppExecutable
        {
            get
            {
                string expectedCoreFilePath = Path.Combine(Program.ExpectedStateKitAppsFolder, Program.ExpectedPeltelinSignsAppsFolderName);
                // File.Exists is false for a directory, so the fallback is also used when the
                // combined path names a folder.
                if (!File.Exists(expectedCoreFilePath))
                {
                    string assemblyPath = Assembly.GetExecutingAssembly().Location;
                    return Path.GetDirectoryName(assemblyPath);
                }
                return expectedCoreFilePath;
            }
        }
    }
}
