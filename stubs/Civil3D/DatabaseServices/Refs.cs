// The stand-in's own (see stubs/Civil3D): Civil 3D objects in the drawing file name each other by handle (hex).
using System;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.DatabaseServices
{
    internal static class Refs
    {
        public static ObjectId Find(Database db, string handle) =>
            string.IsNullOrEmpty(handle) || db == null ? ObjectId.Null : db.GetObjectId(false, new Handle(Convert.ToInt64(handle, 16)), 0);

    }
}
