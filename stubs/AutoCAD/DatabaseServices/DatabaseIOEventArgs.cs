// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.DatabaseIOEventArgs (see stubs/AutoCAD): the file a database is
// saved to.
using System;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class DatabaseIOEventArgs : EventArgs
    {
        public DatabaseIOEventArgs(string fileName)
        {
            FileName = fileName;
        }

        public string FileName { get; }
    }
}
