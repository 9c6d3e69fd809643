// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.DBObjectCollection (see stubs/AutoCAD).
using System;
using System.Collections.ObjectModel;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class DBObjectCollection : Collection<DBObject>, IDisposable
    {
        public void Dispose() { }
    }
}
