// Stand-in for Civil 3D's Autodesk.Civil.DatabaseServices.Styles.LabelStyleTextComponent (see stubs/Civil3D): a text
// component of a label style, told apart by its name.
using StandIn;

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public class LabelStyleTextComponent : Autodesk.AutoCAD.DatabaseServices.DBObject
    {
        public string Name { get; set; } = "";

        protected override void WriteTo(DrawingFiler filer)
        {
            base.WriteTo(filer);
            filer.Write("name", Name);
        }

        protected override void ReadFrom(DrawingFiler filer)
        {
            base.ReadFrom(filer);
            Name = filer.ReadString("name", "");
        }
    }
}
