// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.DBDictionary (see stubs/AutoCAD): objects by key, keys compared
// without regard to case; enumerating gives DBDictionaryEntry values in the order added.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class DBDictionary : DBObject, IEnumerable<DBDictionaryEntry>, IDictionary
    {
        private readonly List<KeyValuePair<string, DBObject>> entries = new List<KeyValuePair<string, DBObject>>();

        private int IndexOf(string key) =>
            entries.FindIndex(e => !e.Value.IsErased && string.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase));

        public int Count => entries.Count(e => !e.Value.IsErased);

        public bool Contains(string key) => IndexOf(key) >= 0;

        public bool Contains(ObjectId id) => entries.Any(e => e.Value.ObjectId == id && !e.Value.IsErased);

        public ObjectId GetAt(string key)
        {
            int i = IndexOf(key);
            if (i < 0) throw new Runtime.Exception(ErrorStatus.KeyNotFound, key);
            return entries[i].Value.ObjectId;
        }

        /// <summary>Adds obj under key (replacing and erasing what was there) and makes it resident.</summary>
        public ObjectId SetAt(string key, DBObject obj)
        {
            if (Database == null) throw new Runtime.Exception(ErrorStatus.NotInDatabase);
            int i = IndexOf(key);
            if (i >= 0)
            {
                entries[i].Value.IsErased = true;
                entries.RemoveAt(i);
            }
            if (obj.Database == null) Database.AddObject(obj, this);
            else obj.OwnerId = ObjectId;
            entries.Add(new KeyValuePair<string, DBObject>(key, obj));
            return obj.ObjectId;
        }

        public ObjectId Remove(string key)
        {
            int i = IndexOf(key);
            if (i < 0) throw new Runtime.Exception(ErrorStatus.KeyNotFound, key);
            DBObject obj = entries[i].Value;
            entries.RemoveAt(i);
            return obj.ObjectId;
        }

        public void Remove(ObjectId id) => entries.RemoveAll(e => e.Value.ObjectId == id);

        public IEnumerator<DBDictionaryEntry> GetEnumerator() =>
            entries.Where(e => !e.Value.IsErased).Select(e => new DBDictionaryEntry(e.Key, e.Value.ObjectId)).ToList().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        /// <summary>The id of the object under key.</summary>
        public ObjectId this[string key] => GetAt(key);

        // IDictionary: the keys and ids of the entries (read only)
        ICollection IDictionary.Keys => entries.Where(e => !e.Value.IsErased).Select(e => e.Key).ToList();
        ICollection IDictionary.Values => entries.Where(e => !e.Value.IsErased).Select(e => e.Value.ObjectId).ToList();
        object IDictionary.this[object key] { get => GetAt((string)key); set => throw new NotSupportedException(); }
        bool IDictionary.IsReadOnly => true;
        bool IDictionary.IsFixedSize => false;
        bool IDictionary.Contains(object key) => key is string k && Contains(k);
        void IDictionary.Add(object key, object value) => throw new NotSupportedException();
        void IDictionary.Clear() => throw new NotSupportedException();
        void IDictionary.Remove(object key) => Remove((string)key);
        IDictionaryEnumerator IDictionary.GetEnumerator() =>
            entries.Where(e => !e.Value.IsErased).ToDictionary(e => (object)e.Key, e => (object)e.Value.ObjectId).GetEnumerator();
        int ICollection.Count => Count;
        bool ICollection.IsSynchronized => false;
        object ICollection.SyncRoot => this;
        void ICollection.CopyTo(Array array, int index) => ((ICollection)((IDictionary)this).Values).CopyTo(array, index);

        internal override IEnumerable<KeyValuePair<string, DBObject>> Owned() => entries.Where(e => !e.Value.IsErased);

        internal override void Own(string key, DBObject child) => entries.Add(new KeyValuePair<string, DBObject>(key, child));

        internal override void Disown(DBObject child) => entries.RemoveAll(e => e.Value == child);
    }
}
