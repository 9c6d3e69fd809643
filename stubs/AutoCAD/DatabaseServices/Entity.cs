// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.Entity (see stubs/AutoCAD): layer, colour, linetype, visibility,
// extents, transforms and (for curves) intersections.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public abstract class Entity : DBObject
    {
        /// <summary>Null until the entity takes a database's defaults (AppendEntity does that when it is still null).</summary>
        public string Layer { get; set; }
        public Color Color { get; set; } = Color.FromColorIndex(ColorMethod.ByLayer, 256);
        public string Linetype { get; set; } = "ByLayer";
        public double LinetypeScale { get; set; } = 1;
        public bool Visible { get; set; } = true;
        public LineWeight LineWeight { get; set; } = LineWeight.ByLayer;

        public int ColorIndex
        {
            get => Color.ColorIndex;
            set => Color = Color.FromColorIndex(ColorMethod.ByAci, (short)value);
        }

        public ObjectId LayerId
        {
            get => Database == null || Layer == null ? ObjectId.Null : Database.Table<LayerTable>(Database.LayerTableId)[Layer];
            set => Layer = ((SymbolTableRecord)value.Target).Name;
        }

        public ObjectId LinetypeId
        {
            get => Database == null ? ObjectId.Null : Database.Table<LinetypeTable>(Database.LinetypeTableId)[Linetype];
            set => Linetype = ((SymbolTableRecord)value.Target).Name;
        }

        public ObjectId BlockId => OwnerId;
        public ObjectId Id => ObjectId;
        public string BlockName => (OwnerId.Target as BlockTableRecord)?.Name;

        /// <summary>Shows the entity highlighted (display only: not saved; LIST says so).</summary>
        public void Highlight() => Display.Highlighted.Add(this);

        public void Unhighlight() => Display.Highlighted.Remove(this);

        public void SetDatabaseDefaults() => SetDatabaseDefaults(HostApplicationServices.WorkingDatabase);

        public void SetDatabaseDefaults(Database database)
        {
            Layer = database == null ? "0" : (string)database.Variables["CLAYER"];
            Color = Color.FromColorIndex(ColorMethod.ByLayer, 256);
            Linetype = "ByLayer";
            LinetypeScale = 1;
            LineWeight = LineWeight.ByLayer;
        }

        /// <summary>Points whose box is the entity's extents (empty: no extents).</summary>
        internal virtual IEnumerable<Point3d> ExtentPoints() => Segments().SelectMany(s => s.ExtentPoints());

        public virtual Extents3d GeometricExtents
        {
            get
            {
                List<Point3d> points = ExtentPoints().ToList();
                if (points.Count == 0) throw new Runtime.Exception(ErrorStatus.InvalidInput, "the entity has no extents");
                var extents = new Extents3d(points[0], points[0]);
                foreach (Point3d p in points) extents.AddPoint(p);
                return extents;
            }
        }

        public Extents3d? Bounds
        {
            get
            {
                try
                {
                    return GeometricExtents;
                }
                catch (Runtime.Exception)
                {
                    return null;
                }
            }
        }

        public virtual void TransformBy(Matrix3d transform) =>
            throw new Runtime.Exception(ErrorStatus.NotApplicable, GetType().Name + " can't be transformed in the stand-in yet");

        /// <summary>The simpler entities this one is made of, not in a database (an insert: its block's entities, placed).</summary>
        public void Explode(DBObjectCollection entitySet)
        {
            foreach (Entity part in ExplodedParts()) entitySet.Add(part);
        }

        internal virtual IEnumerable<Entity> ExplodedParts() =>
            throw new Runtime.Exception(ErrorStatus.NotApplicable, GetType().Name + " can't be exploded in the stand-in yet");

        public Entity GetTransformedCopy(Matrix3d transform)
        {
            var copy = (Entity)Clone();
            copy.TransformBy(transform);
            return copy;
        }

        /// <summary>The straight and circular pieces of a curve (none for other entities).</summary>
        internal virtual IList<Segment> Segments() => PathCurve?.Segments() ?? new Segment[0];

        /// <summary>For kinds outside this assembly (Civil 3D's alignments): a curve whose pieces this entity has.</summary>
        protected virtual Curve PathCurve => null;

        /// <summary>May the segments be extended (a line to an infinite line, an arc to its circle)?</summary>
        internal virtual bool Extendable => false;

        public void IntersectWith(Entity entityPointer, Intersect intersectType, Point3dCollection points, IntPtr thisGraphicSystemMarker, IntPtr otherGraphicSystemMarker)
        {
            bool extendThis = Extendable && (intersectType == Intersect.ExtendThis || intersectType == Intersect.ExtendBoth);
            bool extendOther = entityPointer.Extendable && (intersectType == Intersect.ExtendArgument || intersectType == Intersect.ExtendBoth);
            foreach (Segment a in Segments())
                foreach (Segment b in entityPointer.Segments())
                    foreach (Point3d p in Segment.Intersections(a, extendThis, b, extendOther))
                        if (!points.Any(q => q.IsEqualTo(p))) points.Add(p);
        }

        /// <summary>Crossings seen in a plane: the stand-in's curves lie in planes parallel to XY, so this is the plain
        /// intersection in plan.</summary>
        public void IntersectWith(Entity entityPointer, Intersect intersectType, Plane projectionPlane, Point3dCollection points, IntPtr thisGraphicSystemMarker, IntPtr otherGraphicSystemMarker) =>
            IntersectWith(entityPointer, intersectType, points, thisGraphicSystemMarker, otherGraphicSystemMarker);

        public void IntersectWith(Entity entityPointer, Intersect intersectType, Point3dCollection points, long thisGraphicSystemMarker, long otherGraphicSystemMarker) =>
            IntersectWith(entityPointer, intersectType, points, IntPtr.Zero, IntPtr.Zero);

        public void IntersectWith(Entity entityPointer, Intersect intersectType, Plane projectionPlane, Point3dCollection points, long thisGraphicSystemMarker, long otherGraphicSystemMarker) =>
            IntersectWith(entityPointer, intersectType, points, IntPtr.Zero, IntPtr.Zero);

        internal override short TraitColor(short inherited) => Color.IsByColor ? inherited : Color.ColorIndex;

        public override object Clone()
        {
            var copy = (Entity)Activator.CreateInstance(GetType(), true);
            var fields = new XElement("copy");
            WriteTo(new DrawingFiler(fields));
            copy.ReadFrom(new DrawingFiler(fields));
            return copy;
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            filer.Write("layer", Layer);
            if (!Color.IsByLayer) filer.Write("color", Color.ToString());
            if (Linetype != "ByLayer") filer.Write("linetype", Linetype);
            if (LinetypeScale != 1) filer.Write("linetypeScale", LinetypeScale);
            if (!Visible) filer.Write("visible", false);
            if (LineWeight != LineWeight.ByLayer) filer.Write("lineweight", (int)LineWeight);
            base.WriteTo(filer);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            Layer = filer.ReadString("layer", "0");
            Color = Color.Parse(filer.ReadString("color", "BYLAYER"));
            Linetype = filer.ReadString("linetype", "ByLayer");
            LinetypeScale = filer.ReadDouble("linetypeScale", 1);
            Visible = filer.ReadBool("visible", true);
            LineWeight = (LineWeight)filer.ReadInt("lineweight", (int)LineWeight.ByLayer);
            base.ReadFrom(filer);
        }
    }
}
