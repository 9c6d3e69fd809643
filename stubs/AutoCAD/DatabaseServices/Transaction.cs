// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Transaction (see stubs/AutoCAD): keeps a snapshot of each
// object it opens and the objects created under it; Abort (or Dispose without Commit) puts them back, Commit keeps the changes
// (an inner transaction hands its snapshots to the outer one).
using System.Collections.Generic;
using System.Xml.Linq;
using Autodesk.AutoCAD.Runtime;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class Transaction : DisposableWrapper
    {
        private readonly Dictionary<DBObject, Snapshot> opened = new Dictionary<DBObject, Snapshot>();
        private readonly List<DBObject> created = new List<DBObject>();
        private bool ended;

        internal Transaction(TransactionManager manager)
        {
            TransactionManager = manager;
        }

        public TransactionManager TransactionManager { get; }

        public DBObject GetObject(ObjectId id, OpenMode mode) => GetObject(id, mode, false);

        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased, bool forceOpenOnLockedLayer) => GetObject(id, mode, openErased);

        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased)
        {
            if (id.IsNull) throw new Runtime.Exception(ErrorStatus.NullObjectId);
            DBObject obj = id.Target;
            if (obj.Database == null) throw new Runtime.Exception(ErrorStatus.WasErased, "object no longer in the database");
            if (obj.IsErased && !openErased) throw new Runtime.Exception(ErrorStatus.WasErased);
            if (!opened.ContainsKey(obj) && !created.Contains(obj)) opened[obj] = new Snapshot(obj);
            return obj;
        }

        public void AddNewlyCreatedDBObject(DBObject obj, bool add)
        {
            if (add && obj.Database != null && !created.Contains(obj)) created.Add(obj);
        }

        /// <summary>Whether the object differs from when this transaction first opened it (created under it: true).</summary>
        internal bool Modified(DBObject obj) => opened.TryGetValue(obj, out Snapshot snapshot) ? snapshot.Changed(obj) : created.Contains(obj);

        internal void Created(DBObject obj)
        {
            if (!created.Contains(obj)) created.Add(obj);
        }

        public void Commit()
        {
            End();
            Transaction outer = TransactionManager.TopTransaction;
            if (outer == null)
            {
                foreach (KeyValuePair<DBObject, Snapshot> entry in opened)
                    if (entry.Key.Database != null && entry.Value.Changed(entry.Key)) entry.Key.OnModified();
                return;
            }
            foreach (KeyValuePair<DBObject, Snapshot> entry in opened)
                if (!outer.opened.ContainsKey(entry.Key) && !outer.created.Contains(entry.Key)) outer.opened[entry.Key] = entry.Value;
            foreach (DBObject obj in created) outer.Created(obj);
        }

        public void Abort()
        {
            End();
            foreach (KeyValuePair<DBObject, Snapshot> entry in opened)
                if (entry.Value.Changed(entry.Key))
                {
                    entry.Value.Restore(entry.Key);
                    entry.Key.OnModifyUndone();
                }
            for (int i = created.Count - 1; i >= 0; i--)
                if (created[i].Database != null) created[i].Database.RemoveObject(created[i]);
        }

        private void End()
        {
            if (ended) throw new Runtime.Exception(ErrorStatus.NotApplicable, "transaction already ended");
            ended = true;
            TransactionManager.Ended(this);
        }

        protected override void Dispose(bool disposing)
        {
            if (!ended) Abort();
        }

        /// <summary>An object's state when first opened.</summary>
        private sealed class Snapshot
        {
            private readonly XElement fields = new XElement("snapshot");
            private readonly bool erased;
            private readonly ObjectId extensionDictionary;

            public Snapshot(DBObject obj)
            {
                obj.WriteTo(new DrawingFiler(fields));
                erased = obj.IsErased;
                extensionDictionary = obj.ExtensionDictionary;
            }

            /// <summary>Whether the object's fields, erased state or extension dictionary differ from the snapshot.</summary>
            public bool Changed(DBObject obj)
            {
                var now = new XElement("snapshot");
                obj.WriteTo(new DrawingFiler(now));
                return obj.IsErased != erased || obj.ExtensionDictionary != extensionDictionary || !XNode.DeepEquals(now, fields);
            }

            public void Restore(DBObject obj)
            {
                obj.ReadFrom(new DrawingFiler(fields));
                obj.IsErased = erased;
                obj.ExtensionDictionary = extensionDictionary;
            }
        }
    }
}
