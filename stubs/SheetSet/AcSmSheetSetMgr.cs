// Stand-in for the Sheet Set Manager interop ACSMCOMPONENTS25Lib.AcSmSheetSetMgr (see stubs/SheetSet): opens sheet set files, each once.
using System;
using System.Collections.Generic;
using System.IO;

namespace ACSMCOMPONENTS25Lib
{
    public class AcSmSheetSetMgr
    {
        private readonly Dictionary<string, AcSmDatabase> open = new Dictionary<string, AcSmDatabase>(StringComparer.OrdinalIgnoreCase);

        public AcSmDatabase OpenDatabase(string filename, bool bFailIfAlreadyOpen)
        {
            string path = Path.GetFullPath(filename);
            if (open.TryGetValue(path, out AcSmDatabase database))
            {
                if (bFailIfAlreadyOpen) throw new InvalidOperationException(filename + " is already open.");
                return database;
            }
            if (!File.Exists(path)) throw new FileNotFoundException("The sheet set file was not found.", filename);
            database = new AcSmDatabase();
            database.Load(path);
            open.Add(path, database);
            return database;
        }

        public void Close(AcSmDatabase database)
        {
            if (database != null) open.Remove(database.GetFileName());
        }
    }
}
