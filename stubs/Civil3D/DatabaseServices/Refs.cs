// The stand-in's own (see stubs/Civil3D): Civil 3D objects in the drawing file name each other by handle (hex).
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.DatabaseServices
{
    internal static class Refs
    {
        public static ObjectId Find(Database db, string handle) =>
            string.IsNullOrEmpty(handle) || db == null ? ObjectId.Null : db.GetObjectId(false, new Handle(Convert.ToInt64(handle, 16)), 0);

        /// <summary>The objects of type T in the drawing's model space, in drawing order.</summary>
        public static IEnumerable<T> ModelSpace<T>(Database db) where T : DBObject
        {
            var table = (BlockTable)db.BlockTableId.GetObject(OpenMode.ForRead);
            foreach (ObjectId id in (BlockTableRecord)table[BlockTableRecord.ModelSpace].GetObject(OpenMode.ForRead))
                if (id.GetObject(OpenMode.ForRead) is T t) yield return t;
        }

    }
}
