// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.BlockTableRecord (see stubs/AutoCAD): a block definition or a
// space; enumerating gives the ids of its entities not erased.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class BlockTableRecord : SymbolTableRecord, IEnumerable<ObjectId>
    {
        public const string ModelSpace = "*Model_Space";
        public const string PaperSpace = "*Paper_Space";

        private readonly List<Entity> entities = new List<Entity>();

        public Point3d Origin { get; set; }
        public string Comments { get; set; } = "";
        public AnnotativeStates Annotative { get; set; }
        public BlockScaling BlockScaling { get; set; }
        public bool IsDynamicBlock => DynamicPropertyNames.Count > 0;

        /// <summary>The icon BLOCKICON makes (kept in memory, not saved).</summary>
        public System.Drawing.Bitmap PreviewIcon { get; set; }

        /// <summary>The dynamic parameters the block declares (in the drawing file: dynamic="name name ...").</summary>
        internal List<string> DynamicPropertyNames { get; private set; } = new List<string>();

        internal void CopyDynamicPropertyNames(BlockTableRecord source) => DynamicPropertyNames = new List<string>(source.DynamicPropertyNames);

        public bool IsLayout => Name.StartsWith("*Model_Space") || Name.StartsWith("*Paper_Space");
        public bool IsAnonymous => Name.StartsWith("*") && !IsLayout;
        /// <summary>An external reference's drawing file (relative to the referencing drawing's folder); empty for a block.</summary>
        public string PathName { get; set; } = "";
        public bool IsFromExternalReference => PathName != "";
        private Database xrefDatabase;

        /// <summary>The referenced drawing, read on first use.</summary>
        public Database GetXrefDatabase(bool incrementUserCount)
        {
            if (!IsFromExternalReference) return null;
            if (xrefDatabase == null)
            {
                string folder = System.IO.Path.GetDirectoryName(Database.Filename);
                var xref = new Database(false, true);
                xref.ReadDwgFile(System.IO.Path.Combine(string.IsNullOrEmpty(folder) ? "." : folder, PathName), System.IO.FileShare.Read, true, "");
                xrefDatabase = xref;
            }
            return xrefDatabase;
        }
        public bool HasAttributeDefinitions => entities.Any(e => e is AttributeDefinition && !e.IsErased);

        public ObjectId AppendEntity(Entity entity)
        {
            if (Database == null) throw new Runtime.Exception(ErrorStatus.NotInDatabase);
            if (entity.Layer == null) entity.Layer = (string)Database.Variables["CLAYER"];
            Database.AddObject(entity, this);
            entities.Add(entity);
            return entity.ObjectId;
        }

        private DrawOrderTable drawOrder;

        /// <summary>The table that orders the block's entities for drawing (made when first asked for).</summary>
        public ObjectId DrawOrderTableId
        {
            get
            {
                drawOrder ??= new DrawOrderTable(this);
                if (drawOrder.Database == null) Database.AddObject(drawOrder, this);
                return drawOrder.ObjectId;
            }
        }

        /// <summary>Puts the entities first (drawn below the others) or last, keeping their order.</summary>
        internal void MoveEntities(ObjectIdCollection ids, bool toBottom)
        {
            var moved = entities.Where(e => ids.Contains(e.ObjectId)).ToList();
            entities.RemoveAll(moved.Contains);
            entities.InsertRange(toBottom ? 0 : entities.Count, moved);
        }

        /// <summary>The block references (in any space or block) that insert this block.</summary>
        public ObjectIdCollection GetBlockReferenceIds(bool directOnly, bool forceValidity) =>
            new ObjectIdCollection(Database.Objects.Values.OfType<BlockReference>()
                .Where(r => !r.IsErased && r.BlockTableRecord == ObjectId && !(r is AttributeReference)).Select(r => r.ObjectId));

        public IEnumerator<ObjectId> GetEnumerator() =>
            entities.Where(e => !e.IsErased).Select(e => e.ObjectId).ToList().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        internal override IEnumerable<KeyValuePair<string, DBObject>> Owned() =>
            entities.Where(e => !e.IsErased).Select(e => new KeyValuePair<string, DBObject>(null, e));

        internal override void Own(string key, DBObject child) => entities.Add((Entity)child);

        internal override void Disown(DBObject child) => entities.Remove(child as Entity);

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            if (Origin != Point3d.Origin) filer.Write("origin", Origin);
            if (Comments != "") filer.Write("comments", Comments);
            if (PathName != "") filer.Write("path", PathName);
            if (Annotative == AnnotativeStates.True) filer.Write("annotative", true);
            if (BlockScaling != BlockScaling.Any) filer.Write("scaling", BlockScaling.ToString());
            if (DynamicPropertyNames.Count > 0) filer.Write("dynamic", string.Join(" ", DynamicPropertyNames));
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Origin = filer.ReadPoint3d("origin");
            Comments = filer.ReadString("comments", "");
            PathName = filer.ReadString("path", "");
            Annotative = filer.ReadBool("annotative", false) ? AnnotativeStates.True : AnnotativeStates.False;
            BlockScaling = filer.ReadString("scaling", "Any") == "Uniform" ? BlockScaling.Uniform : BlockScaling.Any;
            DynamicPropertyNames = filer.ReadString("dynamic", "").Split(new[] { ' ' }, System.StringSplitOptions.RemoveEmptyEntries).ToList();
        }
    }
}
