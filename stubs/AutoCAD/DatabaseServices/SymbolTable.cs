// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.SymbolTable (see stubs/AutoCAD): named records, names compared
// without regard to case; enumerating gives the ids of the records not erased.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public abstract class SymbolTable : DBObject, IEnumerable<ObjectId>
    {
        private readonly List<SymbolTableRecord> records = new List<SymbolTableRecord>();

        private SymbolTableRecord Find(string name) =>
            records.FirstOrDefault(r => !r.IsErased && string.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase));

        public bool Has(string name) => Find(name) != null;

        public bool Has(ObjectId id) => records.Any(r => r.ObjectId == id && !r.IsErased);

        public ObjectId this[string name] =>
            Find(name)?.ObjectId ?? throw new Runtime.Exception(ErrorStatus.KeyNotFound, GetType().Name + " has no " + name);

        public ObjectId Add(SymbolTableRecord record)
        {
            if (string.IsNullOrEmpty(record.Name)) throw new Runtime.Exception(ErrorStatus.InvalidInput, "a record needs a name");
            if (Has(record.Name)) throw new Runtime.Exception(ErrorStatus.DuplicateRecordName, record.Name);
            if (Database == null) throw new Runtime.Exception(ErrorStatus.NotInDatabase);
            Database.AddObject(record, this);
            records.Add(record);
            return record.ObjectId;
        }

        public IEnumerator<ObjectId> GetEnumerator() =>
            records.Where(r => !r.IsErased).Select(r => r.ObjectId).ToList().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        internal override IEnumerable<KeyValuePair<string, DBObject>> Owned() =>
            records.Where(r => !r.IsErased).Select(r => new KeyValuePair<string, DBObject>(null, r));

        internal override void Own(string key, DBObject child) => records.Add((SymbolTableRecord)child);

        internal override void Disown(DBObject child) => records.Remove((SymbolTableRecord)child);
    }
}
