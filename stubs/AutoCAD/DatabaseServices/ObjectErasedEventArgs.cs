// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ObjectErasedEventArgs (see stubs/AutoCAD): the object erased
// (Erased true) or unerased (false).
using System;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class ObjectErasedEventArgs : EventArgs
    {
        public ObjectErasedEventArgs(DBObject dbObject, bool erased)
        {
            DBObject = dbObject;
            Erased = erased;
        }

        public DBObject DBObject { get; }
        public bool Erased { get; }
    }
}
