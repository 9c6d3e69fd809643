// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Database (see stubs/AutoCAD): an in-memory drawing that keeps
// every object by handle, its symbol tables, the named-objects dictionary and its header variables.
using System;
using System.Collections.Generic;
using System.IO;
using Autodesk.AutoCAD.Runtime;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class Database : DisposableWrapper
    {
        internal readonly Dictionary<long, DBObject> Objects = new Dictionary<long, DBObject>();
        private long handSeed = 1;

        /// <summary>Header variables saved with the drawing (INSUNITS, CLAYER, ...), by name.</summary>
        internal readonly Dictionary<string, object> Variables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
        {
            ["INSUNITS"] = (short)0,
            ["CLAYER"] = "0",
            ["TEXTSIZE"] = 0.2,
            ["PLINEWID"] = 0.0,
            ["CANNOSCALE"] = "1:1"
        };

        public Database(bool buildDefaultDrawing, bool noDocument)
        {
            TransactionManager = new TransactionManager(this);
            if (buildDefaultDrawing) AddDefaults();
        }

        public TransactionManager TransactionManager { get; }
        public string Filename { get; internal set; } = "";

        public ObjectId BlockTableId { get; internal set; }
        public ObjectId LayerTableId { get; internal set; }
        public ObjectId LinetypeTableId { get; internal set; }
        public ObjectId TextStyleTableId { get; internal set; }
        public ObjectId RegAppTableId { get; internal set; }
        public ObjectId ViewTableId { get; internal set; }
        public ObjectId NamedObjectsDictionaryId { get; internal set; }

        public double Plinewid
        {
            get => (double)Variables["PLINEWID"];
            set => Variables["PLINEWID"] = value;
        }

        /// <summary>The ACAD_GROUP dictionary of the named-objects dictionary (added when first asked for).</summary>
        public ObjectId GroupDictionaryId
        {
            get
            {
                var named = Table<DBDictionary>(NamedObjectsDictionaryId);
                return named.Contains("ACAD_GROUP") ? named.GetAt("ACAD_GROUP") : named.SetAt("ACAD_GROUP", new DBDictionary());
            }
        }

        /// <summary>The drawing's object contexts (annotation scales); kept in memory, not in the drawing file.</summary>
        public ObjectContextManager ObjectContextManager { get; } = new ObjectContextManager();

        public ObjectId CurrentSpaceId => Table<BlockTable>(BlockTableId)[BlockTableRecord.ModelSpace];

        public ObjectId Clayer
        {
            get => Table<LayerTable>(LayerTableId)[(string)Variables["CLAYER"]];
            set => Variables["CLAYER"] = ((SymbolTableRecord)value.Target).Name;
        }

        public UnitsValue Insunits
        {
            get => (UnitsValue)(short)Variables["INSUNITS"];
            set => Variables["INSUNITS"] = (short)value;
        }

        public Handle Handseed => new Handle(handSeed);

        public ObjectId GetObjectId(bool createIfNotFound, Handle objHandle, int identifier)
        {
            if (TryGetObjectId(objHandle, out ObjectId id)) return id;
            throw new Runtime.Exception(ErrorStatus.KeyNotFound, "no object with handle " + objHandle);
        }

        public bool TryGetObjectId(Handle handle, out ObjectId id)
        {
            id = Objects.TryGetValue(handle.Value, out DBObject o) ? o.ObjectId : ObjectId.Null;
            return !id.IsNull;
        }

        /// <summary>Replaces this database's contents with the drawing file (the stand-in's XML format).</summary>
        public void ReadDwgFile(string fileName, FileShare fileSharing, bool allowCPConversion, string password)
        {
            if (!File.Exists(fileName)) throw new Runtime.Exception(ErrorStatus.FileNotFound, fileName);
            Objects.Clear();
            handSeed = 1;
            BlockTableId = LayerTableId = LinetypeTableId = TextStyleTableId = RegAppTableId = ViewTableId = NamedObjectsDictionaryId = ObjectId.Null;
            DrawingFile.Read(this, fileName);
            Filename = Path.GetFullPath(fileName);
        }

        public void ReadDwgFile(string fileName, FileOpenMode mode, bool allowCPConversion, string password) =>
            ReadDwgFile(fileName, FileShare.Read, allowCPConversion, password);

        public void SaveAs(string fileName, DwgVersion version)
        {
            DrawingFile.Write(this, fileName);
            Filename = Path.GetFullPath(fileName);
        }

        /// <summary>
        /// Copies the block definitions (with their entities) of another drawing into the block table of this one;
        /// a name already here is kept as it is with Ignore, replaced with Replace.
        /// </summary>
        public void WblockCloneObjects(ObjectIdCollection identifiers, ObjectId id, IdMapping mapping, DuplicateRecordCloning cloning, bool deferTranslation)
        {
            var blocks = (BlockTable)id.Target;
            foreach (ObjectId sourceId in identifiers)
            {
                if (!(sourceId.Target is BlockTableRecord source))
                    throw new Runtime.Exception(ErrorStatus.NotApplicable, "the stand-in clones block definitions only");
                if (blocks.Has(source.Name))
                {
                    if (cloning != DuplicateRecordCloning.Replace)
                    {
                        mapping.Add(new IdPair(sourceId, blocks[source.Name], false));
                        continue;
                    }
                    blocks[source.Name].Target.Erase();
                }
                var copy = new BlockTableRecord { Name = source.Name, Origin = source.Origin, Comments = source.Comments };
                blocks.Add(copy);
                foreach (ObjectId entityId in source) copy.AppendEntity((Entity)entityId.Target.Clone());
                mapping.Add(new IdPair(sourceId, copy.ObjectId, true));
            }
        }

        internal T Table<T>(ObjectId id) where T : DBObject => (T)id.Target;

        internal bool HasRegApp(string name) => !RegAppTableId.IsNull && Table<RegAppTable>(RegAppTableId).Has(name);

        /// <summary>Makes obj resident: gives it a handle (its own from a file, or the next) and an owner.</summary>
        internal ObjectId AddObject(DBObject obj, DBObject owner, long handle = 0)
        {
            if (obj.Database != null) throw new Runtime.Exception(ErrorStatus.InvalidInput, "object is already in a database");
            if (handle == 0) handle = handSeed;
            handSeed = Math.Max(handSeed, handle + 1);
            obj.Database = this;
            obj.HandleValue = handle;
            obj.OwnerId = owner == null ? ObjectId.Null : owner.ObjectId;
            Objects.Add(handle, obj);
            TransactionManager.TopTransaction?.Created(obj);
            foreach (KeyValuePair<string, DBObject> owned in obj.Owned())
                if (owned.Value.Database == null) AddObject(owned.Value, obj);
            return obj.ObjectId;
        }

        /// <summary>Undoes AddObject (a creation rolled back by Transaction.Abort).</summary>
        internal void RemoveObject(DBObject obj)
        {
            if (!obj.OwnerId.IsNull) obj.OwnerId.Target.Disown(obj);
            Objects.Remove(obj.HandleValue);
            obj.Database = null;
        }

        /// <summary>Reserves the handles a drawing file names so that new objects don't take them.</summary>
        internal void ReserveHandle(long handle) => handSeed = Math.Max(handSeed, handle + 1);

        /// <summary>The tables and records every drawing has; missing ones are added (also after reading a file).</summary>
        internal void AddDefaults()
        {
            BlockTableId = Ensure(BlockTableId, () => new BlockTable());
            LayerTableId = Ensure(LayerTableId, () => new LayerTable());
            LinetypeTableId = Ensure(LinetypeTableId, () => new LinetypeTable());
            TextStyleTableId = Ensure(TextStyleTableId, () => new TextStyleTable());
            RegAppTableId = Ensure(RegAppTableId, () => new RegAppTable());
            ViewTableId = Ensure(ViewTableId, () => new ViewTable());
            NamedObjectsDictionaryId = Ensure(NamedObjectsDictionaryId, () => new DBDictionary());
            EnsureRecord(LinetypeTableId, "ByBlock", () => new LinetypeTableRecord());
            EnsureRecord(LinetypeTableId, "ByLayer", () => new LinetypeTableRecord());
            EnsureRecord(LinetypeTableId, "Continuous", () => new LinetypeTableRecord { AsciiDescription = "Solid line" });
            EnsureRecord(LayerTableId, "0", () => new LayerTableRecord());
            EnsureRecord(TextStyleTableId, "Standard", () => new TextStyleTableRecord { FileName = "txt" });
            EnsureRecord(RegAppTableId, "ACAD", () => new RegAppTableRecord());
            EnsureRecord(BlockTableId, BlockTableRecord.ModelSpace, () => new BlockTableRecord());
            EnsureRecord(BlockTableId, BlockTableRecord.PaperSpace, () => new BlockTableRecord());
        }

        private ObjectId Ensure(ObjectId id, Func<DBObject> create) => id.IsNull ? AddObject(create(), null) : id;

        private void EnsureRecord(ObjectId tableId, string name, Func<SymbolTableRecord> create)
        {
            var table = (SymbolTable)tableId.Target;
            if (table.Has(name)) return;
            SymbolTableRecord record = create();
            record.Name = name;
            table.Add(record);
        }
    }
}
