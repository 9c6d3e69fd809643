// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.ObjectId (see stubs/AutoCAD): refers to one database-resident object.
using System;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public struct ObjectId : IEquatable<ObjectId>
    {
        internal ObjectId(DBObject target)
        {
            Target = target;
        }

        /// <summary>The object of the working drawing whose old id (its handle, see OldIdPtr) is given; null when there is none.</summary>
        public ObjectId(IntPtr oldId)
        {
            HostApplicationServices.WorkingDatabase.TryGetObjectId(new Handle(oldId.ToInt64()), out ObjectId id);
            Target = id.Target;
        }

        internal DBObject Target { get; }

        public static ObjectId Null => default(ObjectId);

        public bool IsNull => Target == null;
        public bool IsValid => Target != null && Target.Database != null;
        public bool IsErased => Target != null && Target.IsErased;
        public bool IsEffectivelyErased => IsErased;
        public bool IsResident => IsValid;
        public Handle Handle => Target == null ? new Handle(0) : Target.Handle;
        public Database Database => Target?.Database;
        /// <summary>A number for the object, fixed for the session (there are no native objects here: its handle).</summary>
        public IntPtr OldIdPtr => new IntPtr(Handle.Value);
        public RXClass ObjectClass => Target == null ? null : RXObject.GetClass(Target.GetType());

        /// <summary>Opens the object in the database's top transaction.</summary>
        public DBObject GetObject(OpenMode mode) => GetObject(mode, false);

        public DBObject GetObject(OpenMode mode, bool openErased)
        {
            if (Target == null) throw new Runtime.Exception(ErrorStatus.NullObjectId);
            Transaction tr = Target.Database?.TransactionManager.TopTransaction;
            if (tr == null) throw new Runtime.Exception(ErrorStatus.NoActiveTransactions);
            return tr.GetObject(this, mode, openErased);
        }

        /// <summary>Opens the object with no transaction (AutoCAD's older way); it stays open until closed or disposed.</summary>
        public DBObject Open(OpenMode mode)
        {
            if (Target == null) throw new Runtime.Exception(ErrorStatus.NullObjectId);
            return Target;
        }

        public static bool operator ==(ObjectId a, ObjectId b) => a.Target == b.Target;
        public static bool operator !=(ObjectId a, ObjectId b) => a.Target != b.Target;
        public bool Equals(ObjectId other) => Target == other.Target;
        public override bool Equals(object obj) => obj is ObjectId id && Equals(id);
        public override int GetHashCode() => Target == null ? 0 : Target.GetHashCode();
        public override string ToString() => "(" + Handle + ")";
    }
}
