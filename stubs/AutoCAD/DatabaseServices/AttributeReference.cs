// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.AttributeReference (see stubs/AutoCAD): owned by a BlockReference.
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class AttributeReference : DBText
    {
        public string Tag { get; set; } = "";
        public bool Invisible { get; set; }

        /// <summary>Takes the definition's tag, text and properties, placed by the block reference's transform.</summary>
        public void SetAttributeFromBlock(AttributeDefinition attributeDefinition, Matrix3d blockTransform)
        {
            var copy = (AttributeDefinition)attributeDefinition.GetTransformedCopy(blockTransform);
            Tag = copy.Tag;
            Invisible = copy.Invisible;
            TextString = copy.TextString;
            Position = copy.Position;
            AlignmentPoint = copy.AlignmentPoint;
            Height = copy.Height;
            Rotation = copy.Rotation;
            WidthFactor = copy.WidthFactor;
            HorizontalMode = copy.HorizontalMode;
            VerticalMode = copy.VerticalMode;
            Layer = copy.Layer;
            Color = copy.Color;
        }

        protected internal override bool SubWorldDraw(WorldDraw wd) => Invisible || base.SubWorldDraw(wd);

        protected internal override void WriteTo(DrawingFiler filer)
        {
            filer.Write("tag", Tag);
            if (Invisible) filer.Write("invisible", true);
            base.WriteTo(filer);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            Tag = filer.ReadString("tag", "");
            Invisible = filer.ReadBool("invisible");
            base.ReadFrom(filer);
        }
    }
}
