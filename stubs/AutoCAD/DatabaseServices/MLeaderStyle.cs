// Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices.MLeaderStyle (see stubs/AutoCAD): a named multileader style,
// kept in the drawing's ACAD_MLEADERSTYLE dictionary.
using StandIn;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public class MLeaderStyle : DBObject
    {
        public string Name { get; set; } = "";

        protected internal override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
        }

        protected internal override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
        }
    }
}
