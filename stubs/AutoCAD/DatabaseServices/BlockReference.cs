// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.BlockReference (see stubs/AutoCAD): an insert of a block
// definition (kept by name in the drawing file) with its attributes; it draws the block's entities through BlockTransform.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class BlockReference : Entity
    {
        private ObjectId blockId;

        public BlockReference()
        {
            AttributeCollection = new AttributeCollection(this);
        }

        public BlockReference(Point3d position, ObjectId blockTableRecord) : this()
        {
            Position = position;
            BlockTableRecord = blockTableRecord;
        }

        public Point3d Position { get; set; }
        public double Rotation { get; set; }
        public Scale3d ScaleFactors { get; set; } = new Scale3d(1);
        public Vector3d Normal => Vector3d.ZAxis;
        public AttributeCollection AttributeCollection { get; }
        public bool IsDynamicBlock => Definition?.DynamicPropertyNames.Count > 0;
        public ObjectId DynamicBlockTableRecord => BlockTableRecord;

        /// <summary>The values of the definition's dynamic parameters (in the drawing file: dynamic="name=value ...").</summary>
        internal Dictionary<string, double> DynamicValues { get; private set; } = new Dictionary<string, double>();

        public DynamicBlockReferencePropertyCollection DynamicBlockReferencePropertyCollection =>
            new DynamicBlockReferencePropertyCollection((Definition?.DynamicPropertyNames ?? new List<string>())
                .Select(name => new DynamicBlockReferenceProperty(this, name)).ToList());

        public ObjectId BlockTableRecord
        {
            get => blockId;
            set => blockId = value;
        }

        public string Name => Definition?.Name;

        private BlockTableRecord Definition => (BlockTableRecord)BlockTableRecord.Target;

        /// <summary>Block coordinates to world: move the block's origin to Position, scale, then rotate.</summary>
        public Matrix3d BlockTransform
        {
            get
            {
                Point3d origin = Definition?.Origin ?? Point3d.Origin;
                var scale = new Matrix3d(new[] { ScaleFactors.X, 0, 0, 0, 0, ScaleFactors.Y, 0, 0, 0, 0, ScaleFactors.Z, 0, 0, 0, 0, 1 });
                return Matrix3d.Displacement(Position.GetAsVector()) * Matrix3d.Rotation(Rotation, Vector3d.ZAxis, Point3d.Origin) *
                       scale * Matrix3d.Displacement(-origin.GetAsVector());
            }
        }

        /// <summary>The block's entities (not its attribute definitions; an xref's: its drawing's) as placed by this reference.</summary>
        private IEnumerable<Entity> PlacedEntities() =>
            Definition == null ? Enumerable.Empty<Entity>() :
            (Definition.IsFromExternalReference ? (BlockTableRecord)Definition.GetXrefDatabase(false).CurrentSpaceId.Target : Definition).Cast<ObjectId>().Select(id => (Entity)id.Target).Where(e => !(e is AttributeDefinition))
                .Select(e => e.GetTransformedCopy(BlockTransform));

        internal override IEnumerable<Entity> ExplodedParts() => PlacedEntities().ToList();

        internal override IEnumerable<Point3d> ExtentPoints() =>
            PlacedEntities().Concat(AttributeCollection.Items.Where(a => !a.IsErased)).SelectMany(e => e.ExtentPoints());

        public override void TransformBy(Matrix3d transform)
        {
            Vector3d x = transform * Vector3d.XAxis.RotateBy(Rotation, Vector3d.ZAxis);
            double factor = x.Length;
            Rotation = new Vector2d(x.X, x.Y).Angle;
            ScaleFactors = new Scale3d(ScaleFactors.X * factor, ScaleFactors.Y * factor, ScaleFactors.Z * factor);
            Position = transform * Position;
            foreach (AttributeReference a in AttributeCollection.Items) a.TransformBy(transform);
        }

        protected internal override bool SubWorldDraw(WorldDraw wd)
        {
            foreach (Entity e in PlacedEntities()) e.WorldDraw(wd);
            foreach (AttributeReference a in AttributeCollection.Items.Where(a => !a.IsErased)) a.WorldDraw(wd);
            return true;
        }

        public override object Clone()
        {
            var copy = (BlockReference)base.Clone();
            copy.blockId = blockId;
            copy.DynamicValues = new Dictionary<string, double>(DynamicValues);
            return copy;
        }

        internal override IEnumerable<KeyValuePair<string, DBObject>> Owned() =>
            AttributeCollection.Items.Where(a => !a.IsErased).Select(a => new KeyValuePair<string, DBObject>(null, a));

        internal override void Own(string key, DBObject child) => AttributeCollection.Items.Add((AttributeReference)child);

        internal override void Disown(DBObject child) => AttributeCollection.Items.Remove(child as AttributeReference);

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("block", Name);
            filer.Write("position", Position);
            if (Rotation != 0) filer.Write("rotation", Rotation);
            if (ScaleFactors.X != 1 || ScaleFactors.Y != 1 || ScaleFactors.Z != 1)
                filer.Write("scale", new Point3d(ScaleFactors.X, ScaleFactors.Y, ScaleFactors.Z));
            if (DynamicValues.Count > 0) filer.Write("dynamic", string.Join(" ", DynamicValues.Select(v => v.Key + "=" + DrawingFiler.Format(v.Value))));
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            string name = filer.ReadString("block");
            blockId = Database == null || name == null ? ObjectId.Null : Database.Table<BlockTable>(Database.BlockTableId)[name];
            Position = filer.ReadPoint3d("position");
            Rotation = filer.ReadDouble("rotation");
            Point3d scale = filer.Has("scale") ? filer.ReadPoint3d("scale") : new Point3d(1, 1, 1);
            ScaleFactors = new Scale3d(scale.X, scale.Y, scale.Z);
            DynamicValues = filer.ReadString("dynamic", "").Split(new[] { ' ' }, System.StringSplitOptions.RemoveEmptyEntries)
                .Select(v => v.Split('=')).ToDictionary(v => v[0], v => double.Parse(v[1], System.Globalization.CultureInfo.InvariantCulture));
        }
    
        /// <summary>The stand-in's blocks are not annotative.</summary>
        public AnnotativeStates Annotative => AnnotativeStates.NotApplicable;

        public void AddContext(ObjectContext context) { }
    }
}
