// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Label (see stubs/Civil3D): the base of Civil 3D's labels: where
// the label stands and its style.
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.Civil.DatabaseServices
{
    public abstract class Label : Entity
    {
        public Point3d LabelLocation { get; set; }

        public ObjectId StyleId { get; set; }

        public override Extents3d GeometricExtents => new Extents3d(LabelLocation, LabelLocation);

        /// <summary>A label is picked at its location.</summary>
        protected override Curve PathCurve => new Line(LabelLocation, LabelLocation);

        public override void TransformBy(Matrix3d transform) => LabelLocation = transform * LabelLocation;

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("location", LabelLocation);
            if (!StyleId.IsNull) filer.Write("style", StyleId.Handle.ToString());
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            LabelLocation = filer.ReadPoint3d("location");
            if (filer.Has("style"))
            {
                Database.TryGetObjectId(new Handle(System.Convert.ToInt64(filer.ReadString("style"), 16)), out ObjectId style);
                StyleId = style;
            }
        }
    }
}
