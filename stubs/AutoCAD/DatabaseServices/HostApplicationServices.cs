// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.HostApplicationServices (see stubs/AutoCAD).
using System.IO;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public abstract class HostApplicationServices
    {
        /// <summary>The database that new entities take their defaults from (the active drawing's).</summary>
        public static Database WorkingDatabase { get; set; }

        /// <summary>The host's services (FindFile).</summary>
        public static HostApplicationServices Current { get; } = new Services();

        /// <summary>The full path of the file: as given, else beside the database's drawing, else beside the working
        /// drawing (the support path); eFileNotFound when absent.</summary>
        public virtual string FindFile(string fileName, Database database, FindFileHint hint)
        {
            if (File.Exists(fileName)) return Path.GetFullPath(fileName);
            foreach (Database db in new[] { database, WorkingDatabase })
            {
                string folder = db == null || db.Filename == "" ? null : Path.GetDirectoryName(db.Filename);
                if (folder != null && File.Exists(Path.Combine(folder, Path.GetFileName(fileName)))) return Path.Combine(folder, Path.GetFileName(fileName));
            }
            throw new Runtime.Exception(Runtime.ErrorStatus.FileNotFound, fileName);
        }

        private sealed class Services : HostApplicationServices { }
    }
}
