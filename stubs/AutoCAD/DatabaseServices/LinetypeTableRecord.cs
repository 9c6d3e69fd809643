// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.LinetypeTableRecord (see stubs/AutoCAD).
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class LinetypeTableRecord : SymbolTableRecord
    {
        public string AsciiDescription { get; set; } = "";
        public double PatternLength { get; set; }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            if (AsciiDescription != "") filer.Write("description", AsciiDescription);
            if (PatternLength != 0) filer.Write("patternLength", PatternLength);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            AsciiDescription = filer.ReadString("description", "");
            PatternLength = filer.ReadDouble("patternLength");
        }
    }
}
