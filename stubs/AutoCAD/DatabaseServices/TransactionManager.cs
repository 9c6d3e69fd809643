// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.TransactionManager (see stubs/AutoCAD): a stack of transactions.
using System.Collections.Generic;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class TransactionManager : RXObject
    {
        private readonly List<Transaction> active = new List<Transaction>();

        internal TransactionManager(Database database)
        {
            Database = database;
        }

        internal Database Database { get; }

        public Transaction TopTransaction => active.Count == 0 ? null : active[active.Count - 1];
        public int NumberOfActiveTransactions => active.Count;

        public Transaction StartTransaction() => Started(new Transaction(this));
        public OpenCloseTransaction StartOpenCloseTransaction() => (OpenCloseTransaction)Started(new OpenCloseTransaction(this));

        private Transaction Started(Transaction tr)
        {
            active.Add(tr);
            return tr;
        }

        internal void Ended(Transaction tr)
        {
            if (TopTransaction != tr) throw new Runtime.Exception(ErrorStatus.NotApplicable, "an inner transaction is still open");
            active.Remove(tr);
        }

        public DBObject GetObject(ObjectId id, OpenMode mode) => GetObject(id, mode, false);

        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased, bool forceOpenOnLockedLayer) => GetObject(id, mode, openErased);

        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased)
        {
            if (TopTransaction == null) throw new Runtime.Exception(ErrorStatus.NoActiveTransactions);
            return TopTransaction.GetObject(id, mode, openErased);
        }

        public void AddNewlyCreatedDBObject(DBObject obj, bool add) => TopTransaction?.AddNewlyCreatedDBObject(obj, add);

        public void QueueForGraphicsFlush() { }
        public void FlushGraphics() { }
        public void EnableGraphicsFlush(bool doEnable) { }
    }
}
