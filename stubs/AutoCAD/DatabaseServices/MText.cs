// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.MText (see stubs/AutoCAD). The stand-in has no font metrics: it
// draws as one "mtext" primitive naming its location, height and attachment, and its extents are its location.
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class MText : Entity
    {
        private string styleName = "Standard";

        public Point3d Location { get; set; }
        public string Contents { get; set; } = "";
        public double TextHeight { get; set; } = 0.2;
        public double Width { get; set; }
        public double Height { get; set; }

        /// <summary>The height the text takes: its lines at TextHeight, 2/3 of it between them (no font metrics here).</summary>
        public double ActualHeight => TextHeight * (Text.Split('\n').Length * 5 - 2) / 3.0;
        public double Rotation { get; set; }
        public AttachmentPoint Attachment { get; set; } = AttachmentPoint.TopLeft;
        public Vector3d Normal => Vector3d.ZAxis;

        /// <summary>The contents with paragraph breaks as line breaks.</summary>
        public string Text => Contents.Replace("\\P", "\n");

        public ObjectId TextStyleId
        {
            get => Database == null ? ObjectId.Null : Database.Table<TextStyleTable>(Database.TextStyleTableId)[styleName];
            set => styleName = ((SymbolTableRecord)value.Target).Name;
        }

        internal override IEnumerable<Point3d> ExtentPoints() => new[] { Location };

        public override void TransformBy(Matrix3d transform)
        {
            Vector3d direction = transform * new Vector3d(System.Math.Cos(Rotation), System.Math.Sin(Rotation), 0);
            TextHeight *= (transform * (Vector3d.YAxis * TextHeight)).Length / TextHeight;
            Rotation = new Vector2d(direction.X, direction.Y).Angle;
            Location = transform * Location;
        }

        protected internal override bool SubWorldDraw(WorldDraw wd)
        {
            wd.Geometry.Record("mtext \"" + Contents + "\" at " + Location + " height " + Point3d.Format(TextHeight) + " " + Attachment +
                (Rotation == 0 ? "" : " rotation " + Point3d.Format(Rotation)));
            return true;
        }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("contents", Contents);
            filer.Write("location", Location);
            filer.Write("height", TextHeight);
            filer.Write("attachment", Attachment.ToString());
            if (Width != 0) filer.Write("width", Width);
            if (Rotation != 0) filer.Write("rotation", Rotation);
            if (styleName != "Standard") filer.Write("style", styleName);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Contents = filer.ReadString("contents", "");
            Location = filer.ReadPoint3d("location");
            TextHeight = filer.ReadDouble("height", 0.2);
            Attachment = filer.ReadEnum("attachment", AttachmentPoint.TopLeft);
            Width = filer.ReadDouble("width");
            Rotation = filer.ReadDouble("rotation");
            styleName = filer.ReadString("style", "Standard");
        }
    }
}
