// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ObjectEventArgs (see stubs/AutoCAD): the object an event is about.
using System;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class ObjectEventArgs : EventArgs
    {
        public ObjectEventArgs(DBObject dbObject)
        {
            DBObject = dbObject;
        }

        public DBObject DBObject { get; }
    }
}
