// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.DBText (single-line text, see stubs/AutoCAD). The stand-in has no
// font metrics: its extents run from the position up one text height.
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class DBText : Entity
    {
        private string styleName = "Standard";

        public Point3d Position { get; set; }
        public Point3d AlignmentPoint { get; set; }
        public string TextString { get; set; } = "";
        public double Height { get; set; } = 0.2;
        public double Rotation { get; set; }
        public double WidthFactor { get; set; } = 1;
        public double Oblique { get; set; }
        public TextHorizontalMode HorizontalMode { get; set; }
        public TextVerticalMode VerticalMode { get; set; }
        public Vector3d Normal => Vector3d.ZAxis;
        public bool IsDefaultAlignment => HorizontalMode == TextHorizontalMode.TextLeft && VerticalMode == TextVerticalMode.TextBase;

        public ObjectId TextStyleId
        {
            get => Database == null ? ObjectId.Null : Database.Table<TextStyleTable>(Database.TextStyleTableId)[styleName];
            set => styleName = ((SymbolTableRecord)value.Target).Name;
        }

        /// <summary>Where the text hangs from: the alignment point unless the text is left/base aligned.</summary>
        private Point3d Anchor => IsDefaultAlignment ? Position : AlignmentPoint;

        internal override IEnumerable<Point3d> ExtentPoints() =>
            new[] { Position, Position + new Vector3d(-System.Math.Sin(Rotation), System.Math.Cos(Rotation), 0) * Height };

        public override void TransformBy(Matrix3d transform)
        {
            Vector3d direction = transform * new Vector3d(System.Math.Cos(Rotation), System.Math.Sin(Rotation), 0);
            Height *= (transform * (Vector3d.YAxis * Height)).Length / Height;
            Rotation = new Vector2d(direction.X, direction.Y).Angle;
            Position = transform * Position;
            AlignmentPoint = transform * AlignmentPoint;
        }

        protected internal override bool SubWorldDraw(WorldDraw wd)
        {
            wd.Geometry.Record("text \"" + TextString + "\" at " + Anchor + " height " + Point3d.Format(Height) +
                (IsDefaultAlignment ? "" : " " + HorizontalMode + " " + VerticalMode) + (Rotation == 0 ? "" : " rotation " + Point3d.Format(Rotation)));
            return true;
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("text", TextString);
            filer.Write("position", Position);
            if (!IsDefaultAlignment) filer.Write("alignment", AlignmentPoint);
            filer.Write("height", Height);
            if (Rotation != 0) filer.Write("rotation", Rotation);
            if (WidthFactor != 1) filer.Write("widthFactor", WidthFactor);
            if (Oblique != 0) filer.Write("oblique", Oblique);
            if (HorizontalMode != TextHorizontalMode.TextLeft) filer.Write("horizontal", HorizontalMode.ToString());
            if (VerticalMode != TextVerticalMode.TextBase) filer.Write("vertical", VerticalMode.ToString());
            if (styleName != "Standard") filer.Write("style", styleName);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            TextString = filer.ReadString("text", "");
            Position = filer.ReadPoint3d("position");
            AlignmentPoint = filer.ReadPoint3d("alignment");
            Height = filer.ReadDouble("height", 0.2);
            Rotation = filer.ReadDouble("rotation");
            WidthFactor = filer.ReadDouble("widthFactor", 1);
            Oblique = filer.ReadDouble("oblique");
            HorizontalMode = filer.ReadEnum("horizontal", TextHorizontalMode.TextLeft);
            VerticalMode = filer.ReadEnum("vertical", TextVerticalMode.TextBase);
            styleName = filer.ReadString("style", "Standard");
        }
    }
}
