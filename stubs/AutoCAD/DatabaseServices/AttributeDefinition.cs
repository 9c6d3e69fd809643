// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.AttributeDefinition (see stubs/AutoCAD): TextString is the default value.
using Autodesk.AutoCAD.Geometry;
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class AttributeDefinition : DBText
    {
        public AttributeDefinition() { }

        public AttributeDefinition(Point3d position, string text, string tag, string prompt, ObjectId style)
        {
            Position = position;
            TextString = text;
            Tag = tag;
            Prompt = prompt;
        }

        public string Tag { get; set; } = "";
        public string Prompt { get; set; } = "";
        public bool Constant { get; set; }
        public bool Invisible { get; set; }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            filer.Write("tag", Tag);
            if (Prompt != "") filer.Write("prompt", Prompt);
            if (Constant) filer.Write("constant", true);
            if (Invisible) filer.Write("invisible", true);
            base.WriteTo(filer);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            Tag = filer.ReadString("tag", "");
            Prompt = filer.ReadString("prompt", "");
            Constant = filer.ReadBool("constant");
            Invisible = filer.ReadBool("invisible");
            base.ReadFrom(filer);
        }
    }
}
