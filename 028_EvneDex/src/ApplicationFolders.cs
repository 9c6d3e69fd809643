using System.IO;
using System.Reflection;

namespace EvneDex
{
    internal static class ApplicationFolders
    {
        /// <summary>
        /// The folder of this assembly, where its settings file sits.
        /// </summary>
        public static string AppExecutable
        {
            get { return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location); }
        }
    }
}
