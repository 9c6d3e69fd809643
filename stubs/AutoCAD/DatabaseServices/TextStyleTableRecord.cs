// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.TextStyleTableRecord (see stubs/AutoCAD).
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public sealed class TextStyleTableRecord : SymbolTableRecord
    {
        public string FileName { get; set; } = "";
        public double TextSize { get; set; }
        public double XScale { get; set; } = 1;

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("font", FileName);
            filer.Write("size", TextSize);
            filer.Write("xScale", XScale);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            FileName = filer.ReadString("font", "");
            TextSize = filer.ReadDouble("size");
            XScale = filer.ReadDouble("xScale", 1);
        }
    }
}
