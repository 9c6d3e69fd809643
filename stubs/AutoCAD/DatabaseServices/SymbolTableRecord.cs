// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.SymbolTableRecord (see stubs/AutoCAD).
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public abstract class SymbolTableRecord : DBObject
    {
        public string Name { get; set; }

        protected internal override void WriteTo(DrawingFiler filer)
        {
            filer.Write("name", Name);
            base.WriteTo(filer);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            Name = filer.ReadString("name");
            base.ReadFrom(filer);
        }
    }
}
