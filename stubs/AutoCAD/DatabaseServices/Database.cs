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
            TransactionManager = new ApplicationServices.TransactionManager(this);
            if (buildDefaultDrawing) AddDefaults();
        }

        public TransactionManager TransactionManager { get; }

        /// <summary>The drawing's identity, made when the database is.</summary>
        public string FingerprintGuid { get; } = "{" + Guid.NewGuid().ToString().ToUpperInvariant() + "}";

        public string Filename { get; internal set; } = "";

        public ObjectId BlockTableId { get; internal set; }
        public ObjectId LayerTableId { get; internal set; }
        public ObjectId LinetypeTableId { get; internal set; }
        public ObjectId TextStyleTableId { get; internal set; }
        public ObjectId RegAppTableId { get; internal set; }
        public ObjectId ViewTableId { get; internal set; }
        public ObjectId NamedObjectsDictionaryId { get; internal set; }

        /// <summary>The layout dictionary (ACAD_LAYOUT in the named-objects dictionary, made when first asked for).</summary>
        public ObjectId LayoutDictionaryId => NamedDictionary("ACAD_LAYOUT");

        /// <summary>The ACAD_GROUP dictionary of the named objects (made when first asked for).</summary>
        public ObjectId GroupDictionaryId => NamedDictionary("ACAD_GROUP");

        /// <summary>The ACAD_MLEADERSTYLE dictionary of the named objects (made when first asked for).</summary>
        public ObjectId MLeaderStyleDictionaryId => NamedDictionary("ACAD_MLEADERSTYLE");

        private ObjectId NamedDictionary(string key)
        {
            var named = (DBDictionary)NamedObjectsDictionaryId.Target;
            return named.Contains(key) ? named.GetAt(key) : named.SetAt(key, new DBDictionary());
        }

        /// <summary>The drawing's geographic location (ACAD_GEOGRAPHICDATA in the named objects); eNotInDatabase when it has none.</summary>
        public ObjectId GeoDataObject
        {
            get
            {
                var named = (DBDictionary)NamedObjectsDictionaryId.Target;
                return named.Contains("ACAD_GEOGRAPHICDATA") ? named.GetAt("ACAD_GEOGRAPHICDATA")
                    : throw new Runtime.Exception(ErrorStatus.NotInDatabase, "the drawing has no geographic location");
            }
        }

        public double Plinewid
        {
            get => (double)Variables["PLINEWID"];
            set => Variables["PLINEWID"] = value;
        }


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

        public short Pdmode
        {
            get => Variables.TryGetValue("PDMODE", out object v) ? Convert.ToInt16(v, System.Globalization.CultureInfo.InvariantCulture) : (short)0;
            set => Variables["PDMODE"] = value;
        }

        public double Pdsize
        {
            get => Variables.TryGetValue("PDSIZE", out object v) ? Convert.ToDouble(v, System.Globalization.CultureInfo.InvariantCulture) : 0;
            set => Variables["PDSIZE"] = value;
        }

        public Handle Handseed => new Handle(handSeed);

        /// <summary>The file properties, kept as header variables (TITLE, AUTHOR, ...; saved with the drawing).</summary>
        public DatabaseSummaryInfo SummaryInfo
        {
            get => new DatabaseSummaryInfoBuilder
            {
                Title = Summary("TITLE"), Author = Summary("AUTHOR"), Comments = Summary("COMMENTS"), Subject = Summary("SUBJECT"),
                Keywords = Summary("KEYWORDS"), HyperlinkBase = Summary("HYPERLINKBASE"), LastSavedBy = Summary("LASTSAVEDBY"),
                RevisionNumber = Summary("REVISIONNUMBER")
            }.ToDatabaseSummaryInfo();
            set
            {
                Variables["TITLE"] = value.Title ?? "";
                Variables["AUTHOR"] = value.Author ?? "";
                Variables["COMMENTS"] = value.Comments ?? "";
                Variables["SUBJECT"] = value.Subject ?? "";
                Variables["KEYWORDS"] = value.Keywords ?? "";
                Variables["HYPERLINKBASE"] = value.HyperlinkBase ?? "";
                Variables["LASTSAVEDBY"] = value.LastSavedBy ?? "";
                Variables["REVISIONNUMBER"] = value.RevisionNumber ?? "";
            }
        }

        private string Summary(string name) => Variables.TryGetValue(name, out object value) ? value as string ?? "" : "";

        /// <summary>The stand-in reads the whole file at once, so the input is always closed.</summary>
        public void CloseInput(bool closeFile) { }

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
            try
            {
                DrawingFile.Read(this, fileName);
            }
            catch (System.Xml.XmlException e)
            {
                throw new Runtime.Exception(ErrorStatus.BadDwgHeader, fileName + ": " + e.Message);
            }
            Filename = Path.GetFullPath(fileName);
        }

        public void ReadDwgFile(string fileName, FileOpenMode mode, bool allowCPConversion, string password) =>
            ReadDwgFile(fileName, FileShare.Read, allowCPConversion, password);

        /// <summary>Raised when an object is added to the database.</summary>
        public event ObjectEventHandler ObjectAppended;

        /// <summary>Raised before the database is written to a file.</summary>
        public event DatabaseIOEventHandler BeginSave;

        public void SaveAs(string fileName, DwgVersion version)
        {
            BeginSave?.Invoke(this, new DatabaseIOEventArgs(fileName));
            DrawingFile.Write(this, fileName);
            Filename = Path.GetFullPath(fileName);
        }

        /// <summary>
        /// Copies the block definitions (with their entities, the blocks these insert and the layers they use) of another
        /// drawing into the block table of this one; a name already here is kept as it is with Ignore; with Replace its
        /// entities are swapped, so the references to it show the new ones.
        /// </summary>
        public void WblockCloneObjects(ObjectIdCollection identifiers, ObjectId id, IdMapping mapping, DuplicateRecordCloning cloning, bool deferTranslation)
        {
            var blocks = (BlockTable)id.Target;
            foreach (ObjectId sourceId in identifiers)
            {
                if (!(sourceId.Target is BlockTableRecord source))
                    throw new Runtime.Exception(ErrorStatus.NotApplicable, "the stand-in clones block definitions only");
                CloneBlock(source, blocks, mapping, cloning);
            }
        }

        private ObjectId CloneBlock(BlockTableRecord source, BlockTable blocks, IdMapping mapping, DuplicateRecordCloning cloning)
        {
            foreach (IdPair done in mapping)
                if (done.Key == source.ObjectId) return done.Value;
            BlockTableRecord copy;
            if (blocks.Has(source.Name))
            {
                copy = (BlockTableRecord)blocks[source.Name].Target;
                mapping.Add(new IdPair(source.ObjectId, copy.ObjectId, cloning == DuplicateRecordCloning.Replace));
                if (cloning != DuplicateRecordCloning.Replace) return copy.ObjectId;
                foreach (ObjectId old in copy) old.Target.Erase();
            }
            else
            {
                copy = new BlockTableRecord { Name = source.Name };
                blocks.Add(copy);
                mapping.Add(new IdPair(source.ObjectId, copy.ObjectId, true));
            }
            copy.Origin = source.Origin;
            copy.CopyDynamicPropertyNames(source);
            copy.Comments = source.Comments;
            copy.Annotative = source.Annotative;
            copy.BlockScaling = source.BlockScaling;
            var layers = (LayerTable)LayerTableId.Target;
            foreach (ObjectId entityId in source)
            {
                var entity = (Entity)entityId.Target;
                var clone = (Entity)entity.Clone();
                if (entity is BlockReference nested)
                    ((BlockReference)clone).BlockTableRecord = CloneBlock((BlockTableRecord)nested.BlockTableRecord.Target, blocks, mapping, cloning);
                if (!layers.Has(clone.Layer)) layers.Add(new LayerTableRecord { Name = clone.Layer, Color = ((LayerTableRecord)entity.LayerId.Target).Color });
                copy.AppendEntity(clone);
            }
            return copy.ObjectId;
        }

        /// <summary>A new block definition of that name holding copies of the other drawing's model-space entities.</summary>
        public ObjectId Insert(string blockName, Database dataBase, bool preserveSourceDatabase)
        {
            var block = new BlockTableRecord { Name = blockName };
            Table<BlockTable>(BlockTableId).Add(block);
            foreach (ObjectId entityId in (BlockTableRecord)dataBase.CurrentSpaceId.Target) block.AppendEntity((Entity)entityId.Target.Clone());
            return block.ObjectId;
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
            ObjectAppended?.Invoke(this, new ObjectEventArgs(obj));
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
    
        /// <summary>The current annotation scale (1:1 unless set).</summary>
        public AnnotationScale Cannoscale { get; set; } = new AnnotationScale { Name = "1:1" };

        private ObjectContextManager objectContextManager;

        public ObjectContextManager ObjectContextManager => objectContextManager ?? (objectContextManager = new ObjectContextManager(this));

        /// <summary>The file the drawing was read from (the stand-in keeps no other name).</summary>
        public string OriginalFileName => Filename;

        /// <summary>Model space is current (the stand-in has no layout tabs).</summary>
        public bool TileMode { get; set; } = true;

        public XrefGraph GetHostDwgXrefGraph(bool includeGhosts) => new XrefGraph(this);
    }
}
